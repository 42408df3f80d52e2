' Lists the users visible to the current user in a paged grid and enables or disables creating
' users according to license limits. On load the page hands its grid, empty-data table, user
' loader and create-permission check to its base class and sets the first sort. During PreRender
' it counts enabled regular users and enabled limited-access customers, compares them with the
' license maxima to decide which cells show, binds the grid and pager, and writes a usage summary.
' Two row-bound handlers style disabled users and hide or shrink limited-access customer rows. The
' user table is fetched once per page instance and shared by both counts.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common

Public Class UserList
    Inherits ZalteRex.Common.DataListPage


#Region " Web Form Designer Generated Code "

    Private designerPlaceholderDeclaration As Object
    Private canAddUsers As Boolean

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents UsersGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tdSingleUser As System.Web.UI.HtmlControls.HtmlTableRow

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Protected WithEvents tdUserList As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdNewUser As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents NewUserButton As SharedControls.myImageButton
    Protected WithEvents RichGridPagers2 As ZalteRex.Web.GUI.richGridPagers
    Protected WithEvents labelUsersCount As System.Web.UI.WebControls.Label

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private _fp As New Licensing.FeatureProtector
    ''' <summary>
    ''' Filled on the first call to AllUsers and reused for the rest of the request, so both counts
    ''' and the grid read the same rows.
    ''' </summary>
    Private _allUsers As DataTable
    Private Function AllUsers(ByVal queryUser As ZalteRex.BusinessLogic.Entities.User) As DataTable
        If _allUsers Is Nothing Then
            _allUsers = ZalteRex.BusinessLogic.Operations.UserService.RequestList(queryUser)
        End If
        ' The count properties leave a filter on the shared DefaultView, so it is cleared here;
        ' otherwise the grid would bind only the last counted subset.
        _allUsers.DefaultView.RowFilter = ""
        Return _allUsers
    End Function

    ''' <summary>
    ''' A value of -1 means not yet counted; setting -1 makes the next read count again.
    ''' </summary>
    Private _viewerCount As Integer = -1
    Public Property ViewerCount()
        Get
            If _viewerCount = -1 Then
                Dim myDataTable As DataTable = AllUsers(Me.CurrentUser)
                ' Only enabled users with exactly this role count; for example 3 enabled customers
                ' and 1 disabled one give 3.
                myDataTable.DefaultView.RowFilter = "Enabled = true AND RoleName = 'Customer - Limited Access'"

                _viewerCount = myDataTable.DefaultView.Count
            End If
            Return _viewerCount
        End Get
        Set(ByVal Value)
            _viewerCount = Value
        End Set
    End Property
    Private _userCount As Integer = -1
    Public Property UserCount()
        Get
            If _userCount = -1 Then
                Dim myDataTable As DataTable = AllUsers(Me.CurrentUser)
                ' The complement among enabled users: every enabled user whose role is not the
                ' limited-access customer role.
                myDataTable.DefaultView.RowFilter = "Enabled = true AND RoleName <> 'Customer - Limited Access'"

                _userCount = myDataTable.DefaultView.Count
            End If
            Return _userCount
        End Get
        Set(ByVal Value)
            _userCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the base class as the access check for the page.
    ''' </summary>
    Private Function CheckMyPermissions(ByVal queryUser As ZalteRex.BusinessLogic.Entities.User) As Boolean
        Return ZalteRex.PermissionSystem.PermissionService.CanCreateRight(queryUser, ZalteRex.PermissionSystem.ObjectTypeEnum.User)
    End Function
    Private Sub CreateStorageItem(ByVal magicId As String, ByVal magicValue As String, ByVal magicName As String)
        Dim storageItem As New ZalteRex.Common.StorageItem
        storageItem.Value = magicValue
        ' The name joins the DropDownList type name and the id, for example
        ' "System.Web.UI.WebControls.DropDownList5" for id "5", and the storage is saved under
        ' magicName followed by the user's ID.
        storageItem.Name = GetType(DropDownList).ToString & magicId
        Storage.AddItem(storageItem)
        Storage.SaveSpecial(magicName & CurrentUser.UserID.ToString)
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Me.InitIterator(IteratedPage.PageTypeEnum.User)
        ' Runs on every request, postbacks included, because the base class setup and the handler
        ' added below are not kept between requests.
        attachObjects(UsersGrid, nodataTable, New Integer() {}, ZalteRex.BusinessLogic.Operations.UserService.Mapper, New RequestListDelegate(AddressOf AllUsers), New DataListPageAccessDelegate(AddressOf CheckMyPermissions), Nothing)
        AddHandler UsersGrid.ItemDataBound, AddressOf DisplayUserItem
        If Not IsPostBack Then
            ' The default sort is set only on the first request, so a sort chosen later is not
            ' reset here.
            SortField = "DisplayName"
        End If
        RichGridPagers2.GridSource = UsersGrid
    End Sub

    Private Sub BindUserList()
        SortSuffix = "UserID"
        bind(Me.UsersGrid)
        RichGridPagers2.bind()
    End Sub

    Private Sub NewUserButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewUserButton.Click
        Response.Redirect("UserDetail.aspx")
    End Sub

    Private Sub DisplayUserItem(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then

            Dim TrRow As DataRowView = DirectCast(e.Item.DataItem, DataRowView)
            ' A null Enabled value leaves the row as it was bound.
            If Not IsDBNull(TrRow.Item("Enabled")) Then
                CType(e.Item, TableRow).Cells(3).Text = _
                IIf(TrRow.Item("Enabled"), _
                Me.RM.GetResourceString("enabled"), _
                Me.RM.GetResourceString("disabled"))

                If Not (TrRow.Item("Enabled")) Then
                    ' Disabled users get strike-through on cell 1 and on the link in cell 0, which
                    ' must be the first control in that cell or the cast fails.
                    CType(CType(e.Item, TableRow).Cells(1), WebControls.WebControl).Style.Add("TEXT-DECORATION", "line-through")
                    CType(CType(CType(e.Item, TableRow).Cells(0), WebControls.WebControl).Controls(0), WebControls.HyperLink).Style.Add("TEXT-DECORATION", "line-through")
                    CType(CType(CType(e.Item, TableRow).Cells(0), WebControls.WebControl).Controls(0), WebControls.HyperLink).ForeColor = Drawing.Color.Red

                    ' Starts at 1 because the link in cell 0 is already colored red directly.
                    For i As Integer = 1 To CType(e.Item, TableRow).Cells.Count - 1 Step 1
                        CType(CType(e.Item, TableRow).Cells(i), WebControls.WebControl).ForeColor = Drawing.Color.Red
                    Next

                End If
            End If
        End If
    End Sub

    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim viewAllUsers As New DataView(AllUsers(Me.CurrentUser))
        viewAllUsers.RowFilter = "Enabled=true"

        ' Both limits must be reached to block new users; for example MaxUsers 5 with 5 users but
        ' MaxCustomers 10 with 4 customers keeps the button enabled.
        If _fp.Protector.MaxUsers <= Me.UserCount And _fp.Protector.MaxCustomers <= Me.ViewerCount Then
            NewUserButton.Enabled = False
            tdSingleUser.Visible = False
            ' With a one-user license the list and new-user cells are replaced by the single-user
            ' row.
            If _fp.Protector.MaxUsers = 1 Then
                tdUserList.Visible = False
                tdNewUser.Visible = False
                tdSingleUser.Visible = True
            End If
        Else
            NewUserButton.Enabled = True
            tdUserList.Visible = True
            tdNewUser.Visible = True
            tdSingleUser.Visible = False
        End If

        ' Binding in PreRender runs after postback event handlers, so the grid shows the data as
        ' it stands after them.
        BindUserList()
        If ZalteRex.Common.Configuration.IsDemo Then
            labelUsersCount.Text = "Please note that due to demo mode limitations you can not log in as users other than Administrator."
        Else
            Dim k As String = "{INFO_LIC_LIMACCESSCAP}"
            Try
                ' If MaxCustomersStr cannot be converted to an Integer, the catch appends the raw
                ' string instead of the formatted usage text.
                k &= String.Format(Me.RM.GetResourceString("userlist_INFO_LIC_USED"), ViewerCount, CType(_fp.Protector.MaxCustomersStr, Integer))
            Catch ex As Exception
                k &= _fp.Protector.MaxCustomersStr
            End Try
            ' Format arguments: {0} is the regular user count, {1} the MaxUsers limit and {2} the
            ' customer text built above.
            labelUsersCount.Text = "{INFO_LIC_CAP}<br>" & String.Format(Me.RM.GetResourceString("userlist_INFO_LIC_REGULARUSED") & "<br>{2}", Me.UserCount, _fp.Protector.MaxUsers, k)
        End If
    End Sub

    Private Sub UsersGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles UsersGrid.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                ' Matches the role text in cell 1 case-insensitively; with a customer allowance
                ' the control in cell 4 is hidden and the row set to 26 points high, otherwise the
                ' whole row is hidden.
                If CType(e.Item, TableRow).Cells(1).Text.ToUpper = "Customer - Limited Access".ToUpper Then
                    If _fp.Protector.MaxCustomers > 0 Then
                        CType(e.Item, TableRow).Cells(4).Controls(0).Visible = False
                        CType(e.Item, TableRow).Height = New WebControls.Unit(26, WebControls.UnitType.Point)
                    Else
                        e.Item.Visible = False
                    End If
                End If
        End Select
    End Sub
End Class
