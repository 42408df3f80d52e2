' Maintains four lookup lists (statuses, bug types, categories and priorities), each shown in a
' DataGrid with its own pager control, add form and inline edit, delete and sort. Each list is a
' lazily loaded DataTable property that reads from a service mapper or a stored procedure and
' applies the session's sort; the Bind methods bind a grid to that table's DefaultView. Command
' handlers validate input, write through the mapper or StorageProxy, reset the property to Nothing
' and rebind, so the next read reloads from storage. Rows are found by DataSetIndex in the sorted
' view, so the view sort must match what the grid last rendered. Sort field and direction live in
' session as four-element arrays indexed by SortEnum.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports ZalteRex.Common
Imports ZalteRex.Common.Configuration
Imports ZalteRex.DataFacade
Imports ZalteRex.DataFacade.DataProvider
Imports ZalteRex.Web.Security
Imports ZalteRex.Web.Security.TTSecurity
Imports ZalteRex.Web.ComboTreeAndGrid
Imports ZalteRex.Web.Common
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

Public Class Administration
    Inherits NavigatedPage


#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents MyTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblStatusList As System.Web.UI.WebControls.Label
    Protected WithEvents lblBugTypes As System.Web.UI.WebControls.Label
    Protected WithEvents lblCategories As System.Web.UI.WebControls.Label
    Protected WithEvents lblPriorities As System.Web.UI.WebControls.Label
    Protected WithEvents dgStatus As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Name typed for a new status; the add handler cleans it with CleanStringRegex and resets it
    ''' to empty after a successful insert.
    ''' </summary>
    Protected WithEvents tbName As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Name for a new bug type, cleared after the insert succeeds.
    ''' </summary>
    Protected WithEvents tbBTName As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Duration for a new category; it is sent to sp_AddDefCategory as a string, not converted
    ''' here.
    ''' </summary>
    Protected WithEvents tbDur As System.Web.UI.WebControls.TextBox

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region
    ''' <summary>
    ''' Compared with each status row's ID in dgStatus_PreRender.
    ''' </summary>
    Private Const STATUSES_NUM As Integer = 19
    Private Const BUGTYPES_NUM As Integer = 6
    Private Const CATEGORIES_NUM As Integer = 3
    Private Const PRIORITIES_NUM As Integer = 4
    ''' <summary>
    ''' Indexes into the session arrays returned by SortDirection and currentSortField, so member
    ''' order must match the order of the default arrays below.
    ''' </summary>
    Public Enum SortEnum
        Status = 0
        BugType = 1
        Category = 2
        Priority = 3
    End Enum

    ''' <summary>
    ''' The first read in a session puts the default array into session; later reads return that
    ''' stored array. Writing one of its elements, as ReverseDirection does through ByRef, changes
    ''' the session's array, so the direction carries over to the next request.
    ''' </summary>
    Private ReadOnly Property SortDirection() As String()
        Get
            If Session("sortDirection") Is Nothing Then
                Session("sortDirection") = _defaultSortDirection
            End If
            Return CType(Session("sortDirection"), String())
        End Get
    End Property
    ''' <summary>
    ''' Works like SortDirection. Sort handlers write one element directly through this read-only
    ''' property, because the property returns the array object held in session rather than a copy
    ''' of it.
    ''' </summary>
    Private ReadOnly Property currentSortField() As String()
        Get
            If Session("currentSortField") Is Nothing Then
                Session("currentSortField") = _defaultSortField
            End If
            Return CType(Session("currentSortField"), String())
        End Get
    End Property
    ''' <summary>
    ''' An instance field, so each page object builds a new array; a new session therefore stores
    ''' its own array and never shares one with other sessions.
    ''' </summary>
    Private _defaultSortDirection As String() = New String() {"ASC", "ASC", "ASC", "ASC"}
    ''' <summary>
    ''' In SortEnum order: statuses sort by StatusName, and bug types, categories and priorities
    ''' sort by Name. A fresh session therefore starts with "StatusName ASC" and "Name ASC".
    ''' </summary>
    Private _defaultSortField As String() = New String() {"StatusName", "Name", "Name", "Name"}
    ''' <summary>
    ''' Reads each list property, which loads any table not yet loaded in this request, and
    ''' reapplies the stored sort to its view. Called only on the first GET, before any grid is
    ''' bound, so the grids start in the session's saved order.
    ''' </summary>
    Private Sub SetDefaultSorting()
        Me.Statuses.DefaultView.Sort = currentSortField(SortEnum.Status) & " " & SortDirection(SortEnum.Status)
        Me.BugTypes.DefaultView.Sort = currentSortField(SortEnum.BugType) & " " & SortDirection(SortEnum.BugType)
        Me.Categories.DefaultView.Sort = currentSortField(SortEnum.Category) & " " & SortDirection(SortEnum.Category)
        Me.Priorities.DefaultView.Sort = currentSortField(SortEnum.Priority) & " " & SortDirection(SortEnum.Priority)
    End Sub

    ''' <summary>
    ''' Categories and bug types go through stored procedures on this storage object; statuses and
    ''' priorities go through their service mappers.
    ''' </summary>
    Private Dbstorage As StorageProxy = StorageProxy.Storage
    Private _statuses As DataTable = Nothing
    ''' <summary>
    ''' Cached for this request only, because the page object is rebuilt on every postback. A table
    ''' with no columns or no rows counts as not loaded, so an empty list is queried again on every
    ''' read. Setting Nothing forces the next read to reload.
    ''' Each read from the database takes the stored sort, so row indexes match the grid's rows.
    ''' </summary>
    Private Property Statuses() As DataTable
        Get
            If _statuses Is Nothing OrElse _statuses.Columns.Count = 0 OrElse _statuses.Rows.Count = 0 Then
                _statuses = StatusService.Mapper.GetStatusList
                _statuses.DefaultView.Sort = currentSortField(SortEnum.Status) & " " & SortDirection(SortEnum.Status)
            End If
            Return _statuses
        End Get
        Set(ByVal Value As DataTable)
            _statuses = Value
        End Set
    End Property
    Private _categories As DataTable = Nothing
    ''' <summary>
    ''' Follows the same per-request caching rule as Statuses. Loads the first table of the DataSet
    ''' returned by sp_GetDefaultCategories; the handlers rely on its ID, Name and Abbreviation
    ''' columns.
    ''' </summary>
    Private Property Categories() As DataTable
        Get
            If _categories Is Nothing OrElse _categories.Columns.Count = 0 OrElse _categories.Rows.Count = 0 Then
                _categories = CType(Dbstorage.ExecuteCommand("sp_GetDefaultCategories"), DataSet).Tables(0)
                _categories.DefaultView.Sort = currentSortField(SortEnum.Category) & " " & SortDirection(SortEnum.Category)
            End If
            Return _categories
        End Get
        Set(ByVal Value As DataTable)
            _categories = Value
        End Set
    End Property
    Private _bugTypes As DataTable = Nothing
    ''' <summary>
    ''' Follows the same caching rule as Statuses. Loads the first table from sp_GetDefaultBugTypes;
    ''' the handlers read its ID and Name columns.
    ''' </summary>
    Private Property BugTypes() As DataTable
        Get
            If _bugTypes Is Nothing OrElse _bugTypes.Columns.Count = 0 OrElse _bugTypes.Rows.Count = 0 Then
                _bugTypes = CType(Dbstorage.ExecuteCommand("sp_GetDefaultBugTypes"), DataSet).Tables(0)
                _bugTypes.DefaultView.Sort = currentSortField(SortEnum.BugType) & " " & SortDirection(SortEnum.BugType)
            End If
            Return _bugTypes
        End Get
        Set(ByVal Value As DataTable)
            _bugTypes = Value
        End Set
    End Property
    Private _priorities As DataTable = Nothing
    ''' <summary>
    ''' Follows the same caching rule as Statuses, loading through the priority mapper; the handlers
    ''' read its ID and Name columns.
    ''' </summary>
    Private Property Priorities() As DataTable
        Get
            If _priorities Is Nothing OrElse _priorities.Columns.Count = 0 OrElse _priorities.Rows.Count = 0 Then
                _priorities = PriorityService.Mapper.GetPrioritiesList
                _priorities.DefaultView.Sort = currentSortField(SortEnum.Priority) & " " & SortDirection(SortEnum.Priority)
            End If
            Return _priorities
        End Get
        Set(ByVal Value As DataTable)
            _priorities = Value
        End Set
    End Property
    ''' <summary>
    ''' Checks permission before anything else and binds the four grids only on the first request.
    ''' On postbacks the grids are rebuilt from view state, and only the event handlers rebind.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles MyBase.Load
        ' The right checked is the right to create users. Redirect with endResponse True stops the
        ' request, so a denied user never reaches the binding below.
        If Not PermissionSystem.PermissionService.CanCreateRight(CurrentUser, PermissionSystem.ObjectTypeEnum.User) Then
            Response.Redirect("AccessDenied.aspx", True)
        End If

        If Me.IsPostBack Then Exit Sub
        SetDefaultSorting()
        BindStatuses()
        BindCategories()
        BindBugTypes()
        BindPriorities()
    End Sub
    ''' <summary>
    ''' Binds to the DefaultView so row order follows the current sort, then hands the bound grid to
    ''' its pager control. The other three Bind methods follow the same two steps for their own
    ''' list.
    ''' </summary>
    Private Sub BindStatuses()
        dgStatus.DataSource = Me.Statuses.DefaultView
        dgStatus.DataBind()
        RichGridPagersStatus.GridSource = dgStatus
        RichGridPagersStatus.Bind()
    End Sub

    Private Sub BindCategories()
        dgCategories.DataSource = Me.Categories.DefaultView
        dgCategories.DataBind()
        RichgridpagersCategories.GridSource = dgCategories
        RichgridpagersCategories.Bind()
    End Sub
    Private Sub BindBugTypes()
        dgBugTypes.DataSource = Me.BugTypes.DefaultView
        dgBugTypes.DataBind()
        RichgridpagersBugTypes.GridSource = dgBugTypes
        RichgridpagersBugTypes.Bind()
    End Sub
    Private Sub BindPriorities()
        dgPriorities.DataSource = Me.Priorities.DefaultView
        dgPriorities.DataBind()
        RichgridpagersPriorities.GridSource = dgPriorities
        RichgridpagersPriorities.Bind()
    End Sub
    ''' <summary>
    ''' Returns one more than the highest number already used for the given status type, e.g. a
    ''' stored maximum of 4 gives 5. A DBNull result gives 1.
    ''' </summary>
    Private Function GetMaxStNumberForType(ByVal statusType As String) As Integer
        Dim maxNumber As Object = StatusService.Mapper.GetMaxNumber(statusType)

        If Not maxNumber.GetType.Equals(GetType(DBNull)) Then
            Return CInt(maxNumber) + 1
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Same rule for bug types, but the maximum comes back as a scalar from sp_GetMaxBTNumber
    ''' rather than as a DataSet.
    ''' </summary>
    Private Function GetMaxBTNumber() As Integer
        Dim obj As Object = Me.Dbstorage.ExecuteCommand("sp_GetMaxBTNumber")
        If Not obj.GetType.Equals(GetType(DBNull)) Then
            Return CInt(obj) + 1
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Same rule for priorities, using the maximum from the priority mapper.
    ''' </summary>
    Private Function GetMaxPRNumber() As Integer
        Dim obj As Object = PriorityService.Mapper.GetMaxNumber
        If Not obj.GetType.Equals(GetType(DBNull)) Then
            Return CInt(obj) + 1
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Adds a status from the form. Empty name or type flags the required validator. The same name
    ''' under the same type flags the duplicate validator. Otherwise it inserts with the next number
    ''' for that type, reloads and clears the form.
    ''' </summary>
    Private Sub btnStatAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStatAdd.Click
        Dim s As New Status
        Dim row As DataRow
        s.Name = CleanStringRegex(tbName.Text)
        s.StatusTypeDescriptor = CleanStringRegex(ddlType.selectedValue)

        ' The non-short-circuit Or evaluates both sides; either one empty is enough to reject the
        ' input.
        If s.Name = "" Or s.StatusTypeDescriptor = "" Then
            cvStatusNameRequired.IsValid = False
        Else
            ' The selected value must convert with CBool, e.g. "True" or "False".
            s.TreatAsCompleted = CBool(CleanStringRegex(Me.ddlTreatAsCompleted.selectedValue))
            s.Number = GetMaxStNumberForType(s.StatusTypeDescriptor)

            ' The check runs against the rows already loaded for this request, before the insert.
            For Each row In Statuses.Rows
                ' A clash needs both name and type to match, so "Open" may exist once under each
                ' status type.
                If CType(row("StatusName") = s.Name, Boolean) And CType(row("StatusType") = s.StatusTypeDescriptor, Boolean) Then
                    cvDuplicateStatusName.IsValid = False
                    Exit Sub
                End If
            Next
            StatusService.Mapper.Insert(s)
            ' Dropping the cached table makes BindStatuses query again, so the new row appears in
            ' its sorted place.
            Me.Statuses = Nothing
            BindStatuses()
            Me.tbName.Text = ""
            Me.ddlType.selectedValue = "Task"
        End If
    End Sub

    ''' <summary>
    ''' Adds a category. Validation runs in this order: the duration compare validator, then name
    ''' and abbreviation required, then duration required, then duplicates. The first failing check
    ''' sets its validator and ends the handler.
    ''' </summary>
    Private Sub btnCAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCAdd.Click
        ' The validator is run explicitly here, so its result is known before the handler reads
        ' the fields.
        Me.cvDurationValid.Validate()
        If Not Me.cvDurationValid.IsValid Then Exit Sub

        Dim name, abb, duration As String
        Dim row As DataRow
        name = CleanStringRegex(tbCatName.Text)
        abb = CleanStringRegex(tbAbbrev.Text)
        duration = CleanStringRegex(tbDur.Text)

        If abb = "" Or name = "" Then
            cvCategoryNameRequired.IsValid = False
            Exit Sub
        End If
        If duration = "" Then
            cvDurationRequired.IsValid = False
            Exit Sub
        End If
        For Each row In Categories.Rows
            ' A match on either field rejects the input. For example, a new "Bug"/"BG" clashes
            ' with an existing "Bugfix"/"BG" because the abbreviations match.
            If (row("Name") = name Or row("Abbreviation") = abb) Then
                cvDuplicateCategories.IsValid = False
                Exit Sub
            End If
        Next
        dbstorage.ExecuteCommand("sp_AddDefCategory", name, abb, duration)
        Me.Categories = Nothing
        BindCategories()
        Me.tbCatName.Text = ""
        Me.tbAbbrev.Text = ""
        Me.tbDur.Text = ""
    End Sub

    ''' <summary>
    ''' Adds a bug type with the next bug-type number; names must be non-empty and unique in the
    ''' loaded table.
    ''' </summary>
    Private Sub btnBTAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnBTAdd.Click
        Dim bugTypeName As String = CleanStringRegex(tbBTName.Text)

        ' The next number is looked up before the name is validated, so a rejected name still
        ' costs this database call.
        Dim maxNumber As Integer = GetMaxBTNumber()

        If bugTypeName = "" Then
            cvBugTypeNameRequired.IsValid = False
            Exit Sub
        End If
        Dim row As DataRow
        For Each row In BugTypes.Rows
            If (row("Name") = bugTypeName) Then
                cvDuplicateBugTypes.IsValid = False
                Exit Sub
            End If
        Next
        ' The number and name are passed to the procedure in that order.
        dbstorage.ExecuteCommand("sp_AddDefBugType", maxNumber, bugTypeName)
        Me.BugTypes = Nothing
        BindBugTypes()
        Me.tbBTName.Text = ""
    End Sub

    ''' <summary>
    ''' Adds a priority with the next priority number. Empty or already-listed names are rejected
    ''' through their validators.
    ''' </summary>
    Private Sub btnPRAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnPRAdd.Click
        Dim priorityName As String = CleanStringRegex(tbPriorityName.Text)
        Dim maxNumber As Integer = GetMaxPRNumber()

        If priorityName = "" Then
            cvPriorityNameRequired.IsValid = False
            Exit Sub
        End If

        Dim row As DataRow
        For Each row In Priorities.Rows
            If row("Name") = priorityName Then
                cvDuplicatePriorities.IsValid = False
                Exit Sub
            End If
        Next
        ' The entity is built from the number and name, then inserted through the mapper as a
        ' domain object.
        Dim p As Solvetix.Core.Interfaces.IDomainObject = New ZalteRex.BusinessLogic.Entities.Priority(maxNumber, priorityName)
        PriorityService.Mapper.Insert(p)
        Me.Priorities = Nothing
        BindPriorities()
        Me.tbPriorityName.Text = ""
    End Sub
    ''' <summary>
    ''' Handles the grid's row commands. Edit and Cancel only change EditItemIndex and rebind.
    ''' Delete and Update find the row by DataSetIndex in the sorted view, write the change, drop
    ''' the cached table and rebind.
    ''' </summary>
    Private Sub dgPriorities_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgPriorities.ItemCommand
        Dim gr As DataGrid = CType(source, DataGrid)
        Select Case e.CommandName
            Case "Edit"
                ' ItemIndex is the row's position on the current page, which is what EditItemIndex
                ' expects.
                gr.EditItemIndex = e.Item.ItemIndex
                BindPriorities()

            Case "Cancel"
                gr.EditItemIndex = -1
                BindPriorities()

            Case "Delete"
                ' DataSetIndex counts across all pages. An index past the end of the view deletes
                ' nothing, but the grid is still reloaded.
                If e.Item.DataSetIndex < Me.Priorities.DefaultView.Count Then
                    Dim p As Priority = DirectCast(PriorityService.Mapper.CreateObject(Me.Priorities.DefaultView(e.Item.DataSetIndex).Row), Priority)
                    ' Removability is checked again here, not only through the button disabled in
                    ' ItemDataBound.
                    If PriorityService.Mapper.CanRemovePriority(p.PriorityID) Then

                        PriorityService.Mapper.Delete(p)
                    End If
                End If
                Me.Priorities = Nothing
                BindPriorities()

            Case "Update"
                ' The edit template's text box and validators are found by ID inside the edited
                ' row.
                Dim value As String = CleanStringRegex(CType(e.Item.FindControl("tbDGPriority"), TextBox).Text)
                If value.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdPriorityName"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If
                Dim i As Int32 = 0, row As DataRow
                ' i tracks each row's position in the sorted view. Comparing it to DataSetIndex keeps
                ' the edited row from being reported as its own duplicate.
                For Each row In Priorities.DefaultView.ToTable().Rows
                    If row("Name") = value And e.Item.DataSetIndex <> i Then
                        CType(e.Item.FindControl("cvEdDuplicatePriorities"), CustomValidator).IsValid = False
                        Exit Sub
                    End If
                    i += 1
                Next

                ' The ID is read from the still-cached view at the edited row's position. This is
                ' correct only while the view has the same sort the grid was rendered with.
                PriorityService.Mapper.Update(value, CType(Priorities.DefaultView(e.Item.DataSetIndex)("ID"), Integer))
                gr.EditItemIndex = -1
                Me.Priorities = Nothing
                BindPriorities()
        End Select
    End Sub

    ''' <summary>
    ''' Follows the same Edit, Cancel, Delete and Update pattern as the priorities grid, but calls
    ''' stored procedures through the storage object.
    ''' </summary>
    Private Sub dgBygTypes_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgBugTypes.ItemCommand
        Dim grid As DataGrid = CType(source, DataGrid)
        Select Case e.CommandName
            Case "Edit"
                grid.EditItemIndex = e.Item.ItemIndex
                BindBugTypes()

            Case "Cancel"
                grid.EditItemIndex = -1
                BindBugTypes()

            Case "Delete"
                If e.Item.DataSetIndex < Me.BugTypes.DefaultView.Count Then
                    ' Removability is decided by name. The delete call passes both the ID and the
                    ' name of the row.
                    If CBool(dbstorage.ExecuteCommand("sp_CanRemoveDDBugType", BugTypes.DefaultView(e.Item.DataSetIndex).Row("Name"))) Then
                        dbstorage.ExecuteCommand("sp_DelDefBugType", BugTypes.DefaultView(e.Item.DataSetIndex).Row("ID"), BugTypes.DefaultView(e.Item.DataSetIndex).Row("Name"))
                    End If
                End If
                Me.BugTypes = Nothing
                BindBugTypes()

            Case "Update"
                Dim bugTypeName As String = CleanStringRegex(CType(e.Item.FindControl("tbBugTypeName"), TextBox).Text)
                If bugTypeName.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdBugTypeName"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If
                Dim row As DataRow, i As Int32 = 0
                ' The loop builds a sorted copy of the view so the counter i lines up with
                ' DataSetIndex; the row being edited does not count as its own duplicate.
                For Each row In Bugtypes.DefaultView.ToTable().Rows
                    If row("Name") = bugTypeName And e.Item.DataSetIndex <> i Then
                        CType(e.Item.FindControl("cvEdDuplicateBugTypes"), CustomValidator).IsValid = False
                        Exit Sub
                    End If
                    i += 1
                Next
                ' The new name, the row ID and the row's current name are passed in that order.
                Dbstorage.ExecuteCommand("sp_UpdateDefBugTypes", _
                    bugTypeName, Bugtypes.DefaultView(e.Item.DataSetIndex).Row("ID"), _
                    Bugtypes.DefaultView(e.Item.DataSetIndex).Row("Name"))
                grid.EditItemIndex = -1
                Me.BugTypes = Nothing
                BindBugTypes()

        End Select
    End Sub

    ''' <summary>
    ''' Follows the same command pattern as the other grids. Update checks the page-level duration
    ''' validator, then each required field, then the duration as a number, then duplicates on name
    ''' or abbreviation.
    ''' </summary>
    Private Sub dgCategories_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgCategories.ItemCommand
        Dim grid As DataGrid = CType(source, DataGrid)
        Select Case e.CommandName
            Case "Edit"
                grid.EditItemIndex = e.Item.ItemIndex
                BindCategories()

            Case "Cancel"
                grid.EditItemIndex = -1
                BindCategories()

            Case "Delete"
                If e.Item.DataSetIndex < Me.Categories.DefaultView.Count Then
                    If CBool(dbstorage.ExecuteCommand("sp_CanRemoveDDCategory", Categories.DefaultView(e.Item.DataSetIndex).Row("Name"), Categories.DefaultView(e.Item.DataSetIndex).Row("Abbreviation"))) Then
                        dbstorage.ExecuteCommand("sp_DelDefCategory", Categories.DefaultView(e.Item.DataSetIndex).Row("ID"), Categories.DefaultView(e.Item.DataSetIndex).Row("Name"), Categories.DefaultView(e.Item.DataSetIndex).Row("Abbreviation"))
                    End If
                End If
                Me.Categories = Nothing
                BindCategories()

            Case "Update"
                Me.cvDurationValid.Validate()
                If Not Me.cvDurationValid.IsValid Then Exit Sub

                Dim name As String = CleanStringRegex(CType(e.Item.FindControl("tbCategoryName"), TextBox).Text)
                Dim abbrev As String = CleanStringRegex(CType(e.Item.FindControl("tbAbb"), TextBox).Text)
                Dim dur As String = CleanStringRegex(CType(e.Item.FindControl("tbDuration"), TextBox).Text)

                If name.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdCategoryName"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If
                If abbrev.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdCategoryAbbreviation"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If
                If dur.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdCategoryDuration"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If
                Try
                    ' The duration must parse as a whole number of zero or more. For example, "-3"
                    ' trips the positive check. "abc" or a value out of Int32 range throws, and
                    ' the catch flags the numeric check. "7" passes.
                    If Convert.ToInt32(dur) < 0 Then
                        CType(e.Item.FindControl("cvEdCategoryDurationPositive"), CompareValidator).IsValid = False
                        Exit Sub
                    End If
                Catch ex As Exception
                    CType(e.Item.FindControl("cvEdCategoryDurationNumeric"), CompareValidator).IsValid = False
                    Exit Sub
                End Try


                Dim row As DataRow, i As Int32 = 0
                For Each row In Categories.DefaultView.ToTable().Rows
                    ' As when adding, a clash on name or abbreviation is enough, but the row being
                    ' edited is skipped by comparing its position i with DataSetIndex.
                    If (row("Name") = name Or row("Abbreviation") = abbrev) And e.Item.DataSetIndex <> i Then
                        CType(e.Item.FindControl("cvEdDuplicateCategories"), CustomValidator).IsValid = False
                        Exit Sub
                    End If
                    i += 1
                Next
                ' The new name, abbreviation and duration are passed first, then the row's ID and
                ' its current name and abbreviation.
                Dbstorage.ExecuteCommand("sp_UpdateDefCategories", name, abbrev, dur, Categories.DefaultView(e.Item.DataSetIndex).Row("ID"), Categories.DefaultView(e.Item.DataSetIndex).Row("Name"), Categories.DefaultView(e.Item.DataSetIndex).Row("Abbreviation"))
                grid.EditItemIndex = -1
                Me.Categories = Nothing
                BindCategories()
        End Select
    End Sub

    ''' <summary>
    ''' Handles the status grid's row commands. Delete and Update read the row at DataSetIndex in
    ''' the sorted view. The status type is never edited; only the name and the completed flag
    ''' change.
    ''' </summary>
    Private Sub dgStatus_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgStatus.ItemCommand
        Dim grid As DataGrid = CType(source, DataGrid)
        Dim statusID, statusNumber As Integer
        Dim statusName As String

        Dim treatCompleted As Boolean

        Select Case e.CommandName
            Case "Edit"
                grid.EditItemIndex = e.Item.ItemIndex
                BindStatuses()

            Case "Cancel"
                grid.EditItemIndex = -1
                BindStatuses()

            Case "Delete"

                If e.Item.DataSetIndex < Me.Statuses.DefaultView.Count Then
                    ' The mapper turns the view's row into a Status; removability is then checked
                    ' by its name and type.
                    Dim statusToDelete As Status = DirectCast(StatusService.Mapper.CreateObject(Me.Statuses.DefaultView(e.Item.DataSetIndex).Row), Status)
                    If StatusService.Mapper.CanRemoveStatus(statusToDelete.Name, statusToDelete.StatusTypeDescriptor) Then
                        StatusService.Mapper.Delete(statusToDelete)
                    End If
                End If
                Me.Statuses = Nothing
                BindStatuses()

            Case "Update"
                ' The ID and Number come from the stored row, so an update keeps the status's
                ' number and changes only the name and the completed flag.
                statusID = CInt(Me.Statuses.DefaultView(e.Item.DataSetIndex).Row("ID"))
                statusName = CleanStringRegex(CType(e.Item.FindControl("tbStatusName"), TextBox).Text)
                treatCompleted = CType(CleanStringRegex(CType(e.Item.FindControl("ddlTreatAs"), DropDownList).SelectedValue), Boolean)
                statusNumber = CType(Me.Statuses.DefaultView(e.Item.DataSetIndex).Row("Number"), Integer)
                If statusName.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdStatusName"), RequiredFieldValidator).IsValid = False
                    Exit Sub
                End If

                Dim i As Int32 = 0, row As DataRow
                For Each row In Me.Statuses.DefaultView.ToTable().Rows
                    ' Duplicates are looked for only among statuses of the edited row's own type.
                    ' For example, renaming a "Task" status to a name used only by another type is
                    ' allowed.
                    If row("StatusName") = statusName And row("StatusType") = Me.Statuses.DefaultView(e.Item.DataSetIndex).Row("StatusType") And e.Item.DataSetIndex <> i Then
                        CType(e.Item.FindControl("cvEdDuplicateStatusName"), CustomValidator).IsValid = False
                        Exit Sub
                    End If
                    i += 1
                Next

                StatusService.Mapper.Update(statusName, statusNumber, treatCompleted, statusID)

                grid.EditItemIndex = -1
                Me.Statuses = Nothing
                BindStatuses()
        End Select
    End Sub

    ''' <summary>
    ''' Adds a browser confirm to the delete button, the fourth control in cell 1; a false answer
    ''' from confirm cancels the postback. ItemCreated also fires when items are rebuilt from view
    ''' state, so the prompt stays on every postback.
    ''' </summary>
    Private Sub dgBugTypes_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBugTypes.ItemCreated
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            CType(e.Item.Cells(1).Controls(3), WebControls.ImageButton).Attributes.Add("onclick", "return confirm('" & _
                ResourceProvider.GetResourceString("msgDelDefBugType") & "');")
        End If
    End Sub

    ''' <summary>
    ''' Same confirm prompt for priorities, using the same cell and control position as bug types.
    ''' </summary>
    Private Sub dgPriorities_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPriorities.ItemCreated
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            CType(e.Item.Cells(1).Controls(3), WebControls.ImageButton).Attributes.Add("onclick", "return confirm('" & _
                ResourceProvider.GetResourceString("msgDelDefPriority") & "');")
        End If
    End Sub

    ''' <summary>
    ''' Same confirm prompt for statuses, whose buttons sit in cell 3.
    ''' </summary>
    Private Sub dgStatus_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgStatus.ItemCreated
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            CType(e.Item.Cells(3).Controls(3), WebControls.ImageButton).Attributes.Add("onclick", "return confirm('" & _
                ResourceProvider.GetResourceString("msgDelDefStatus") & "');")
        End If
    End Sub

    ''' <summary>
    ''' Same confirm prompt for categories, whose buttons sit in cell 3.
    ''' </summary>
    Private Sub dgCategories_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgCategories.ItemCreated
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            CType(e.Item.Cells(3).Controls(3), WebControls.ImageButton).Attributes.Add("onclick", "return confirm('" & _
                ResourceProvider.GetResourceString("msgDelDefCategory") & "');")
        End If
    End Sub
    ''' <summary>
    ''' Rows with an ID up to STATUSES_NUM lose both the edit button (Controls(1)) and the delete
    ''' button (Controls(3)). Each row is looked up by its DataSetIndex in the table's sorted view.
    ''' </summary>
    Private Sub dgStatus_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgStatus.PreRender
        Dim dgi As DataGridItem
        ' PreRender runs after the postback event handlers, so it sees the items of any rebind
        ' they did.
        For Each dgi In dgStatus.Items
            If dgi.ItemType = ListItemType.Item Or dgi.ItemType = ListItemType.AlternatingItem Then

                If Me.Statuses.DefaultView(dgi.DataSetIndex)("ID") <= STATUSES_NUM Then
                    dgi.Cells(3).Controls(3).Visible = False
                    dgi.Cells(3).Controls(1).Visible = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hides the delete button when the table holds exactly one row, so the last bug type cannot be
    ''' deleted from the grid. Runs after event handling, so the count is that of the table as last
    ''' loaded in this request.
    ''' </summary>
    Private Sub dgBugTypes_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgBugTypes.PreRender
        Dim dgi As DataGridItem
        For Each dgi In dgBugTypes.Items
            If dgi.ItemType = ListItemType.Item Or dgi.ItemType = ListItemType.AlternatingItem Then

                If Me.BugTypes.Rows.Count = 1 Then
                    dgi.Cells(1).Controls(3).Visible = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The same single-row rule for categories, whose delete button is in cell 3.
    ''' </summary>
    Private Sub dgCategories_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgCategories.PreRender
        Dim dgi As DataGridItem
        For Each dgi In dgCategories.Items
            If dgi.ItemType = ListItemType.Item Or dgi.ItemType = ListItemType.AlternatingItem Then

                If Me.Categories.Rows.Count = 1 Then
                    dgi.Cells(3).Controls(3).Visible = False
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The same single-row rule for priorities.
    ''' </summary>
    Private Sub dgPriorities_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgPriorities.PreRender
        Dim dgi As DataGridItem
        For Each dgi In dgPriorities.Items
            If dgi.ItemType = ListItemType.Item Or dgi.ItemType = ListItemType.AlternatingItem Then

                If Me.Priorities.Rows.Count = 1 Then
                    dgi.Cells(1).Controls(3).Visible = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Disables and greys the delete button of each bug type that sp_CanRemoveDDBugType reports as
    ''' not removable, giving it an "in use" tooltip. This runs only during DataBind, with one
    ''' database call for each bound row.
    ''' </summary>
    Private Sub dgBugTypes_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgBugTypes.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            ' The procedure's result is used directly in a late-bound Not, so it must convert to
            ' Boolean.
            If Not dbstorage.ExecuteCommand("sp_CanRemoveDDBugType", Bugtypes.DefaultView(e.Item.DataSetIndex)("Name")) Then
                With CType(e.Item.Cells(1).Controls(3), WebControls.ImageButton)
                    .Enabled = False
                    .ImageUrl = "images\delete_disabled.gif"
                    .ToolTip = ResourceProvider.GetResourceString("msgDefBugTypeIsUsed")
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' The same in-use check for categories, by name and abbreviation.
    ''' </summary>
    Private Sub dgCategories_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgCategories.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If Not dbstorage.ExecuteCommand("sp_CanRemoveDDCategory", Categories.DefaultView(e.Item.DataSetIndex)("Name"), Categories.DefaultView(e.Item.DataSetIndex)("Abbreviation")) Then
                With CType(e.Item.Cells(3).Controls(3), WebControls.ImageButton)
                    .Enabled = False
                    .ImageUrl = "images\delete_disabled.gif"
                    .ToolTip = ResourceProvider.GetResourceString("msgDefCategoryIsUsed")
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same in-use check for priorities, through the mapper and by row ID.
    ''' </summary>
    Private Sub dgPriorities_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPriorities.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If Not CBool(PriorityService.Mapper.CanRemovePriority(CType(Priorities.DefaultView(e.Item.DataSetIndex)("ID"), Int32))) Then
                With CType(e.Item.Cells(1).Controls(3), WebControls.ImageButton)
                    .Enabled = False
                    .ImageUrl = "images\delete_disabled.gif"
                    .ToolTip = ResourceProvider.GetResourceString("msgDefPriorityIsUsed")
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same in-use check for statuses, by name and type, matching the check made before a
    ''' delete.
    ''' </summary>
    Private Sub dgStatus_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgStatus.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If Not CBool(StatusService.Mapper.CanRemoveStatus(CType(Me.Statuses.DefaultView(e.Item.DataSetIndex)("StatusName"), String), CType(Me.Statuses.DefaultView(e.Item.DataSetIndex)("StatusType"), String))) Then
                With CType(e.Item.Cells(3).Controls(3), WebControls.ImageButton)
                    .Enabled = False
                    .ImageUrl = "images\delete_disabled.gif"
                    .ToolTip = ResourceProvider.GetResourceString("msgDefStatusIsUsed")
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flips "ASC" to "DESC". Any other value, including "DESC", becomes "ASC". Callers pass an
    ''' element of the session array, and the ByRef write-back replaces that element.
    ''' </summary>
    Private Sub ReverseDirection(ByRef dir As Object)
        If dir = "ASC" Then
            dir = "DESC"
        Else
            dir = "ASC"
        End If
    End Sub

    'Change default sort direction
    Private Sub Sort_dgStatus(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgStatus.SortCommand

        If Me.currentSortField(SortEnum.Status) = e.SortExpression Then
            ReverseDirection(Me.SortDirection(SortEnum.Status))
        Else
            ' Assigning through the read-only property writes into the session array, so the
            ' property getters reuse this field on later requests and DataSetIndex lookups stay in
            ' step with the grid.
            currentSortField(SortEnum.Status) = e.SortExpression
        End If

        'Reorder
        Me.Statuses.DefaultView.Sort = e.SortExpression & " " & SortDirection(SortEnum.Status)
        dgStatus.DataSource = Statuses.DefaultView
        dgStatus.DataBind()
    End Sub
    ''' <summary>
    ''' Follows the same toggle-or-switch rule for categories.
    ''' </summary>
    Private Sub Sort_dgCategories(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgCategories.SortCommand
        If currentSortField(SortEnum.Category) = e.SortExpression Then
            ReverseDirection(SortDirection(SortEnum.Category))
        Else
            currentSortField(SortEnum.Category) = e.SortExpression
        End If
        Categories.DefaultView.Sort = e.SortExpression & " " & SortDirection(SortEnum.Category)
        dgCategories.DataSource = Categories.DefaultView
        dgCategories.DataBind()
    End Sub
    ''' <summary>
    ''' Follows the same toggle-or-switch rule for bug types.
    ''' </summary>
    Private Sub Sort_dgBugTypes(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgBugTypes.SortCommand
        If currentSortField(SortEnum.BugType) = e.SortExpression Then
            ReverseDirection(SortDirection(SortEnum.BugType))
        Else
            currentSortField(SortEnum.BugType) = e.SortExpression
        End If

        BugTypes.DefaultView.Sort = e.SortExpression & " " & SortDirection(SortEnum.BugType)
        dgBugTypes.DataSource = BugTypes.DefaultView
        dgBugTypes.DataBind()
    End Sub
    ''' <summary>
    ''' Follows the same toggle-or-switch rule for priorities.
    ''' </summary>
    Private Sub Sort_dgPriorities(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgPriorities.SortCommand

        If currentSortField(SortEnum.Priority) = e.SortExpression Then
            ReverseDirection(SortDirection(SortEnum.Priority))
        Else
            currentSortField(SortEnum.Priority) = e.SortExpression
        End If

        Priorities.DefaultView.Sort = e.SortExpression & " " & SortDirection(SortEnum.Priority)
        dgPriorities.DataSource = Priorities.DefaultView
        dgPriorities.DataBind()
    End Sub

    Protected WithEvents dgBugTypes As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnPRAdd As System.Web.UI.WebControls.ImageButton
    Protected WithEvents dgPriorities As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ddlTreatAsCompleted As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents btnBTAdd As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cvDuplicateStatusName As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents btnCAdd As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cvStatusNameRequired As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents cvBugTypeNameRequired As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents btnStatAdd As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cvDuplicateBugTypes As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents ddlType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cvCategoryNameRequired As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents dgCategories As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tbPriorityName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cvDuplicateCategories As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents tbCatName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cvDuplicatePriorities As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents cvPriorityNameRequired As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents tbAbbrev As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnCatAdd As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Checked explicitly by both the category add handler and the category Update command before
    ''' any other check.
    ''' </summary>
    Protected WithEvents cvDurationValid As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents cvPositiveDuration As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents cvDurationRequired As System.Web.UI.WebControls.CustomValidator
    ''' <summary>
    ''' The four pager controls receive their grid through GridSource and are rebound in the Bind
    ''' methods after each grid's DataBind.
    ''' </summary>
    Protected WithEvents RichGridPagersStatus As ZalteRex.Web.GUI.RichGridPagers
    Protected WithEvents RichgridpagersPriorities As ZalteRex.Web.GUI.RichGridPagers
    Protected WithEvents RichgridpagersCategories As ZalteRex.Web.GUI.RichGridPagers
    Protected WithEvents RichgridpagersBugTypes As ZalteRex.Web.GUI.RichGridPagers
End Class
