' Keeps custom field definitions and the report layer in step. Each public operation first changes
' the metadata record through MDService, then walks every report datasource, and for edits and
' deletes every template, applying the same change to the matching report fields. A datasource
' belongs to a field when the field's EntityID is 1 and the datasource's InternalID is found in
' the project constant, or EntityID is 2 and it is found in the task constant. Matching fields are
' then picked by FieldName, ignoring case.
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Metadata
Imports ReportGenerator.Operations

Public Class CustomFieldsService

	''' <summary>
	''' Both constants are matched with IndexOf, so any InternalID that is a substring qualifies.
	''' For example, an InternalID of "bugs" is found inside the task constant, so tasks, bugs and
	''' requests datasources all receive task fields.
	''' </summary>
	Private Const RDSIntID_ProjectFields As String = "projects"
	Private Const RDSIntID_TaskFields As String = "tasks_bugs_requests"

	Public Sub New()
	End Sub

	''' <summary>
	''' Builds an unsaved report field for datasource dsID from the metadata field. It copies the
	''' names and maps the metadata type to a report type and a column width, and a DateTime field
	''' also gets the {0:d} short-date format. A metadata type outside the four cases keeps whatever
	''' Datatype and Width CreateObject supplied.
	''' </summary>
	Private Shared Function CreateDSField(ByVal fd As FieldDesc, ByVal dsID As Integer) As ReportGenerator.Entities.DatasourceField
		Dim dsField As ReportGenerator.Entities.DatasourceField = CType(DatasourceService.FieldsMapper.CreateObject(), ReportGenerator.Entities.DatasourceField)
		dsField.Aggregation = ReportGenerator.Entities.AggregationTypeEnum.None
		dsField.DataFormat = ""
		dsField.DatasourceID = dsID
		Select Case fd.DataType
			Case Solvetix.Core.Metadata.DataTypeEnum.Bool
				dsField.Datatype = ReportGenerator.Entities.DataTypeEnum.Boolean
				dsField.Width = 10
			Case Solvetix.Core.Metadata.DataTypeEnum.DateTime
				dsField.Datatype = ReportGenerator.Entities.DataTypeEnum.DateTime
				dsField.Width = 15
				dsField.DataFormat = "{0:d}"
			Case Solvetix.Core.Metadata.DataTypeEnum.Number
				dsField.Datatype = ReportGenerator.Entities.DataTypeEnum.Decimal
				dsField.Width = 15
			Case Solvetix.Core.Metadata.DataTypeEnum.Text
				dsField.Datatype = ReportGenerator.Entities.DataTypeEnum.String
				dsField.Width = 30
		End Select
		dsField.DisplayName = fd.DisplayName
		dsField.FieldName = fd.FieldName
		Return dsField
	End Function

	''' <summary>
	''' Creates the metadata field, then inserts one new report field into each datasource of the
	''' matching group. An EntityID other than 1 or 2 creates the metadata field with no report
	''' fields.
	''' </summary>
	Public Shared Function AddNew(ByVal entityID As Entity.EntityEnum, ByVal fieldName As String, ByVal dataType As DataTypeEnum) As FieldDesc
		Dim fd As FieldDesc = MDService.AddNew(CInt(entityID), fieldName, dataType)
		For Each ds As ReportGenerator.Entities.Datasource In DatasourceService.Mapper.GetList()
			Select Case fd.EntityID
				Case 1
					If RDSIntID_ProjectFields.IndexOf(ds.InternalID.ToLower()) >= 0 Then
						DatasourceService.FieldsMapper.Insert(CreateDSField(fd, ds.DatasourceID))
					End If
				Case 2
					If RDSIntID_TaskFields.IndexOf(ds.InternalID.ToLower()) >= 0 Then
						DatasourceService.FieldsMapper.Insert(CreateDSField(fd, ds.DatasourceID))
					End If
			End Select
		Next
		Return fd
	End Function

	''' <summary>
	''' Collects the report fields of every datasource in the field's group whose FieldName equals
	''' the metadata FieldName, ignoring case. In the condition And binds tighter than Or, so it
	''' reads as (entity 1 and project match) or (entity 2 and task match).
	''' </summary>
	Private Shared Function FindDSFields(ByVal fd As FieldDesc) As ReportGenerator.Entities.EntityCollection
		Dim result As ReportGenerator.Entities.EntityCollection = CType(DatasourceService.FieldsMapper.CreateCollection(), ReportGenerator.Entities.EntityCollection)
		For Each ds As ReportGenerator.Entities.Datasource In DatasourceService.Mapper.GetList()
			If fd.EntityID = 1 And RDSIntID_ProjectFields.IndexOf(ds.InternalID.ToLower()) >= 0 Or fd.EntityID = 2 And RDSIntID_TaskFields.IndexOf(ds.InternalID.ToLower()) >= 0 Then
				For Each dsField As ReportGenerator.Entities.DatasourceField In ds.Fields
					If dsField.FieldName.ToLower() = fd.FieldName.ToLower() Then result.Add(dsField)
				Next
			End If
		Next
		Return result
	End Function

	''' <summary>
	''' Uses the same matching as FindDSFields, but over templates. The group is decided by each
	''' template's own datasource, and a template field matches through the FieldName of the
	''' datasource field it points to.
	''' </summary>
	Private Shared Function FindTemplFields(ByVal fd As FieldDesc) As ReportGenerator.Entities.EntityCollection
		Dim result As ReportGenerator.Entities.EntityCollection = CType(TemplateService.FieldsMapper.CreateCollection(), ReportGenerator.Entities.EntityCollection)
		For Each templ As ReportGenerator.Entities.Template In TemplateService.Mapper.GetList()
			If fd.EntityID = 1 And RDSIntID_ProjectFields.IndexOf(templ.Datasource.InternalID.ToLower()) >= 0 Or fd.EntityID = 2 And RDSIntID_TaskFields.IndexOf(templ.Datasource.InternalID.ToLower()) >= 0 Then
				For Each templField As ReportGenerator.Entities.TemplateField In templ.Fields
					If templField.DatasourceField.FieldName.ToLower() = fd.FieldName.ToLower() Then result.Add(templField)
				Next
			End If
		Next
		Return result
	End Function

	''' <summary>
	''' Renames the metadata field, then copies the new display name onto every matching datasource
	''' field and template field and saves each one.
	''' </summary>
	Public Shared Function Update(ByVal fieldID As Integer, ByVal displayName As String) As FieldDesc
		Dim fd As FieldDesc = MDService.Update(fieldID, displayName)
		For Each dsField As ReportGenerator.Entities.DatasourceField In FindDSFields(fd)
			dsField.DisplayName = displayName
			DatasourceService.FieldsMapper.Save(dsField)
		Next
		For Each templField As ReportGenerator.Entities.TemplateField In FindTemplFields(fd)
			templField.DisplayName = displayName
			TemplateService.FieldsMapper.Save(templField)
		Next
		Return fd
	End Function

	''' <summary>
	''' The metadata record is loaded first because both finders need its EntityID and FieldName.
	''' Template fields go before datasource fields, because FindTemplFields matches through each
	''' template field's DatasourceField, and the metadata record is removed last.
	''' </summary>
	Public Shared Sub Delete(ByVal fieldID As Integer)
		Dim fd As FieldDesc = CType(MDService.Mapper.Find(fieldID), FieldDesc)
		For Each templField As ReportGenerator.Entities.TemplateField In FindTemplFields(fd)
			TemplateService.FieldsMapper.Delete(templField)
		Next
		For Each dsField As ReportGenerator.Entities.DatasourceField In FindDSFields(fd)
			DatasourceService.FieldsMapper.Delete(dsField)
		Next
		MDService.Delete(fieldID)
	End Sub

End Class
