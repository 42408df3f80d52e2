Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions

Imports Solvetix.Core
Imports Solvetix.Core.Configuration
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Interfaces
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities

''' <summary>
''' Типизация страниц
''' </summary>
Public Enum ObjectCardPageMode
    Add
    Edit
End Enum

'////////////////////////////////////////////////////////////////////////////////////////////////
'Class ObjectCardPage
''' <summary><b>Usage:</b><br/>
''' If you want to use the page to add or delete records, use stored procedures as the source for the datarset in the 
''' ObjectCardCommandCreated event handler.<br/>
''' E.g.: e.CommandText = "EXEC sp_GetAccount @accountId"<br/>
''' e.Parameters = New Object() {accountId}<br/>
''' <br/>
''' <b>Usage</b><br/>
''' In order to make saving work, you have to add the ControlMapping property to the DynamicProperty for the given 
''' two-dimensional array of {value, mappingName}
''' </summary>
Partial Public Class ObjectCardPage
    Inherits LocalizedPage

    ''' <summary>
    ''' Raised by RefreshReferenceList with the reloaded lookup table.
    ''' </summary>
    Public Event AfterReferenceUpdate(ByVal sender As Object, ByVal e As ReferenceUpdateEventArgs)

#Region "Variables"
    Protected objectCard As DataSet
    Protected objectId As Int32
    Protected objectMapper As MapperBase

    Private _mode As ObjectCardPageMode
    Protected _entity As Entity

    Public Event ObjectCardCommandCreated(ByVal sender As Object, ByVal e As ObjectCardCommandCreatedEventArgs)
#End Region

#Region "Properties"
    Public ReadOnly Property PageMode() As ObjectCardPageMode
        Get
            Return _mode
        End Get
    End Property

    'Property returns the {@code Entity} object to be edited. It is assigned after the {@code Create} method is called  
    Public ReadOnly Property Entity() As Entity
        Get
            Return Me._entity
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Initializes the page in the edit mode
    ''' </summary>
    ''' <param name="objectId">ID of the dit object</param>
    ''' <param name="mapper">Mapper for accessing the object data</param>
    Public Sub Create(ByVal objectId As Int32, ByVal mapper As MapperBase)
        Me.objectId = objectId
        Me.objectMapper = mapper

        ' Each Create adds one handler. Page_Unload removes one, so calling Create twice
        ' leaves an extra handler subscribed.
        AddHandler objectMapper.ObjectCardCommandCreated, New ObjectCardCommandCreatedDelegate(AddressOf objectCardCommandCreatedHandler)
        ' This overload always selects Edit mode, whatever objectId is passed.
        Me._entity = DirectCast(mapper.Find(objectId), Entity)
        Me._mode = ObjectCardPageMode.Edit
    End Sub

    ''' <summary>
    ''' Initializes a page in the add or edit mode. Reads the object ID from {@code Request ("id")}
    ''' </summary>
    ''' <param name="mapper">Mapper for accessing the object data</param>
    Public Sub Create(ByVal mapper As MapperBase)
        'Read ID from query string. If empty or not set - add, else: edit
        If Request("id") = "" Then
            objectId = 0
        Else
            objectId = Int32.Parse(Request("id"))
        End If

        Me.objectMapper = mapper

        AddHandler objectMapper.ObjectCardCommandCreated, New ObjectCardCommandCreatedDelegate(AddressOf objectCardCommandCreatedHandler)

        ' An id of 0 also means Add mode. Entity is not loaded in this mode and stays
        ' unassigned until something sets it.
        If objectId = 0 Then
            Me._mode = ObjectCardPageMode.Add
        Else
            Me._mode = ObjectCardPageMode.Edit
            Me._entity = DirectCast(mapper.Find(objectId), Entity)
        End If
    End Sub

    Public Overridable Sub Bind()
        'Load the data set: general information and lookup data sources
        Me.objectCard = objectMapper.GetObjectCard(objectId)
    End Sub

    Protected Overridable Sub objectCardCommandCreatedHandler(ByVal sender As Object, ByVal e As ObjectCardCommandCreatedEventArgs)
        ' The mapper's event is re-raised with the page as sender, so page code can set
        ' CommandText and Parameters.
        RaiseEvent ObjectCardCommandCreated(Me, e)
    End Sub

    Protected Sub RefreshReferenceList(ByVal propertyName As String, ByVal tableName As String)
        ' The object card is reloaded before the single lookup list is queried again.
        Me.Bind()

        Dim entry As PropertyMapping = Me.objectMapper.GetPropertyMapping(CType(Me.Entity, IDomainObject)).GetEntryByPropertyName(propertyName)
        ' CommandText starts empty. An ObjectCardCommandCreated handler must fill in
        ' CommandText and Parameters before the command is built below.
        Dim e As ObjectCardCommandCreatedEventArgs = New ObjectCardCommandCreatedEventArgs(entry, "", Nothing)

        RaiseEvent ObjectCardCommandCreated(Me, e)

        Dim comm As IDbCommand = Solvetix.Core.Configuration.Provider.GetGenericCommand(e.CommandText, CType(e.Parameters, Object()))
        Dim dataSet As DataSet = Solvetix.Core.Configuration.Provider.ExecuteDataset(comm)

        ' The first table is renamed so AfterReferenceUpdate handlers can tell which lookup
        ' list was refreshed.
        dataSet.Tables(0).TableName = tableName

        RaiseEvent AfterReferenceUpdate(Me, New ReferenceUpdateEventArgs(dataSet.Tables(0)))
    End Sub

    ''' <summary>
    ''' Saves the object being edited (or added). Override this method to add behavior. On base class saves entity using a mapper
    ''' </summary>
    Protected Overridable Sub SaveObject()
        'Save record
        objectMapper.Save(CType(Me.Entity, IDomainObject))
    End Sub

    ''' <summary>
    ''' Deletes the object being edited. Override this method to add behavior. On base class deletes @this.Entity using a mapper.
    ''' </summary>
    Protected Overridable Sub DeleteObject()
        objectMapper.Delete(CType(Me.Entity, IDomainObject))
    End Sub

    ''' <summary>
    ''' Initializes an HTML layout element as a navigational object. When the object is in the add mode, hides all 
    ''' navigational pointers.
    ''' </summary>
    ''' <param name="iteratorType">Parameter iteratorType passed to Iterator.GetPageList method.</param>
    Protected Sub InitObjectCardIterator(ByVal iteratorType As IteratedPage.PageTypeEnum, _
        ByVal hlPrevs As HyperLink(), ByVal hlNexts As HyperLink())
        ' In Add mode there is no current record to step from, so all previous and next links
        ' are hidden.
        If PageMode = ObjectCardPageMode.Edit Then
            MyBase.InitObjectCardIterator(iteratorType, objectId, hlPrevs, hlNexts)
        Else
            For Each link As HyperLink In hlPrevs
                link.Visible = False
            Next

            For Each link As HyperLink In hlNexts
                link.Visible = False
            Next
        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Unload
        ' Unsubscribing at unload stops the mapper from holding a reference to this page after
        ' the request. A new delegate to the same method and target matches the one that was
        ' added.
        If Not objectMapper Is Nothing Then _
            RemoveHandler objectMapper.ObjectCardCommandCreated, New ObjectCardCommandCreatedDelegate(AddressOf objectCardCommandCreatedHandler)
    End Sub
#End Region

End Class


'--------------------------------------------------------------------------------------------------------------------------
'DataGotEventArgs
Public Class DataGotEventArgs
    Inherits EventArgs

    Private _dataTable As DataTable
    Public ReadOnly Property DataTable() As DataTable
        Get
            Return _dataTable
        End Get
    End Property

    Public Sub New(ByVal table As DataTable)
        _dataTable = table
    End Sub
End Class

'////////////////////////////////////////////////////////////////////////////////////////////////
'DataListPage
Partial Public Class DataListPage
    Inherits LocalizedPage

    Public Event FilterValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DataGot(ByVal sender As Object, ByVal e As DataGotEventArgs)

    Protected Overridable Sub OnFilterValueChanged(ByVal srcGrid As DataGrid)
        RaiseEvent FilterValueChanged(Me, New EventArgs)
    End Sub

    Private acquireFilterMethod As AcquireFilterDelegate

    ''' <summary>
    ''' Returns Nothing when no filter delegate was supplied.
    ''' </summary>
    Protected Overridable Function acquireFilter() As Filter
        If Not acquireFilterMethod Is Nothing Then
            Return acquireFilterMethod.Invoke
        Else
            Return Nothing
        End If
    End Function

    Private requestListMethod As RequestListDelegate

    Protected Overridable Function requestList() As DataTable
        If Not requestListMethod Is Nothing Then
            Dim result As DataTable = requestListMethod.Invoke(Me.CurrentUser)

            ' DataGot fires in both branches, before the table is sorted or merged.
            RaiseEvent DataGot(Me, New DataGotEventArgs(result))

            Return result
        Else
            ' With no delegate, an empty table is returned, so the no-data table is shown.
            Dim result As New DataTable()

            RaiseEvent DataGot(Me, New DataGotEventArgs(result))

            Return result
        End If
    End Function

    Private checkUserAccessMethod As DataListPageAccessDelegate

    ''' <summary>
    ''' Access is refused when no delegate was supplied. A page that never calls attachObjects
    ''' always redirects from Bind.
    ''' </summary>
    Protected Overridable Function checkUserAccess(ByVal queryUser As User) As Boolean
        If Not checkUserAccessMethod Is Nothing Then
            Return checkUserAccessMethod.Invoke(queryUser)
        Else
            Return False
        End If
    End Function

    Private _pageObjectMapper As MapperBase

    ''' <summary>
    'Makes assignment of the data grid to be tied up to the condition object
    ''' </summary>
    ''' <param name="destGrid">Datagrid into which the list is loaded and the data are sorted</param>
    ''' <param name="noDataTable">Table that will be displayed if no data is returned from the database</param>
    ''' <param name="gridFormattedColumns">Fields that will be grouped</param>
    ''' <param name="requestListMethod">Method to execute the data request</param>
    ''' <param name="checkUserAccessMethod">Method to check the access rights for the current user</param>
    ''' <param name="acquireFilterMethod">Method to provide a DB query filter</param>
    Protected Sub attachObjects( _
            ByVal destGrid As DataGrid, _
            ByVal noDataTable As HtmlTable, _
            ByVal gridFormattedColumns As Int32(), _
            ByVal mapper As MapperBase, _
            ByVal requestListMethod As RequestListDelegate, _
            ByVal checkUserAccessMethod As DataListPageAccessDelegate, _
            ByVal acquireFilterMethod As AcquireFilterDelegate)
        '// Save reference to pageObjectMapper
        Me.noDataHtmlTable = noDataTable
        Me._pageObjectMapper = mapper

        '// Create listFormatter and save form links to form column matrix
        If Not gridFormattedColumns Is Nothing Then
            ' Grouping is set up only when columns are given. Otherwise formatColumns stays
            ' Nothing.
            Me.listFormatter = New GridGroupFormatter(destGrid, gridFormattedColumns)
            Me.formatColumns = gridFormattedColumns
        End If

        '// Register event handlers
        AddHandler destGrid.SortCommand, New DataGridSortCommandEventHandler(AddressOf grid_SortCommand)
        AddHandler destGrid.ItemCreated, New DataGridItemEventHandler(AddressOf grid_ItemCreated)

        '// Set the data access delegates
        Me.requestListMethod = requestListMethod
        ' These delegates must be set before the FilterList is built below, because
        ' acquireFilter reads acquireFilterMethod.
        Me.checkUserAccessMethod = checkUserAccessMethod
        Me.acquireFilterMethod = acquireFilterMethod

        '// Create a filter
        Me._filterList = New FilterList(Me, acquireFilter())
    End Sub

    Protected Sub SetGridImageSort(ByVal destGrid As DataGrid, ByVal sort As String)
        For Each column As DataGridColumn In destGrid.Columns
            ' The greedy pattern removes everything from the first "<" to the last ">". This
            ' drops the arrow image added by an earlier bind, so icons do not pile up. It also
            ' removes any other markup in the header text.
            column.HeaderText = Regex.Replace(column.HeaderText, "<.*>", String.Empty)
            ' The match is exact against "field ASC" or "field DESC", so callers pass the sort
            ' without SortSuffix.
            If column.SortExpression + " ASC" = sort Then
                column.HeaderText += (" <img src=""./images/up.gif"" border=""0"" >")
            ElseIf column.SortExpression + " DESC" = sort Then
                column.HeaderText += (" <img src=""./images/down.gif"" border=""0"">")
            End If
        Next
    End Sub

#Region "Page Variables"

    Private pageCount As Int32 = 0
    Private currPage As Int32 = 0

    Protected noDataHtmlTable As HtmlTable

#End Region

#Region "Fields & Submodules"

    Private _dataSource As DataTable
    Protected ReadOnly Property DataSource() As DataTable
        Get
            Return _dataSource
        End Get
    End Property

    ''' <summary>
    'The current page of data grid
    ''' </summary>
    Public Property CurrentPage() As Int32
        Get
            Return currPage
        End Get
        Set(ByVal Value As Int32)
            currPage = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ' This code will be in every application. Calls of the return are written in the aspx-file
    Protected listFormatter As GridGroupFormatter
    Protected formatColumns() As Int32

    ' The collumns that will be grouped
    Private _needGroupByNames() As String = New String() {"assign", "manager"}

    ''' <summary>
    ' Merges the same Rows in a DataTable.
    ' "Same" is the Rows whose selected values (specified in _needGroupByNames) are the same
    ' </summary>
    ' <param name="dt">Merged DataTable</param>
    Protected Sub MergeColumn(ByRef dt As DataTable)
        ' Rows are merged on the fixed column names "assign" and "manager".
        Dim st As StringFormatter = New StringFormatter(dt, Me._needGroupByNames)
        Dim newDt As DataTable = st.MergeColumns

        ' When the formatter returns Nothing, the caller keeps its own table. Otherwise dt is
        ' replaced by the merged table, and the later steps use that table.
        If newDt Is Nothing Then Return
        dt = newDt
    End Sub

    ''' <summary>
    'MPD Loads a record from database into data grid. It is assumed that in form will be all properties of filter,
    'defined by attribute FilterParameter
    ''' </summary>
    ''' <param name="destGrid">Datagrid into which the list is loaded and the data are sorted</param>
    Protected Sub Bind(ByVal destGrid As DataGrid)
        If Not checkUserAccess(Me.CurrentUser) Then
            ' Response.Redirect ends the request here, so no data is loaded for a user without
            ' access.
            Response.Redirect("AccessDenied.aspx")
        End If

        Dim dt As DataTable = requestList()
        Me._dataSource = dt

        ' The sort has the form "field ASC" or "field DESC", plus ",suffix" when SortSuffix is
        ' not empty. For example: "id DESC,name".
        dt.DefaultView.Sort = Me.SortField + " " & IIf(Me.SortAscending, "ASC", "DESC") & IIf(SortSuffix.Length > 0, ("," + SortSuffix), "")

        '// Merge the  same Rows in DataTable dt
        MergeColumn(dt)

        If _iteratorInitialized Then
            ' The page list is built from the sorted view, so its order matches the grid. It
            ' is stored only after InitIterator has been called.
            Session.Item("pageit") = PageIterator.GetPageList(_iteratorType, dt.DefaultView)
        End If

        ' //* Set the direction of sorting of arrow in the table heading
        SetGridImageSort(destGrid, Me.SortField + " " & IIf(Me.SortAscending, "ASC", "DESC"))

        ' CurrentPageIndex is clamped to the last page that exists. For example, with 45 rows,
        ' PageSize 10 and CurrentPage 7, Floor(44 / 10) = 4, so index 4 is used. With 0 rows
        ' the upper bound is Floor(-1 / 10) = -1, and Math.Max lifts it to 0.
        destGrid.DataSource = dt.DefaultView

        'Set the current page
        destGrid.CurrentPageIndex = CType(Math.Max(0, Math.Min(CurrentPage, Math.Floor((dt.DefaultView.Count - 1) / destGrid.PageSize))), Int32)

        'Привязываем данные
        destGrid.DataBind()

        ' Exactly one of the no-data table and the grid is visible. noDataHtmlTable must have
        ' been set by attachObjects first.
        Me.noDataHtmlTable.Visible = (dt.DefaultView.Count = 0)
        destGrid.Visible = Not Me.noDataHtmlTable.Visible

        '// Perform property settings
        noDataHtmlTable = Me.noDataHtmlTable
    End Sub

    ''' <summary>
    ' The field by which is made sorting
    ''' </summary>
    Protected Property SortField() As String
        Get
            ' When no value is stored, the mapper's PKName becomes the sort field.
            ' attachObjects must run before the first read.
            Dim res As Object = Me("sortField")
            If res Is Nothing Then
                Me("sortField") = Me._pageObjectMapper.PKName
                Return Me._pageObjectMapper.PKName
            Else
                Return CType(res, String)
            End If
        End Get
        Set(ByVal Value As String)
            ' Setting the field that is already current on a postback reverses the direction.
            ' Setting a different field keeps the current direction. On the first read the
            ' getter stores PKName, so choosing the key column first also toggles.
            If Value = Me.SortField And Me.IsPostBack Then
                Me.SortAscending = Not Me.SortAscending
            End If
            Me("sortField") = Value
        End Set
    End Property

    ''' <summary>
    ' The addition to the sorting condition (appended to the end after a comma)
    ''' </summary>
    Protected Property SortSuffix() As String
        Get
            Dim res As Object = Me("sortSuffix")
            If res Is Nothing Then
                Me("sortSuffix") = ""
                Return ""
            Else
                Return CType(res, String)
            End If
        End Get
        Set(ByVal Value As String)
            Me("sortSuffix") = Value
        End Set
    End Property

    ''' <summary>
    'Sort direction
    ''' </summary>
    Protected Property SortAscending() As Boolean
        Get
            ' The default is ascending, and this default is not stored on read.
            Dim res As Object = Me("sortAscending")
            If res Is Nothing Then
                Return True
            Else
                Return CType(res, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me("sortAscending") = Value
        End Set
    End Property
#End Region

#Region "Event Handlers"
    ' On sorting
    Private Sub grid_SortCommand(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        ' Assigning SortField may toggle the direction (see the setter) before the rebind.
        Me.SortField = e.SortExpression
        Bind(CType(sender, DataGrid))
    End Sub

    'Добавляет строку со сводкой
    Private Sub grid_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        Dim grid As DataGrid = CType(sender, DataGrid)
        Dim item As DataGridItem = e.Item
        ' Only the pager row is changed. Other items are left as they were created.
        If item.ItemType <> ListItemType.Pager Then Return

        '// Displays the paging footer
        If grid.PageCount > 1 Then
            '// Align the footer to left
            grid.PagerStyle.HorizontalAlign = HorizontalAlign.Left

            '// Move the footer
            Dim oldCell As TableCell = item.Cells(0)
            ' The pager row is rebuilt as three cells: a "page" label, the original page links
            ' narrowed by two columns, and a "page X of Y" cell. The total span stays the
            ' same. Cells(2) assumes the pager row started with exactly one cell.
            oldCell.ColumnSpan = oldCell.ColumnSpan - 2

            item.Cells.AddAt(0, New TableCell)
            item.Cells(0).Text = Me.RM.GetResourceString("page") + item.Cells(0).Text
            item.Cells(0).HorizontalAlign = HorizontalAlign.Right
            item.Cells.Add(New TableCell)
            ' The "page01" resource is formatted with a 1-based page number and the page
            ' count. For example, index 0 of 5 pages shows 1 and 5.
            item.Cells(2).Text = String.Format(Me.RM.GetResourceString("page01"), grid.CurrentPageIndex + 1, grid.PageCount)
            item.Cells(2).HorizontalAlign = HorizontalAlign.Right
        Else
            '// Hide footer
            grid.PagerStyle.Visible = False
        End If


        '// Release memory
        item = Nothing
    End Sub
#End Region

#Region "Filter"
    Private _filterList As FilterList
    ''' <summary>
    'Property returns the current filter object for this condition list
    ''' </summary>
    Protected ReadOnly Property FilterList() As FilterList
        Get
            Return Me._filterList
        End Get
    End Property
#End Region

#Region "Iterator"
    Private _iteratorType As IteratedPage.PageTypeEnum
    Private _iteratorInitialized As Boolean = False
#End Region

#Region "Page Overrides"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init

    End Sub

    ''' <summary>
    ' Must be called by the subclass to initialize necessary values
    ' </summary>
    Protected Sub InitIterator(ByVal iteratorType As IteratedPage.PageTypeEnum)
        Me._iteratorType = iteratorType
        Me._iteratorInitialized = True
    End Sub
#End Region

End Class

Public Delegate Function AcquireFilterDelegate() As Filter
Public Delegate Function DataListPageAccessDelegate(ByVal queryUser As User) As Boolean
Public Delegate Function RequestListDelegate(ByVal queryUser As User) As DataTable

'////////////////////////////////////////////////////////////////////////////////////////////////
'PageNumber
Public Structure PageNumber
    Public Number As Int32
    Public GridId As String
End Structure

'////////////////////////////////////////////////////////////////////////////////////////////////
'IFormatter
' Allows formatting of objects
Public Interface IFormatter
    Sub FormatObject(ByVal aiType As Int32, ByRef aObj As Object)
    Sub FormatObject(ByRef aObj As Object, ByRef aObjSrc As Object)
End Interface
