' Lists roles in the RolesGrid data grid, paged through RichGridPagers2. Page_Load gives the grid,
' the empty-data table, the role mapper, the list request and the permission check to the
' inherited AttachObjects, then sets the first sort field. Binding waits until PreRender, and
' ItemDataBound adjusts each bound row.
Option Explicit On
Option Strict On

Imports ZalteRex.Common.Tools
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.PermissionSystem
Imports System.Web.UI.WebControls

Public Class RoleList
    Inherits DataListPage

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Permission callback passed to AttachObjects; PermissionService decides whether the user may
    ''' list objects of type User.
    ''' </summary>
    Private Function CheckMyPermissions(ByVal queryUser As User) As Boolean
        Return PermissionService.CanList(queryUser, ObjectTypeEnum.User)
    End Function

    ''' <summary>
    ''' Stores magicValue under the DropDownList type name plus magicId, then saves the storage
    ''' under magicName plus the current user ID, so user 7 with magicName "X" saves under "X7".
    ''' </summary>
    Private Sub CreateStorageItem(ByVal magicId As String, ByVal magicValue As String, ByVal magicName As String)
        Dim StorageItem As New StorageItem
        StorageItem.Value = magicValue
        StorageItem.Name = GetType(System.Web.UI.WebControls.DropDownList).ToString & magicId

        Storage.AddItem(StorageItem)
        Storage.SaveSpecial(magicName & CurrentUser.UserID.ToString)
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.InitIterator(IteratedPage.PageTypeEnum.Role)
        AttachObjects(RolesGrid, nodataTable, _
            New Integer() {}, RoleService.Mapper, AddressOf RoleService.RequestList, AddressOf CheckMyPermissions, Nothing)

        ' Name is only the first-load default; on postbacks the inherited SortField keeps whatever
        ' the user last chose.
        If Not Page.IsPostBack Then SortField = "Name"
        RichGridPagers2.GridSource = RolesGrid
    End Sub

    Private Sub BindRolesList()
        SortSuffix = "RoleID"
        Bind(RolesGrid)
        RichGridPagers2.Bind()
    End Sub

    Private Sub NewRoleBtn_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonNewRole.Click
        Response.Redirect("RoleDetails.aspx")
    End Sub

    Private Sub RolesGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles RolesGrid.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                ' The first-cell link text is compared in upper case, so any casing of "Customer -
                ' Limited Access" matches; such rows lose the first control of the third cell and
                ' get a fixed 26-point height.
                If CType(CType(e.Item, TableRow).Cells(0).Controls(0), HyperLink).Text.ToUpper = "Customer - Limited Access".ToUpper Then
                    CType(e.Item, TableRow).Cells(2).Controls(0).Visible = False
                    CType(e.Item, TableRow).Height = New Unit(26, UnitType.Point)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Binding here, after postback events such as sorting or paging have run, lets the grid show
    ''' their effect in the same request.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        BindRolesList()
    End Sub

End Class
