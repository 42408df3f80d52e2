' Holds role records in two typed tables with the same five columns, TT_Roles and RolesAll, inside
' one DataSet. Each table class builds its columns and key in InitClass and caches column
' references for its row class's typed properties. Each table also re-raises the base row events
' as typed events. When rebuilt from a serialized schema or from XML, the code reads into a plain
' DataSet, wraps the tables it knows by name in the typed classes, and merges the data in.
' InitVars must then run so that the cached table and column fields point at the live objects.
Option Explicit On 
Option Strict On

Imports System
Imports System.Data
Imports System.Runtime.Serialization
Imports System.Xml


<Serializable(), _
System.ComponentModel.DesignerCategoryAttribute("code"), _
System.Diagnostics.DebuggerStepThrough(), _
System.ComponentModel.ToolboxItem(True)> _
Public Class RoleSchema
	Inherits System.Data.DataSet

	''' <summary>
	''' Builds both empty tables first, then subscribes SchemaChanged to both collections so the
	''' cached table fields are re-read whenever a table or relation is removed.
	''' </summary>
	Public Sub New()
		MyBase.New()
		InitClass()
		Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
		AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
		AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
	End Sub

	''' <summary>
	''' Rebuilds the DataSet from the "XmlSchema" entry written during serialization, or falls back
	''' to the default layout in InitClass when that entry is Nothing; either way the row data is
	''' loaded afterwards by GetSerializationData.
	''' </summary>
	Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.New
		Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(System.String)),String)
		If Not (strSchema Is Nothing) Then
			Dim ds As DataSet = New DataSet
			ds.ReadXmlSchema(New XmlTextReader(New System.IO.StringReader(strSchema)))
			' The typed constructor copies only table-level settings, not columns; the columns,
			' and any table in the schema with a different name, arrive through the Merge below.
			If (Not (ds.Tables("TT_Roles")) Is Nothing) Then
				Me.Tables.Add(New TT_RolesDataTable(ds.Tables("TT_Roles")))
			End If
			If (Not (ds.Tables("RolesAll")) Is Nothing) Then
				Me.Tables.Add(New RolesAllDataTable(ds.Tables("RolesAll")))
			End If
			Me.DataSetName = ds.DataSetName
			Me.Prefix = ds.Prefix
			Me.Namespace = ds.Namespace
			Me.Locale = ds.Locale
			Me.CaseSensitive = ds.CaseSensitive
			Me.EnforceConstraints = ds.EnforceConstraints
			' With preserveChanges False and MissingSchemaAction.Add, Merge copies the rows of ds
			' and adds whatever columns or tables the typed tables lack, so InitVars can only bind
			' column fields after this call.
			Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
			Me.InitVars
		Else
			Me.InitClass
		End If
		' Runs in both branches and only after the tables exist, so the serialized rows have
		' tables to land in.
		Me.GetSerializationData(info, context)
		Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
		AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
		AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
	End Sub

	''' <summary>
	''' Nothing when the table was removed, or when a deserialized schema had no table of this name.
	''' </summary>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
	Public ReadOnly Property TT_Roles() As TT_RolesDataTable
		Get
				Return Me.tableTT_Roles
		End Get
	End Property

	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
	Public ReadOnly Property RolesAll() As RolesAllDataTable
		Get
			Return Me.tableRolesAll
		End Get
	End Property

	''' <summary>
	''' MyBase.Clone produces a RoleSchema whose tables are its own objects; InitVars rebinds the
	''' clone's cached fields to them by name.
	''' </summary>
	Public Overrides Function Clone() As DataSet
		Dim cln As RoleSchema = CType(MyBase.Clone, RoleSchema)
		cln.InitVars
		Return cln
	End Function

	''' <summary>
	''' False keeps the base DataSet from serializing the Tables collection directly; the layout
	''' travels in the schema that the deserialization constructor reads back.
	''' </summary>
	Protected Overrides Function ShouldSerializeTables() As Boolean
		Return False
	End Function

	Protected Overrides Function ShouldSerializeRelations() As Boolean
		Return False
	End Function

	''' <summary>
	''' Reset empties Tables, which raises Remove and leaves the cached fields Nothing through
	''' SchemaChanged until the InitVars call at the end; the rest follows the same wrap, copy and
	''' merge steps as the deserialization constructor.
	''' </summary>
	Protected Overrides Sub ReadXmlSerializable(ByVal reader As XmlReader)
		Me.Reset
		Dim ds As DataSet = New DataSet
		ds.ReadXml(reader)
		If (Not (ds.Tables("TT_Roles")) Is Nothing) Then
			Me.Tables.Add(New TT_RolesDataTable(ds.Tables("TT_Roles")))
		End If
		If (Not (ds.Tables("RolesAll")) Is Nothing) Then
			Me.Tables.Add(New RolesAllDataTable(ds.Tables("RolesAll")))
		End If
		Me.DataSetName = ds.DataSetName
		Me.Prefix = ds.Prefix
		Me.Namespace = ds.Namespace
		Me.Locale = ds.Locale
		Me.CaseSensitive = ds.CaseSensitive
		Me.EnforceConstraints = ds.EnforceConstraints
		Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
		Me.InitVars
	End Sub

	''' <summary>
	''' The stream is rewound to 0 before reading, since the writer leaves it positioned at the end.
	''' </summary>
	Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
		Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream
		Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
		stream.Position = 0
		Return System.Xml.Schema.XmlSchema.Read(New XmlTextReader(stream), Nothing)
	End Function

	''' <summary>
	''' Looks tables up by name, so it works after any rebuild; a table found under one of these
	''' names must be of the typed class for the CType to succeed, and a missing table leaves its
	''' field Nothing.
	''' </summary>
	Friend Sub InitVars()
		Me.tableTT_Roles = CType(Me.Tables("TT_Roles"),TT_RolesDataTable)
		If (Not (Me.tableTT_Roles) Is Nothing) Then
			Me.tableTT_Roles.InitVars
		End If
		Me.tableRolesAll = CType(Me.Tables("RolesAll"),RolesAllDataTable)
		If (Not (Me.tableRolesAll) Is Nothing) Then
			Me.tableRolesAll.InitVars
		End If
	End Sub

	''' <summary>
	''' Default layout: en-US locale, case-insensitive comparisons, constraints enforced, and both
	''' tables added with their columns already built.
	''' </summary>
	Private Sub InitClass()
		Me.DataSetName = "RoleSchema"
		Me.Prefix = ""
		Me.Namespace = "http://tempuri.org/RoleSchema.xsd"
		Me.Locale = New System.Globalization.CultureInfo("en-US")
		Me.CaseSensitive = False
		Me.EnforceConstraints = True
		Me.tableTT_Roles = New TT_RolesDataTable
		Me.Tables.Add(Me.tableTT_Roles)
		Me.tableRolesAll = New RolesAllDataTable
		Me.Tables.Add(Me.tableRolesAll)
	End Sub

	Private Function ShouldSerializeTT_Roles() As Boolean
		Return False
	End Function

	Private Function ShouldSerializeRolesAll() As Boolean
		Return False
	End Function

	''' <summary>
	''' Only removals trigger a rebind; a table added later under one of these names stays uncached
	''' until InitVars runs again through Clone, ReadXmlSerializable or another removal.
	''' </summary>
	Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
		If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
			Me.InitVars
		End If
	End Sub


	'TT_Roles
	Public Delegate Sub TT_RolesRowChangeEventHandler ( _
		ByVal sender As Object, _
		ByVal e As TT_RolesRowChangeEvent)

	''' <summary>
	''' Read by the TT_Roles property and set by InitClass and InitVars.
	''' </summary>
	Private tableTT_Roles As TT_RolesDataTable

	''' <summary>
	''' A typed table: its rows are always TT_RolesRow because NewRowFromBuilder creates them, which
	''' is what lets the casts in Item, Find and the event overrides succeed.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class TT_RolesDataTable
		Inherits DataTable
		Implements System.Collections.IEnumerable

		''' <summary>
		''' Raised from the On* overrides below, after the base DataTable has notified its own
		''' untyped subscribers.
		''' </summary>
		Public Event TT_RolesRowChanged  As TT_RolesRowChangeEventHandler
		Public Event TT_RolesRowChanging As TT_RolesRowChangeEventHandler
		Public Event TT_RolesRowDeleted  As TT_RolesRowChangeEventHandler
		Public Event TT_RolesRowDeleting As TT_RolesRowChangeEventHandler

		''' <summary>
		''' Bound by InitClass or InitVars; the row properties index through these, so they must not
		''' be Nothing when rows are read or written.
		''' </summary>
		Private columnRoleID As DataColumn
		Private columnName As DataColumn
		Private columnSecurity As DataColumn
		Private columnDescription As DataColumn
		Private columnHourlyRate As DataColumn

		Friend Sub New()
			MyBase.New("TT_Roles")
			Me.InitClass
		End Sub

		''' <summary>
		''' Copies case sensitivity, locale and namespace only where they differ from the source's
		''' DataSet, so that otherwise the table inherits them from the DataSet it joins; the source
		''' table must belong to a DataSet, since table.DataSet is read here.
		''' </summary>
		Friend Sub New(ByVal table As DataTable)
			MyBase.New(table.TableName)
			If table.CaseSensitive <> table.DataSet.CaseSensitive Then
				Me.CaseSensitive = table.CaseSensitive
			End If
			If table.Locale.ToString <> table.DataSet.Locale.ToString Then
				Me.Locale = table.Locale
			End If
			If table.Namespace <> table.DataSet.Namespace Then
				Me.Namespace = table.Namespace
			End If
			Me.Prefix = table.Prefix
			Me.MinimumCapacity = table.MinimumCapacity
			Me.DisplayExpression = table.DisplayExpression
		End Sub

		<System.ComponentModel.Browsable(False)> _
		Public ReadOnly Property Count() As Integer
			Get
				Return Me.Rows.Count
			End Get
		End Property

		Friend ReadOnly Property RoleIDColumn() As DataColumn
			Get
				Return Me.columnRoleID
			End Get
		End Property

		Friend ReadOnly Property NameColumn() As DataColumn
			Get
				Return Me.columnName
			End Get
		End Property

		Friend ReadOnly Property SecurityColumn() As DataColumn
			Get
				Return Me.columnSecurity
			End Get
		End Property

		Friend ReadOnly Property DescriptionColumn() As DataColumn
			Get
				Return Me.columnDescription
			End Get
		End Property

		Friend ReadOnly Property HourlyRateColumn() As DataColumn
			Get
				Return Me.columnHourlyRate
			End Get
		End Property

		''' <summary>
		''' An index outside 0 to Count - 1 throws from the Rows collection.
		''' </summary>
		Public Default ReadOnly Property Item(ByVal index As Integer) As TT_RolesRow
			Get
				Return CType(Me.Rows(index),TT_RolesRow)
			End Get
		End Property

		Public Overloads Sub AddTT_RolesRow(ByVal row As TT_RolesRow)
			Me.Rows.Add(row)
		End Sub

		''' <summary>
		''' Nothing in the first slot leaves RoleID to auto-increment; with the default seed 0 and
		''' step 1, the first row added to an empty table gets RoleID 0 and the next gets 1. A
		''' Nothing Name or Description leaves DBNull, which the AllowDBNull settings reject when
		''' the row is added.
		''' </summary>
		Public Overloads Function AddTT_RolesRow(ByVal Name As String, ByVal Security As String, ByVal Description As String, ByVal HourlyRate As Decimal) As TT_RolesRow
			Dim rowTT_RolesRow As TT_RolesRow = CType(Me.NewRow,TT_RolesRow)
			rowTT_RolesRow.ItemArray = New Object() {Nothing, Name, Security, Description, HourlyRate}
			Me.Rows.Add(rowTT_RolesRow)
			Return rowTT_RolesRow
		End Function

		''' <summary>
		''' Rows.Find relies on the primary key that InitClass sets on RoleID; it returns Nothing
		''' when no row has that RoleID.
		''' </summary>
		Public Function FindByRoleID(ByVal RoleID As Integer) As TT_RolesRow
			Return CType(Me.Rows.Find(New Object() {RoleID}),TT_RolesRow)
		End Function

		''' <summary>
		''' Yields the untyped DataRow objects from Rows, each of which can be cast to TT_RolesRow.
		''' </summary>
		Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return Me.Rows.GetEnumerator
		End Function

		''' <summary>
		''' MyBase.Clone gets its new table from CreateInstance, so the cast holds; InitVars then
		''' points the column fields at the clone's own columns.
		''' </summary>
		Public Overrides Function Clone() As DataTable
			Dim cln As TT_RolesDataTable = CType(MyBase.Clone,TT_RolesDataTable)
			cln.InitVars
			Return cln
		End Function

		Protected Overrides Function CreateInstance() As DataTable
			Return New TT_RolesDataTable
		End Function

		''' <summary>
		''' A column absent under its name leaves its field Nothing.
		''' </summary>
		Friend Sub InitVars()
			Me.columnRoleID = Me.Columns("RoleID")
			Me.columnName = Me.Columns("Name")
			Me.columnSecurity = Me.Columns("Security")
			Me.columnDescription = Me.Columns("Description")
			Me.columnHourlyRate = Me.Columns("HourlyRate")
		End Sub

		''' <summary>
		''' Column order matters: AddTT_RolesRow fills ItemArray by position as RoleID, Name,
		''' Security, Description, HourlyRate.
		''' </summary>
		Private Sub InitClass()
			Me.columnRoleID = New DataColumn("RoleID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnRoleID)
			Me.columnName = New DataColumn("Name", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnName)
			Me.columnSecurity = New DataColumn("Security", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnSecurity)
			Me.columnDescription = New DataColumn("Description", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnDescription)
			Me.columnHourlyRate = New DataColumn("HourlyRate", GetType(System.Decimal), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnHourlyRate)
			' True makes RoleID the primary key, which FindByRoleID needs; the constraint name
			' differs from the one in RolesAll.
			Me.Constraints.Add(New UniqueConstraint("RoleSchemaKey1", New DataColumn() {Me.columnRoleID}, True))
			Me.columnRoleID.AutoIncrement = True
			Me.columnRoleID.AllowDBNull = False
			' After a row is added to the table, assigning RoleID throws, so only the
			' auto-increment value stands.
			Me.columnRoleID.ReadOnly = True
			Me.columnRoleID.Unique = True
			' Security is the only column left nullable, which is why the row class has
			' IsSecurityNull, SetSecurityNull and a guarded getter just for it.
			Me.columnName.AllowDBNull = False
			Me.columnDescription.AllowDBNull = False
			Me.columnHourlyRate.AllowDBNull = False
		End Sub

		Public Function NewTT_RolesRow() As TT_RolesRow
			Return CType(Me.NewRow,TT_RolesRow)
		End Function

		''' <summary>
		''' Called by the base NewRow, so every row this table creates is typed.
		''' </summary>
		Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
			Return New TT_RolesRow(builder)
		End Function

		Protected Overrides Function GetRowType() As System.Type
			Return GetType(TT_RolesRow)
		End Function

		''' <summary>
		''' The cast of e.Row holds because every row in this table comes from NewRowFromBuilder.
		''' </summary>
		Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanged(e)
			RaiseEvent TT_RolesRowChanged(Me, New TT_RolesRowChangeEvent(CType(e.Row,TT_RolesRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanging(e)
			RaiseEvent TT_RolesRowChanging(Me, New TT_RolesRowChangeEvent(CType(e.Row,TT_RolesRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleted(e)
			RaiseEvent TT_RolesRowDeleted(Me, New TT_RolesRowChangeEvent(CType(e.Row,TT_RolesRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleting(e)
			RaiseEvent TT_RolesRowDeleting(Me, New TT_RolesRowChangeEvent(CType(e.Row,TT_RolesRow), e.Action))
		End Sub

		''' <summary>
		''' Removes the row from the collection outright instead of marking it Deleted as
		''' DataRow.Delete would.
		''' </summary>
		Public Sub RemoveTT_RolesRow(ByVal row As TT_RolesRow)
			Me.Rows.Remove(row)
		End Sub
	End Class

	''' <summary>
	''' A typed view of one row, reading and writing through the column references cached in its
	''' table.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class TT_RolesRow
		Inherits DataRow

		''' <summary>
		''' Captured at construction from the row's table and used by every property.
		''' </summary>
		Private tableTT_Roles As TT_RolesDataTable

		Friend Sub New(ByVal rb As DataRowBuilder)
			MyBase.New(rb)
			Me.tableTT_Roles = CType(Me.Table,TT_RolesDataTable)
		End Sub

		''' <summary>
		''' Rows in the table never hold DBNull here, because the column disallows it; the setter
		''' fails once the row has been added, because the column is read-only.
		''' </summary>
		Public Property RoleID() As Integer
			Get
				Return CType(Me(Me.tableTT_Roles.RoleIDColumn),System.Int32)
			End Get
			Set
				Me(Me.tableTT_Roles.RoleIDColumn) = value
			End Set
		End Property

		Public Property Name() As String
			Get
				Return CType(Me(Me.tableTT_Roles.NameColumn),System.String)
			End Get
			Set
				Me(Me.tableTT_Roles.NameColumn) = value
			End Set
		End Property

		''' <summary>
		''' A DBNull value makes the String cast throw InvalidCastException, which is rethrown as
		''' StrongTypingException; call IsSecurityNull first to avoid it.
		''' </summary>
		Public Property Security() As String
			Get
				Try 
					Return CType(Me(Me.tableTT_Roles.SecurityColumn),System.String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set
				Me(Me.tableTT_Roles.SecurityColumn) = value
			End Set
		End Property

		''' <summary>
		''' Unguarded: the column disallows DBNull for rows in the table, but a detached row from
		''' NewTT_RolesRow holds DBNull until set, and reading it then throws InvalidCastException.
		''' </summary>
		Public Property Description() As String
			Get
				Return CType(Me(Me.tableTT_Roles.DescriptionColumn),System.String)
			End Get
			Set
				Me(Me.tableTT_Roles.DescriptionColumn) = value
			End Set
		End Property

		Public Property HourlyRate() As Decimal
			Get
				Return CType(Me(Me.tableTT_Roles.HourlyRateColumn),System.Decimal)
			End Get
			Set
				Me(Me.tableTT_Roles.HourlyRateColumn) = value
			End Set
		End Property

		''' <summary>
		''' Pairs with the Security getter, as the only safe check before reading that property.
		''' </summary>
		Public Function IsSecurityNull() As Boolean
			Return Me.IsNull(Me.tableTT_Roles.SecurityColumn)
		End Function

		Public Sub SetSecurityNull()
			Me(Me.tableTT_Roles.SecurityColumn) = System.Convert.DBNull
		End Sub
	End Class

	''' <summary>
	''' Carries the typed row and the base DataRowAction into the typed events of TT_RolesDataTable.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class TT_RolesRowChangeEvent
		Inherits EventArgs

		Private eventRow As TT_RolesRow
		Private eventAction As DataRowAction

		Public Sub New(ByVal row As TT_RolesRow, ByVal action As DataRowAction)
			MyBase.New
			Me.eventRow = row
			Me.eventAction = action
		End Sub

		Public ReadOnly Property Row() As TT_RolesRow
			Get
				Return Me.eventRow
			End Get
		End Property

		Public ReadOnly Property Action() As DataRowAction
			Get
				Return Me.eventAction
			End Get
		End Property
	End Class

	'RolesAll
	Public Delegate Sub RolesAllRowChangeEventHandler ( _
		ByVal sender As Object, _
		ByVal e As RolesAllRowChangeEvent)

	''' <summary>
	''' Read by the RolesAll property and set by InitClass and InitVars.
	''' </summary>
	Private tableRolesAll As RolesAllDataTable

	''' <summary>
	''' Same layout and behaviour as TT_RolesDataTable, differing only in table name and key
	''' constraint name; a column change has to be made in both classes, their row classes and their
	''' Add methods.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class RolesAllDataTable
		Inherits DataTable
		Implements System.Collections.IEnumerable

		Public Event RolesAllRowChanging As RolesAllRowChangeEventHandler

		Public Event RolesAllRowDeleting As RolesAllRowChangeEventHandler

		Public Event RolesAllRowDeleted As RolesAllRowChangeEventHandler

		Public Event RolesAllRowChanged As RolesAllRowChangeEventHandler

		Private columnRoleID As DataColumn

		Private columnName As DataColumn

		Private columnSecurity As DataColumn

		Private columnDescription As DataColumn

		Private columnHourlyRate As DataColumn

		Friend Sub New()
			MyBase.New("RolesAll")
			Me.InitClass
		End Sub

		''' <summary>
		''' Like its TT_Roles counterpart, the source table must belong to a DataSet, and only its
		''' table-level settings are copied.
		''' </summary>
		Friend Sub New(ByVal table As DataTable)
			MyBase.New(table.TableName)
			If table.CaseSensitive <> table.DataSet.CaseSensitive Then
				Me.CaseSensitive = table.CaseSensitive
			End If
			If table.Locale.ToString <> table.DataSet.Locale.ToString Then
				Me.Locale = table.Locale
			End If
			If table.Namespace <> table.DataSet.Namespace Then
				Me.Namespace = table.Namespace
			End If
			Me.Prefix = table.Prefix
			Me.MinimumCapacity = table.MinimumCapacity
			Me.DisplayExpression = table.DisplayExpression
		End Sub

		<System.ComponentModel.Browsable(False)> _
		Public ReadOnly Property Count() As Integer
			Get
				Return Me.Rows.Count
			End Get
		End Property

		Friend ReadOnly Property RoleIDColumn() As DataColumn
			Get
				Return Me.columnRoleID
			End Get
		End Property

		Friend ReadOnly Property NameColumn() As DataColumn
			Get
				Return Me.columnName
			End Get
		End Property

		Friend ReadOnly Property SecurityColumn() As DataColumn
			Get
				Return Me.columnSecurity
			End Get
		End Property

		Friend ReadOnly Property DescriptionColumn() As DataColumn
			Get
				Return Me.columnDescription
			End Get
		End Property

		Friend ReadOnly Property HourlyRateColumn() As DataColumn
			Get
				Return Me.columnHourlyRate
			End Get
		End Property

		Public Default ReadOnly Property Item(ByVal index As Integer) As RolesAllRow
			Get
				Return CType(Me.Rows(index),RolesAllRow)
			End Get
		End Property

		Public Overloads Sub AddRolesAllRow(ByVal row As RolesAllRow)
			Me.Rows.Add(row)
		End Sub

		''' <summary>
		''' Fills ItemArray by position, so it depends on the column order set in InitClass; RoleID
		''' auto-increments as in TT_Roles.
		''' </summary>
		Public Overloads Function AddRolesAllRow(ByVal Name As String, ByVal Security As String, ByVal Description As String, ByVal HourlyRate As Decimal) As RolesAllRow
			Dim rowRolesAllRow As RolesAllRow = CType(Me.NewRow,RolesAllRow)
			rowRolesAllRow.ItemArray = New Object() {Nothing, Name, Security, Description, HourlyRate}
			Me.Rows.Add(rowRolesAllRow)
			Return rowRolesAllRow
		End Function

		''' <summary>
		''' Depends on the primary key that InitClass sets on RoleID; no match yields Nothing.
		''' </summary>
		Public Function FindByRoleID(ByVal RoleID As Integer) As RolesAllRow
			Return CType(Me.Rows.Find(New Object() {RoleID}),RolesAllRow)
		End Function

		Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return Me.Rows.GetEnumerator
		End Function

		''' <summary>
		''' InitVars rebinds the clone's column fields, which MyBase.Clone leaves unset.
		''' </summary>
		Public Overrides Function Clone() As DataTable
			Dim cln As RolesAllDataTable = CType(MyBase.Clone,RolesAllDataTable)
			cln.InitVars
			Return cln
		End Function

		Protected Overrides Function CreateInstance() As DataTable
			Return New RolesAllDataTable
		End Function

		''' <summary>
		''' Needed after any rebuild that creates columns outside InitClass, such as Merge.
		''' </summary>
		Friend Sub InitVars()
			Me.columnRoleID = Me.Columns("RoleID")
			Me.columnName = Me.Columns("Name")
			Me.columnSecurity = Me.Columns("Security")
			Me.columnDescription = Me.Columns("Description")
			Me.columnHourlyRate = Me.Columns("HourlyRate")
		End Sub

		Private Sub InitClass()
			Me.columnRoleID = New DataColumn("RoleID", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnRoleID)
			Me.columnName = New DataColumn("Name", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnName)
			Me.columnSecurity = New DataColumn("Security", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnSecurity)
			Me.columnDescription = New DataColumn("Description", GetType(System.String), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnDescription)
			Me.columnHourlyRate = New DataColumn("HourlyRate", GetType(System.Decimal), Nothing, System.Data.MappingType.Element)
			Me.Columns.Add(Me.columnHourlyRate)
			' Key name RoleSchemaKey2 keeps it distinct from the TT_Roles key.
			Me.Constraints.Add(New UniqueConstraint("RoleSchemaKey2", New DataColumn() {Me.columnRoleID}, True))
			Me.columnRoleID.AutoIncrement = True
			Me.columnRoleID.AllowDBNull = False
			Me.columnRoleID.ReadOnly = True
			Me.columnRoleID.Unique = True
			Me.columnName.AllowDBNull = False
			Me.columnDescription.AllowDBNull = False
			Me.columnHourlyRate.AllowDBNull = False
		End Sub

		Public Function NewRolesAllRow() As RolesAllRow
			Return CType(Me.NewRow,RolesAllRow)
		End Function

		''' <summary>
		''' Makes every row RolesAllRow, so the casts in Item, Find and the event overrides hold.
		''' </summary>
		Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
			Return New RolesAllRow(builder)
		End Function

		Protected Overrides Function GetRowType() As System.Type
			Return GetType(RolesAllRow)
		End Function

		''' <summary>
		''' Base handlers run first, then the typed event with the cast row.
		''' </summary>
		Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanged(e)
			RaiseEvent RolesAllRowChanged(Me, New RolesAllRowChangeEvent(CType(e.Row,RolesAllRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanging(e)
			RaiseEvent RolesAllRowChanging(Me, New RolesAllRowChangeEvent(CType(e.Row,RolesAllRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleted(e)
			RaiseEvent RolesAllRowDeleted(Me, New RolesAllRowChangeEvent(CType(e.Row,RolesAllRow), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleting(e)
			RaiseEvent RolesAllRowDeleting(Me, New RolesAllRowChangeEvent(CType(e.Row,RolesAllRow), e.Action))
		End Sub

		Public Sub RemoveRolesAllRow(ByVal row As RolesAllRow)
			Me.Rows.Remove(row)
		End Sub
	End Class

	''' <summary>
	''' Typed view of a RolesAll row, indexing through its table's cached column fields.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class RolesAllRow
		Inherits DataRow

		Private tableRolesAll As RolesAllDataTable

		Friend Sub New(ByVal rb As DataRowBuilder)
			MyBase.New(rb)
			Me.tableRolesAll = CType(Me.Table,RolesAllDataTable)
		End Sub

		Public Property RoleID() As Integer
			Get
				Return CType(Me(Me.tableRolesAll.RoleIDColumn),System.Int32)
			End Get
			Set
				Me(Me.tableRolesAll.RoleIDColumn) = value
			End Set
		End Property

		Public Property Name() As String
			Get
				Return CType(Me(Me.tableRolesAll.NameColumn),System.String)
			End Get
			Set
				Me(Me.tableRolesAll.NameColumn) = value
			End Set
		End Property

		''' <summary>
		''' DBNull turns into StrongTypingException; check IsSecurityNull before reading.
		''' </summary>
		Public Property Security() As String
			Get
				Try 
					Return CType(Me(Me.tableRolesAll.SecurityColumn),System.String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set
				Me(Me.tableRolesAll.SecurityColumn) = value
			End Set
		End Property

		''' <summary>
		''' Unguarded like its TT_Roles counterpart; a detached row that was never set throws
		''' InvalidCastException here.
		''' </summary>
		Public Property Description() As String
			Get
				Return CType(Me(Me.tableRolesAll.DescriptionColumn),System.String)
			End Get
			Set
				Me(Me.tableRolesAll.DescriptionColumn) = value
			End Set
		End Property

		Public Property HourlyRate() As Decimal
			Get
				Return CType(Me(Me.tableRolesAll.HourlyRateColumn),System.Decimal)
			End Get
			Set
				Me(Me.tableRolesAll.HourlyRateColumn) = value
			End Set
		End Property

		Public Function IsSecurityNull() As Boolean
			Return Me.IsNull(Me.tableRolesAll.SecurityColumn)
		End Function

		''' <summary>
		''' Writes DBNull, the only column of this table where DBNull is permitted.
		''' </summary>
		Public Sub SetSecurityNull()
			Me(Me.tableRolesAll.SecurityColumn) = System.Convert.DBNull
		End Sub
	End Class

	''' <summary>
	''' Carries the typed row and action for RolesAllDataTable's events.
	''' </summary>
	<System.Diagnostics.DebuggerStepThrough()> _
	Public Class RolesAllRowChangeEvent
		Inherits EventArgs

		Private eventRow As RolesAllRow

		Private eventAction As DataRowAction

		Public Sub New(ByVal row As RolesAllRow, ByVal action As DataRowAction)
			MyBase.New
			Me.eventRow = row
			Me.eventAction = action
		End Sub

		Public ReadOnly Property Row() As RolesAllRow
			Get
				Return Me.eventRow
			End Get
		End Property

		Public ReadOnly Property Action() As DataRowAction
			Get
				Return Me.eventAction
			End Get
		End Property
	End Class
End Class
