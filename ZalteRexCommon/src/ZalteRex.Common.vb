Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.XML
Imports System.Xml.Schema

#Region "--- Interfaces ---"

''' <summary>
''' Sends an e-mail message.
''' </summary>
Public Interface IEmailer

''' <summary>
''' Implementations receive the subject, body, respondent and address as plain strings, in
''' this parameter order.
''' </summary>
Sub SendEmail ( ByVal subject As String, ByVal message As String, ByVal respondent As String, ByVal email As String )

End Interface


Public Interface IResourceProvider
Function GetResourceString(ByVal resourceStringID As String) As String
End Interface

''' <summary>
''' Items are stored and looked up by string key. InvalidateItem drops one key, while
''' CleanupCachedItems acts on the whole cache.
''' </summary>
Public Interface ICacheProvider
Function GetItem ( ByVal key As String ) As Object
Sub AddItem ( ByVal key As String, ByVal cacheObject As Object )
Sub InvalidateItem ( ByVal key As String )
Sub CleanupCachedItems ()
End Interface

#End Region

''' <summary>
''' Serializable works together with the SerializationInfo constructor below.
''' DebuggerStepThrough makes the debugger step over the members of this class.
''' </summary>
<Serializable(), _
DebuggerStepThrough(), _
System.ComponentModel.DesignerCategoryAttribute("code"), _
System.ComponentModel.ToolboxItem(True)> _
Public Class CustomerSchema
	Inherits DataSet

	Private tableTT_CustomerDetails As TT_CustomerDetailsDataTable

	' <summary>
	' Initializes a new instance of the <see cref="CustomerSchema"></see> class.
	' </summary>
	Public Sub New()
		InitClass()
		Dim schemaChangedDelegate As System.ComponentModel.CollectionChangeEventHandler = New System.ComponentModel.CollectionChangeEventHandler(AddressOf SchemaChanged)
		AddHandler Me.Tables.CollectionChanged, schemaChangedDelegate
		AddHandler Me.Relations.CollectionChanged, schemaChangedDelegate
	End Sub

	' <summary>
	' Initializes a new instance of the <see cref="CustomerSchema"></see> class.
	' </summary>
	' <param name="info">The info.</param>
	' <param name="context">The context.</param>
	Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)), String)
		' The "XmlSchema" entry holds the schema written at serialization time. When it is
		' missing, the default schema from InitClass is used instead.
		If (Not (strSchema) Is Nothing) Then
			Dim ds As DataSet = New DataSet()
			ds.ReadXmlSchema(New XmlTextReader(New StringReader(strSchema)))
			' If the serialized schema has no TT_CustomerDetails table, none is added.
			' TT_CustomerDetails then returns Nothing.
			If (Not (ds.Tables("TT_CustomerDetails")) Is Nothing) Then
				' The table is added before Merge so that Merge fills this typed table rather
				' than creating a plain DataTable. This constructor copies only table-level
				' settings. The columns arrive through Merge with MissingSchemaAction.Add.
				Me.Tables.Add(New TT_CustomerDetailsDataTable(ds.Tables("TT_CustomerDetails")))
			End If
			Me.DataSetName = ds.DataSetName
			Me.Prefix = ds.Prefix
			Me.Namespace = ds.Namespace
			Me.Locale = ds.Locale
			Me.CaseSensitive = ds.CaseSensitive
			Me.EnforceConstraints = ds.EnforceConstraints
			Me.Merge(ds, False, MissingSchemaAction.Add)
			' InitVars must run after Merge. Before that, the columns do not exist yet and
			' every cached column field would be Nothing.
			Me.InitVars()
		Else
			Me.InitClass()
		End If
		' Row data is loaded only after the schema above is in place, so the values have
		' columns to land in.
		Me.GetSerializationData(info, context)
		Dim schemaChangedDelegate As System.ComponentModel.CollectionChangeEventHandler = New System.ComponentModel.CollectionChangeEventHandler(AddressOf Me.SchemaChanged)
		AddHandler Me.Tables.CollectionChanged, schemaChangedDelegate
		AddHandler Me.Relations.CollectionChanged, schemaChangedDelegate
	End Sub

	<System.ComponentModel.Browsable(False), _
	System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content)> Public ReadOnly Property TT_CustomerDetails() As TT_CustomerDetailsDataTable
		Get
			' This can be Nothing after deserializing a schema without this table, or after
			' the table has been removed.
			Return Me.tableTT_CustomerDetails
		End Get
	End Property

	' <summary>
	' Creates a clone of this instance.
	' </summary>
	' <returns>
	' A new <see cref="DataSet"></see> with the same schema.
	' </returns>
	Public Overrides Function Clone() As DataSet
		Dim cln As CustomerSchema = CType(MyBase.Clone, CustomerSchema)
		' The base clone copies the tables, but the cached table field would still point at
		' this instance's table. InitVars rebinds it to the clone's own table.
		cln.InitVars()
		Return cln
	End Function

	' <summary>
	' Reset unwanted properties.
	' </summary>
	' <returns></returns>
	Protected Overrides Function ShouldSerializeTables() As Boolean
		' Returning False keeps the designer from writing the Tables collection into code,
		' since InitClass recreates the table on construction.
		Return False
	End Function

	' <summary>
	' Reset unwanted properties.
	' </summary>
	' <returns></returns>
	Protected Overrides Function ShouldSerializeRelations() As Boolean
		' Relations are kept out of designer serialization for the same reason as Tables.
		Return False
	End Function

	' <summary>
	' Reads the XML serializable.
	' </summary>
	' <param name="reader">The reader.</param>
	Protected Overrides Sub ReadXmlSerializable(ByVal reader As XmlReader)
		' Reset empties the DataSet first, so nothing from earlier content survives the read.
		Me.Reset()
		Dim ds As DataSet = New DataSet()
		ds.ReadXml(reader)
		If (Not (ds.Tables("TT_CustomerDetails")) Is Nothing) Then
			Me.Tables.Add(New TT_CustomerDetailsDataTable(ds.Tables("TT_CustomerDetails")))
		End If
		Me.DataSetName = ds.DataSetName
		Me.Prefix = ds.Prefix
		Me.Namespace = ds.Namespace
		Me.Locale = ds.Locale
		Me.CaseSensitive = ds.CaseSensitive
		Me.EnforceConstraints = ds.EnforceConstraints
		' preserveChanges is False, so values read from the XML take precedence over any
		' current values.
		Me.Merge(ds, False, MissingSchemaAction.Add)
		Me.InitVars()
	End Sub

	' <summary>
	' Gets the schema serializable.
	' </summary>
	' <returns></returns>
	Protected Overrides Function GetSchemaSerializable() As XmlSchema
		Dim stream As MemoryStream = New MemoryStream()
		Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
		' The stream is rewound because the writer leaves it positioned at the end. Reading
		' from there would find no schema.
		stream.Position = 0
		Return XmlSchema.Read(New XmlTextReader(stream), Nothing)
	End Function

	' <summary>
	' Inits the vars.
	' </summary>
	Friend Sub InitVars()
		' The cast yields Nothing when the table is absent. The null check below depends on
		' that.
		Me.tableTT_CustomerDetails = CType(Me.Tables("TT_CustomerDetails"), TT_CustomerDetailsDataTable)
		If (Not (Me.tableTT_CustomerDetails) Is Nothing) Then
			Me.tableTT_CustomerDetails.InitVars()
		End If
	End Sub

	' <summary>
	' Inits the class.
	' </summary>
	Private Sub InitClass()
		Me.DataSetName = "CustomerSchema"
		Me.Prefix = ""
		Me.Namespace = "http://tempuri.org/CustomerSchema.xsd"
           ' A fixed culture makes sorting, string comparison and expression parsing behave the
           ' same on every machine, whatever the thread culture is.
           Me.Locale = New System.Globalization.CultureInfo("en-US")
		' With case-insensitive comparison, Select and sorting on text columns ignore letter
		' case.
		Me.CaseSensitive = False
		Me.EnforceConstraints = True
		Me.tableTT_CustomerDetails = New TT_CustomerDetailsDataTable()
		Me.Tables.Add(Me.tableTT_CustomerDetails)
	End Sub

	' <summary>
	' Shoulds the serialize TT_ CustomerDetails.
	' </summary>
	' <returns></returns>
	Private Function ShouldSerializeTT_CustomerDetails() As Boolean
		' The table property is likewise kept out of designer serialization, since InitClass
		' always recreates it.
		Return False
	End Function

	' <summary>
	' Handles the SchemaChanged event of the dataTable control.
	' </summary>
	' <param name="sender">The source of the event.</param>
	' <param name="e">The <see cref="CollectionChangeEventArgs"></see> instance containing the event data.</param>
	Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
		' Removing a table or relation re-runs InitVars. If TT_CustomerDetails itself was
		' removed, the cached field becomes Nothing rather than pointing at a detached table.
		If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
			Me.InitVars()
		End If
	End Sub

	Public Delegate Sub TT_CustomerDetailsRowChangeEventHandler(ByVal sender As Object, ByVal e As TT_CustomerDetailsRowChangeEvent)

	''' <summary>
	''' Represents the strongly named DataTable class.
	''' </summary>
	<DebuggerStepThrough()> _
	Public Class TT_CustomerDetailsDataTable
		Inherits DataTable
		Implements IEnumerable

		Private columnCustomerID As DataColumn

		Private columnCompanyName As DataColumn

		Private columnAddress1 As DataColumn

		Private columnAddress2 As DataColumn

		Private columnCity As DataColumn

		Private columnCountry As DataColumn

		Private columnZIP As DataColumn

		Private columnPhone1 As DataColumn

		Private columnPhone2 As DataColumn

		Private columnFax As DataColumn

		Private columnHourlyRate As DataColumn

		Private columnNotes As DataColumn

		Private columnState As DataColumn

		Private columnStatus As DataColumn

		' <summary>
		' Initializes a new instance of the <see cref="TT_CustomerDetailsDataTable"></see> class.
		' </summary>
		Friend Sub New()
			MyBase.New("TT_CustomerDetails")
			Me.InitClass()
		End Sub

		' <summary>
		' Initializes a new instance of the <see cref="TT_CustomerDetailsDataTable"></see> class.
		' </summary>
		' <param name="table">The table.</param>
		Friend Sub New(ByVal table As DataTable)
			' The source table must belong to a DataSet, because table.DataSet is read without
			' a check. Each setting is copied only where it differs from the DataSet's, so the
			' others keep inheriting from the DataSet.
			MyBase.New(table.TableName)
			If table.CaseSensitive <> table.DataSet.CaseSensitive Then
				Me.CaseSensitive = table.CaseSensitive
			End If
			' Locales are compared by culture name, for example "en-US" against "fr-FR".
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

		' <summary>
		' Gets the number of <see cref="TT_CustomerDetailsRow"></see> rows.
		' </summary>
		<System.ComponentModel.Browsable(False)> _
		Public ReadOnly Property Count() As Integer
			Get
				' Rows.Count includes rows that are marked Deleted but not yet accepted.
				Return Me.Rows.Count
			End Get
		End Property

		Friend ReadOnly Property CustomerIDColumn() As DataColumn
			Get
				Return Me.columnCustomerID
			End Get
		End Property

		Friend ReadOnly Property CompanyNameColumn() As DataColumn
			Get
				Return Me.columnCompanyName
			End Get
		End Property

		Friend ReadOnly Property Address1Column() As DataColumn
			Get
				Return Me.columnAddress1
			End Get
		End Property

		Friend ReadOnly Property Address2Column() As DataColumn
			Get
				Return Me.columnAddress2
			End Get
		End Property

		Friend ReadOnly Property CityColumn() As DataColumn
			Get
				Return Me.columnCity
			End Get
		End Property

		Friend ReadOnly Property CountryColumn() As DataColumn
			Get
				Return Me.columnCountry
			End Get
		End Property

		Friend ReadOnly Property ZIPColumn() As DataColumn
			Get
				Return Me.columnZIP
			End Get
		End Property

		Friend ReadOnly Property Phone1Column() As DataColumn
			Get
				Return Me.columnPhone1
			End Get
		End Property

		Friend ReadOnly Property Phone2Column() As DataColumn
			Get
				Return Me.columnPhone2
			End Get
		End Property

		Friend ReadOnly Property FaxColumn() As DataColumn
			Get
				Return Me.columnFax
			End Get
		End Property

		Friend ReadOnly Property HourlyRateColumn() As DataColumn
			Get
				Return Me.columnHourlyRate
			End Get
		End Property

		Friend ReadOnly Property NotesColumn() As DataColumn
			Get
				Return Me.columnNotes
			End Get
		End Property

		Friend ReadOnly Property StateColumn() As DataColumn
			Get
				Return Me.columnState
			End Get
		End Property

		Friend ReadOnly Property StatusColumn() As DataColumn
			Get
				Return Me.columnStatus
			End Get
		End Property

		' <summary>
		' Gets the <see cref="TT_CustomerDetailsRow"></see> at the specified index.
		' </summary>
		Public Default ReadOnly Property Item(ByVal index As Integer) As TT_CustomerDetailsRow
			Get
				Return CType(Me.Rows(index), TT_CustomerDetailsRow)
			End Get
		End Property

		Public Event TT_CustomerDetailsRowChanged As TT_CustomerDetailsRowChangeEventHandler

		Public Event TT_CustomerDetailsRowChanging As TT_CustomerDetailsRowChangeEventHandler

		Public Event TT_CustomerDetailsRowDeleted As TT_CustomerDetailsRowChangeEventHandler

		Public Event TT_CustomerDetailsRowDeleting As TT_CustomerDetailsRowChangeEventHandler

		' <summary>
		' Adds the <see cref="TT_CustomerDetailsRow"></see> row.
		' </summary>
		' <param name="row">The row.</param>
		Public Overloads Sub AddTT_CustomerDetailsRow(ByVal row As TT_CustomerDetailsRow)
			' This throws if the row belongs to another table or is already in this one. It
			' also throws if a non-null column is still unset.
			Me.Rows.Add(row)
		End Sub

		' <summary>
		' Adds the <see cref="TT_CustomerDetailsRow"></see> row.
		' </summary>
		' <param name="CompanyName">Name of the company.</param>
		' <param name="Address1">The address1.</param>
		' <param name="Address2">The address2.</param>
		' <param name="City">The city.</param>
		' <param name="Country">The country.</param>
		' <param name="ZIP">The ZIP.</param>
		' <param name="Phone1">The phone1.</param>
		' <param name="Phone2">The phone2.</param>
		' <param name="Fax">The fax.</param>
		' <param name="HourlyRate">The hourly rate.</param>
		' <param name="Notes">The notes.</param>
		' <param name="State">The state.</param>
		' <param name="Status">if set to <c>true</c> [status].</param>
		' <returns>The added <see cref="TT_CustomerDetailsRow"></see> row.</returns>
		Public Overloads Function AddTT_CustomerDetailsRow(ByVal CompanyName As String, ByVal Address1 As String, ByVal Address2 As String, ByVal City As String, ByVal Country As String, ByVal ZIP As String, ByVal Phone1 As String, ByVal Phone2 As String, ByVal Fax As String, ByVal HourlyRate As Decimal, ByVal Notes As String, ByVal State As String, ByVal Status As Boolean) As TT_CustomerDetailsRow
			Dim rowTT_CustomerDetailsRow As TT_CustomerDetailsRow = CType(Me.NewRow, TT_CustomerDetailsRow)
			' The values must follow the column order set up in InitClass. Nothing goes in the
			' CustomerID slot so that AutoIncrement assigns the key. Passing a number there
			' instead would fail, because the column is ReadOnly.
			rowTT_CustomerDetailsRow.ItemArray = New Object() {Nothing, CompanyName, Address1, Address2, City, Country, ZIP, Phone1, Phone2, Fax, HourlyRate, Notes, State, Status}
			Me.Rows.Add(rowTT_CustomerDetailsRow)
			Return rowTT_CustomerDetailsRow
		End Function

		' <summary>
		' Finds the row by its key (<see cref="CustomerIDColumn"></see> value).
		' </summary>
		' <param name="CustomerID">The customer id.</param>
		' <returns></returns>
		Public Function FindByCustomerID(ByVal CustomerID As Integer) As TT_CustomerDetailsRow
			' Returns Nothing when no row has this ID.
			Return CType(Me.Rows.Find(New Object() {CustomerID}), TT_CustomerDetailsRow)
		End Function

		' <summary>
		' <see cref="IEnumerator"></see>.
		' </summary>
		' <returns></returns>
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			' The enumerator yields rows as Object, including rows in the Deleted state.
			' Callers cast each row to TT_CustomerDetailsRow and check RowState where that
			' matters.
			Return Me.Rows.GetEnumerator
		End Function

		' <summary>
		' Creates a clone of this instance.
		' </summary>
		' <returns>
		' A new <see cref="TT_CustomerDetailsDataTable"></see> with the same schema.
		' </returns>
		Public Overrides Function Clone() As DataTable
			Dim cln As TT_CustomerDetailsDataTable = CType(MyBase.Clone, TT_CustomerDetailsDataTable)
			' The cached column fields are rebound to the cloned table's columns. Otherwise
			' the typed properties of the clone's rows would use this table's columns.
			cln.InitVars()
			Return cln
		End Function

		' <summary>
		' Creates a new instance of the DataTable class.
		' </summary>
		' <returns>An instance of a new DataTable object.</returns>
		Protected Overrides Function CreateInstance() As DataTable
			' Clone creates the new table through this method, so the clone keeps the typed
			' class.
			Return New TT_CustomerDetailsDataTable()
		End Function

		' <summary>
		' Inits the vars.
		' </summary>
		Friend Sub InitVars()
			Me.columnCustomerID = MyBase.Columns("CustomerID")
			Me.columnCompanyName = MyBase.Columns("CompanyName")
			Me.columnAddress1 = MyBase.Columns("Address1")
			Me.columnAddress2 = MyBase.Columns("Address2")
			Me.columnCity = MyBase.Columns("City")
			Me.columnCountry = MyBase.Columns("Country")
			Me.columnZIP = MyBase.Columns("ZIP")
			Me.columnPhone1 = MyBase.Columns("Phone1")
			Me.columnPhone2 = MyBase.Columns("Phone2")
			Me.columnFax = MyBase.Columns("Fax")
			Me.columnHourlyRate = MyBase.Columns("HourlyRate")
			Me.columnNotes = MyBase.Columns("Notes")
			Me.columnState = MyBase.Columns("State")
			Me.columnStatus = MyBase.Columns("Status")
		End Sub

		' <summary>
		' Inits the class.
		' </summary>
		Private Sub InitClass()
			Me.columnCustomerID = New DataColumn("CustomerID", GetType(Int32), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnCustomerID)
			Me.columnCompanyName = New DataColumn("CompanyName", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnCompanyName)
			Me.columnAddress1 = New DataColumn("Address1", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnAddress1)
			Me.columnAddress2 = New DataColumn("Address2", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnAddress2)
			Me.columnCity = New DataColumn("City", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnCity)
			Me.columnCountry = New DataColumn("Country", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnCountry)
			Me.columnZIP = New DataColumn("ZIP", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnZIP)
			Me.columnPhone1 = New DataColumn("Phone1", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnPhone1)
			Me.columnPhone2 = New DataColumn("Phone2", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnPhone2)
			Me.columnFax = New DataColumn("Fax", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnFax)
			Me.columnHourlyRate = New DataColumn("HourlyRate", GetType(Decimal), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnHourlyRate)
			Me.columnNotes = New DataColumn("Notes", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnNotes)
			Me.columnState = New DataColumn("State", GetType(String), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnState)
			Me.columnStatus = New DataColumn("Status", GetType(Boolean), Nothing, System.Data.MappingType.Element)
			MyBase.Columns.Add(Me.columnStatus)
			' The final True makes CustomerID the table's primary key. Rows.Find in
			' FindByCustomerID needs a primary key and throws without one.
			Me.Constraints.Add(New UniqueConstraint("CustomerSchemaKey1", New DataColumn() {Me.columnCustomerID}, True))
			' With the default seed of 0 and step of 1, three added rows get the IDs 0, 1 and
			' 2. IDs assigned here are local to this table and are not read from any database.
			Me.columnCustomerID.AutoIncrement = True
			Me.columnCustomerID.AllowDBNull = False
			' ReadOnly means the CustomerID setter throws once the row belongs to the table. A
			' value can only be written to a row that has not been added yet.
			Me.columnCustomerID.ReadOnly = True
			Me.columnCustomerID.Unique = True
			' These columns must hold a value before a row is added. Address2, Phone2, Fax,
			' Notes, State and Status may stay DBNull.
			Me.columnCompanyName.AllowDBNull = False
			Me.columnAddress1.AllowDBNull = False
			Me.columnCity.AllowDBNull = False
			Me.columnCountry.AllowDBNull = False
			Me.columnZIP.AllowDBNull = False
			Me.columnPhone1.AllowDBNull = False
			Me.columnHourlyRate.AllowDBNull = False
		End Sub

		' <summary>
		' Creates a new <see cref="TT_CustomerDetailsRow"></see> row.
		' </summary>
		' <returns></returns>
		Public Function NewTT_CustomerDetailsRow() As TT_CustomerDetailsRow
			Return CType(Me.NewRow, TT_CustomerDetailsRow)
		End Function

		' <summary>
		' Creates the row from builder.
		' </summary>
		' <param name="builder">The builder.</param>
		' <returns></returns>
		Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
			' This makes NewRow always return a TT_CustomerDetailsRow. The casts in
			' AddTT_CustomerDetailsRow, NewTT_CustomerDetailsRow, Item and the On... overrides
			' all rely on it.
			Return New TT_CustomerDetailsRow(builder)
		End Function

		' <summary>
		' Gets the type of the row.
		' </summary>
		' <returns></returns>
		Protected Overrides Function GetRowType() As Type
			Return GetType(TT_CustomerDetailsRow)
		End Function

		' <summary>
		' Raises the <see cref="TT_CustomerDetailsRowChanged"></see> event.
		' </summary>
		' <param name="e">The instance containing the event data.</param>
		Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanged(e)
			' The base handlers run first. The typed event then reports the same row and
			' action, cast to the typed row.
			RaiseEvent TT_CustomerDetailsRowChanged(Me, New TT_CustomerDetailsRowChangeEvent(CType(e.Row, TT_CustomerDetailsRow), e.Action))
		End Sub

		' <summary>
		' Raises the <see cref="TT_CustomerDetailsRowChanging"></see> event.
		' </summary>
		' <param name="e">The instance containing the event data.</param>
		Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanging(e)
			RaiseEvent TT_CustomerDetailsRowChanging(Me, New TT_CustomerDetailsRowChangeEvent(CType(e.Row, TT_CustomerDetailsRow), e.Action))
		End Sub

		' <summary>
		' Raises the <see cref="TT_CustomerDetailsRowDeleted"></see> event.
		' </summary>
		' <param name="e">The instance containing the event data.</param>
		Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleted(e)
			' After deletion, reading the row's current values throws. Handlers should use
			' DataRowVersion.Original or only the Action.
			RaiseEvent TT_CustomerDetailsRowDeleted(Me, New TT_CustomerDetailsRowChangeEvent(CType(e.Row, TT_CustomerDetailsRow), e.Action))
		End Sub

		' <summary>
		' Raises the <see cref="TT_CustomerDetailsRowDeleting"></see> event.
		' </summary>
		' <param name="e">The instance containing the event data.</param>
		Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleting(e)
			' Handlers see the row before deletion, while its values can still be read.
			RaiseEvent TT_CustomerDetailsRowDeleting(Me, New TT_CustomerDetailsRowChangeEvent(CType(e.Row, TT_CustomerDetailsRow), e.Action))
		End Sub

		' <summary>
		' Removes the <see cref="TT_CustomerDetailsRow"></see> row.
		' </summary>
		' <param name="row">The row.</param>
		Public Sub RemoveTT_CustomerDetailsRow(ByVal row As TT_CustomerDetailsRow)
			' Rows.Remove deletes the row and accepts that change at once. No Deleted row
			' remains to be sent as a delete later, unlike calling Delete on the row.
			Me.Rows.Remove(row)
		End Sub
	End Class

	''' <summary>
	''' Represents strongly named DataRow class.
	''' </summary>
	<DebuggerStepThrough()> _
	Public Class TT_CustomerDetailsRow
		Inherits DataRow

		Private tableTT_CustomerDetails As TT_CustomerDetailsDataTable

		' <summary>
		' Initializes a new instance of the <see cref="TT_CustomerDetailsRow"></see> class.
		' </summary>
		' <param name="rb">The rb.</param>
		Friend Sub New(ByVal rb As DataRowBuilder)
			MyBase.New(rb)
			' The row keeps its table so the typed properties can reach the cached column
			' fields. Those fields are valid only after InitClass or InitVars has run on the
			' table.
			Me.tableTT_CustomerDetails = CType(Me.Table, TT_CustomerDetailsDataTable)
		End Sub

		''' <summary>
		''' The getters for the non-null columns have no DBNull handling. They rely on
		''' AllowDBNull False, which is enforced only once the row is in the table. On a
		''' detached row whose value is unset, the cast raises InvalidCastException as is.
		''' </summary>
		Public Property CustomerID() As Integer
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.CustomerIDColumn), Integer)
			End Get
			Set(ByVal value As Integer)
				Me(Me.tableTT_CustomerDetails.CustomerIDColumn) = value
			End Set
		End Property

		Public Property CompanyName() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.CompanyNameColumn), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.CompanyNameColumn) = value
			End Set
		End Property

		Public Property Address1() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.Address1Column), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.Address1Column) = value
			End Set
		End Property

		''' <summary>
		''' Address2 allows DBNull, so the getter throws StrongTypingException for an empty
		''' value. Check IsAddress2Null before reading.
		''' </summary>
		Public Property Address2() As String
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.Address2Column), String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.Address2Column) = value
			End Set
		End Property

		Public Property City() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.CityColumn), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.CityColumn) = value
			End Set
		End Property

		Public Property Country() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.CountryColumn), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.CountryColumn) = value
			End Set
		End Property

		Public Property ZIP() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.ZIPColumn), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.ZIPColumn) = value
			End Set
		End Property

		Public Property Phone1() As String
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.Phone1Column), String)
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.Phone1Column) = value
			End Set
		End Property

		Public Property Phone2() As String
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.Phone2Column), String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.Phone2Column) = value
			End Set
		End Property

		Public Property Fax() As String
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.FaxColumn), String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.FaxColumn) = value
			End Set
		End Property

		Public Property HourlyRate() As Decimal
			Get
				Return CType(Me(Me.tableTT_CustomerDetails.HourlyRateColumn), Decimal)
			End Get
			Set(ByVal value As Decimal)
				Me(Me.tableTT_CustomerDetails.HourlyRateColumn) = value
			End Set
		End Property

		Public Property Notes() As String
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.NotesColumn), String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.NotesColumn) = value
			End Set
		End Property

		Public Property State() As String
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.StateColumn), String)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As String)
				Me(Me.tableTT_CustomerDetails.StateColumn) = value
			End Set
		End Property

		''' <summary>
		''' Status has no AllowDBNull rule, so a row can hold DBNull here even though the
		''' property type is Boolean.
		''' </summary>
		Public Property Status() As Boolean
			Get
				Try
					Return CType(Me(Me.tableTT_CustomerDetails.StatusColumn), Boolean)
				Catch e As InvalidCastException
					Throw New StrongTypingException("Cannot get value because it is DBNull.", e)
				End Try
			End Get
			Set(ByVal value As Boolean)
				Me(Me.tableTT_CustomerDetails.StatusColumn) = value
			End Set
		End Property

		' <summary>
		' Gets a value indicating whether [is address2 null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is address2 null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsAddress2Null() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.Address2Column)
		End Function

		' <summary>
		' Sets the address2 column value to null.
		' </summary>
		Public Sub SetAddress2Null()
			' Use this, not an empty string, to mark the value as absent. IsAddress2Null
			' reports True only for DBNull.
			Me(Me.tableTT_CustomerDetails.Address2Column) = System.Convert.DBNull
		End Sub

		' <summary>
		' Gets a value indicating whether [is phone2 null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is phone2 null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsPhone2Null() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.Phone2Column)
		End Function

		' <summary>
		' Sets the phone2 column value to null.
		' </summary>
		Public Sub SetPhone2Null()
			Me(Me.tableTT_CustomerDetails.Phone2Column) = System.Convert.DBNull
		End Sub

		' <summary>
		' Gets a value indicating whether [is fax null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is fax null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsFaxNull() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.FaxColumn)
		End Function

		' <summary>
		' Sets the fax column value to null.
		' </summary>
		Public Sub SetFaxNull()
			Me(Me.tableTT_CustomerDetails.FaxColumn) = System.Convert.DBNull
		End Sub

		' <summary>
		' Gets a value indicating whether [is notes null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is notes null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsNotesNull() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.NotesColumn)
		End Function

		' <summary>
		' Sets the notes column value to null.
		' </summary>
		Public Sub SetNotesNull()
			Me(Me.tableTT_CustomerDetails.NotesColumn) = System.Convert.DBNull
		End Sub

		' <summary>
		' Gets a value indicating whether [is state null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is state null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsStateNull() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.StateColumn)
		End Function

		' <summary>
		' Sets the state column value to null.
		' </summary>
		Public Sub SetStateNull()
			Me(Me.tableTT_CustomerDetails.StateColumn) = System.Convert.DBNull
		End Sub

		' <summary>
		' Gets a value indicating whether [is status null].
		' </summary>
		' <returns>
		'    <c>true</c> if [is status null]; otherwise, <c>false</c>.
		' </returns>
		Public Function IsStatusNull() As Boolean
			Return Me.IsNull(Me.tableTT_CustomerDetails.StatusColumn)
		End Function

		' <summary>
		' Sets the status column value to null.
		' </summary>
		Public Sub SetStatusNull()
			Me(Me.tableTT_CustomerDetails.StatusColumn) = System.Convert.DBNull
		End Sub
	End Class

	''' <summary>
	''' Row event argument class
	''' </summary>
	<DebuggerStepThrough()> _
	Public Class TT_CustomerDetailsRowChangeEvent
		Inherits EventArgs

		Private eventRow As TT_CustomerDetailsRow

		Private eventAction As DataRowAction

		' <summary>
		' Initializes a new instance of the <see cref="TT_CustomerDetailsRowChangeEvent"></see> class.
		' </summary>
		' <param name="row">The row.</param>
		' <param name="action">The action.</param>
		Public Sub New(ByVal row As TT_CustomerDetailsRow, ByVal action As DataRowAction)
			' The row and action are fixed at construction. The event exposes them read-only.
			MyBase.New()
			Me.eventRow = row
			Me.eventAction = action
		End Sub

		Public ReadOnly Property Row() As TT_CustomerDetailsRow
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


Public Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As ChangedEventArgs)
