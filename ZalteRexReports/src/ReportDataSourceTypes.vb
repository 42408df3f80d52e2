' Defines the building blocks of a report data source: field descriptions, named filter parameters
' and the exception type raised by the reporting code. Each field description holds one column's
' display, aggregation and visibility settings. The two collections are ArrayLists with lookup by
' name. Field names match exactly, while parameter names match without regard to case.
' ReportDataSourceCommand ties them together: it passes parameter values in collection order to a
' stored command. It then patches the first result table so that fields with a default value show
' that value instead of null.
Imports ZalteRex.PermissionSystem.Service.Permissions
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports Solvetix.Core

''' <summary>
''' Raised by the report code when a parameter is unknown on read or has no value when the command
''' runs.
''' </summary>
Public Class ReportsException
	Inherits Exception
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub
End Class

Public Class RDSFieldDescription
	Private _defValue As String = ""
	Private _align As String = "Left"
	Private _valign As String = "middle"
	Private _foreColor As Drawing.Color = Drawing.Color.Empty
	Private _backColor As Drawing.Color = Drawing.Color.Empty

	Private _fieldname As String
	Private _displayname As String
	Private _defaultagg As AggregationTypeEnum
	Private _fieldtype As FieldTypeEnum
	''' <summary>
	''' Column that receives this field's per-group aggregates. ReportTemplate computes group totals
	''' only for fields where this is set, and puts footer totals only on fields where it is not.
	''' </summary>
	Private _aggresfield As RDSFieldDescription
	Private _width As Double
	Private _groupformatted As Boolean = False
	Private _formatstring As String = String.Empty
       Private _expression As String = String.Empty

	''' <summary>
	''' An omitted width arrives as Nothing, which for a Double is 0, so the field starts visible
	''' with zero width.
	''' </summary>
	Public Sub New(ByVal fieldName As String, ByVal displayName As String, _
           Optional ByVal defaultAggregation As AggregationTypeEnum = AggregationTypeEnum.None, _
           Optional ByVal fieldType As FieldTypeEnum = FieldTypeEnum.Data, _
           Optional ByVal aggResField As RDSFieldDescription = Nothing, _
           Optional ByVal width As Double = Nothing, _
           Optional ByVal defValue As String = "")

		_fieldname = fieldName
		_displayname = displayName
		_defaultagg = defaultAggregation
		_fieldtype = fieldType
		_aggresfield = aggResField
		_width = width
		_defValue = defValue
	End Sub

	Public Property DefaultValue() As String
		Get
			Return _defValue
		End Get
		Set(ByVal Value As String)
			_defValue = Value
		End Set
	End Property

	Public Property Alignment() As String
		Get
			Return _align
		End Get
		Set(ByVal Value As String)
			_align = Value
		End Set
	End Property

	Public Property VAlignment() As String
		Get
			Return _valign
		End Get
		Set(ByVal Value As String)
			_valign = Value
		End Set
	End Property

	Public Property ForeColor() As Drawing.Color
		Get
			Return _foreColor
		End Get
		Set(ByVal Value As Drawing.Color)
			_foreColor = Value
		End Set
	End Property

	Public Property BackColor() As Drawing.Color
		Get
			Return _backColor
		End Get
		Set(ByVal Value As Drawing.Color)
			_backColor = Value
		End Set
	End Property

	Public ReadOnly Property FieldName() As String
		Get
			Return _fieldname
		End Get
	End Property

	Public Property DisplayName() As String
		Get
			Return _displayname
		End Get
		Set(ByVal Value As String)
			_displayname = Value
		End Set
	End Property

	Public ReadOnly Property DefaultAggregationType() As AggregationTypeEnum
		Get
			Return _defaultagg
		End Get
	End Property

	Public Property FieldType() As FieldTypeEnum
		Get
			Return _fieldtype
		End Get
		Set(ByVal Value As FieldTypeEnum)
			_fieldtype = Value
		End Set
	End Property

	Public Property AggResultField() As RDSFieldDescription
		Get
			Return _aggresfield
		End Get
		Set(ByVal Value As RDSFieldDescription)
			_aggresfield = Value
		End Set
	End Property

	Public Property Width() As Double
		Get
			Return _width
		End Get
		Set(ByVal Value As Double)
			_width = Value
		End Set
	End Property

	''' <summary>
	''' Visibility is encoded in Width, and any negative width hides the field. Hiding sets Width to
	''' -1. Showing again only resets a negative width to 0, so a field of width 25 that is hidden
	''' and shown again comes back with width 0, not 25.
	''' </summary>
	Public Property Visible() As Boolean
		Get
			Return Width >= 0
		End Get
		Set(ByVal Value As Boolean)
			If Value = False Then
				_width = -1
			Else
				If _width < 0 Then _width = 0
			End If
		End Set
	End Property

	''' <summary>
	''' In ReportTemplate, Count counts the rows in the current view and Sum adds the values
	''' converted to Decimal.
	''' </summary>
	Public Enum AggregationTypeEnum
		None
		Sum
		Count
	End Enum

	Public Enum FieldTypeEnum
		Data
		Calculated
	End Enum

	Public Property GroupFormatted() As Boolean
		Get
			Return _groupformatted
		End Get
		Set(ByVal Value As Boolean)
			_groupformatted = Value
		End Set
	End Property

	Public Property FormatString() As String
		Get
			Return _formatstring
		End Get
		Set(ByVal Value As String)
			_formatstring = Value
		End Set
       End Property
       Public Property Expression() As String
           Get
               Return _expression
           End Get
           Set(ByVal value As String)
               _expression = value
           End Set
       End Property
   End Class

Public Class RDSFieldDescCollection
	Inherits ArrayList

	Public Overloads Sub Add(ByVal fielddesc As RDSFieldDescription)
		MyBase.Add(fielddesc)
	End Sub

	''' <summary>
	''' Removes only the first description whose name matches exactly, case included; an unknown
	''' name is ignored.
	''' </summary>
	Public Overloads Sub Remove(ByVal fieldName As String)
		For Each desc As RDSFieldDescription In Me
			If desc.FieldName = fieldName Then
				MyBase.Remove(desc)
				Exit Sub
			End If
		Next
	End Sub

	''' <summary>
	''' Looks a field up by exact name while holding the list's SyncRoot; an unknown name throws
	''' ArgumentException instead of returning Nothing.
	''' </summary>
	Default Public Overloads Property Item(ByVal descName As String) As RDSFieldDescription
		Get
			SyncLock SyncRoot
				For Each desc As RDSFieldDescription In Me
					If desc.FieldName = descName Then Return desc
				Next
				Throw New ArgumentException("Argument out of range", "descName")
			End SyncLock
		End Get
		Set(ByVal Value As RDSFieldDescription)
			' c tracks the position of the enumerated item, so a match is replaced in place
			' through the base indexer and keeps its place in the list.
			Dim c As Integer
			SyncLock SyncRoot
				For Each desc As RDSFieldDescription In Me
					If desc.FieldName = descName Then
						MyBase.Item(c) = Value
						Exit Property
					End If
					c += 1
				Next
			End SyncLock
			Throw New ArgumentException("Argument out of range", "descName")
		End Set
	End Property
End Class

''' <summary>
''' A named filter value for a report command; the operation defaults to Equals and the value stays
''' Nothing until it is assigned.
''' </summary>
Public Class RDSParameter
	Private _op As OperationType = OperationType.Equals
	Private _paramname As String
	Private _paramvalue As Object

	Public Enum OperationType
		Equals = 1
           NotEquals = 2
           LessThan = 3
           GreaterThan = 4
	End Enum

	Public ReadOnly Property Operation() As OperationType
		Get
			Return _op
		End Get
	End Property

	Public Sub New(ByVal paramName As String, ByVal operationType As OperationType)
		Me.New(paramName)
		_op = operationType
	End Sub

	Public Sub New(ByVal paramName As String)
		_paramname = paramName
	End Sub

	Public ReadOnly Property ParamName() As String
		Get
			Return _paramname
		End Get
	End Property

	Public Property ParamValue() As Object
		Get
			Return _paramvalue
		End Get
		Set(ByVal Value As Object)
			_paramvalue = Value
		End Set
	End Property
End Class

Public Class RDSParamCollection
	Inherits ArrayList

	Overloads Sub Add(ByVal param As RDSParameter)
		MyBase.Add(param)
	End Sub

	''' <summary>
	''' Names compare case-insensitively through ToLower; only the first match is removed, and an
	''' unknown name is ignored.
	''' </summary>
	Overloads Sub Remove(ByVal paramName As String)
		For Each param As RDSParameter In Me
			If param.ParamName.ToLower = paramName.ToLower Then
				MyBase.Remove(param)
				Exit Sub
			End If
		Next
	End Sub

	''' <summary>
	''' Case-insensitive lookup by name. A missing name throws ReportsException when read but a
	''' plain Exception when written.
	''' </summary>
	Default Public Property ParamValue(ByVal paramName As String) As Object
		Get
			For Each param As RDSParameter In Me
				If param.ParamName.ToLower = paramName.ToLower Then Return param.ParamValue
			Next
			Throw New ReportsException("Parameter '" + paramName + "' not found")
		End Get
		Set(ByVal Value As Object)
			For Each param As RDSParameter In Me
				If param.ParamName.ToLower = paramName.ToLower Then
					param.ParamValue = Value
					Return
				End If
			Next
			Throw New Exception("Parameter '" + paramName + "' not found")
		End Set
	End Property
End Class

Public MustInherit Class ReportDataSourceCommand
	Inherits ReportDataSource
       Protected MustOverride Function GetCommandName() As String

	''' <summary>
	''' Runs the command named by the subclass and returns its first table, timing the run under
	''' "RDS." plus the concrete type name.
	''' </summary>
	Protected Overrides Function GetDataInt() As System.Data.DataTable
		Profiler.StartItem("RDS." + MyClass.GetType.Name)

		' The array is positional, filled in the order the parameters were added. A parameter
		' still holding Nothing stops the call with a ReportsException naming it, before the
		' command runs.
		Dim pvals(_params.Count - 1) As Object
		For i As Integer = 0 To _params.Count - 1
			pvals(i) = CType(_params.Item(i), RDSParameter).ParamValue
			If pvals(i) Is Nothing Then
				Throw New ReportsException("Value for parameter '" + CType(_params.Item(i), RDSParameter).ParamName + "' not supplied")
			End If
           Next

           Dim ds As DataSet = ZalteRex.DataFacade.StorageProxy.Storage.ExecuteCommand(GetCommandName(), pvals)

           ' For a field with a default value, the original column is renamed to the name plus
           ' "_def". A computed column of the same type then takes the original name, with an
           ' ISNULL expression. For a field "Qty" with default "0", the grid still binds "Qty",
           ' which reads Qty_def, or '0' when that is null. An ArgumentException in this step is
           ' swallowed, and the loop goes on to the next field.
           For Each fieldDesc As RDSFieldDescription In MyBase.FieldDescs
			Try
				If fieldDesc.DefaultValue <> "" Then
					Dim oc As DataColumn = ds.Tables(0).Columns(fieldDesc.FieldName)
					oc.ColumnName = fieldDesc.FieldName + "_def"
					ds.Tables(0).Columns.Add(fieldDesc.FieldName, oc.DataType, "ISNULL(" + fieldDesc.FieldName + "_def,'" + fieldDesc.DefaultValue + "')")
				End If
			Catch ex As ArgumentException

			End Try
		Next
		Profiler.StopItem("RDS." + MyClass.GetType.Name)
		Return ds.Tables(0)
	End Function
End Class
