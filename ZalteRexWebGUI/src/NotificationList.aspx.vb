' Lists the notifications of one project in a grid run by the DataListPage base; the project ID
' comes from the "id" request value. Page_Load passes the grid, the no-data table, the
' notification mapper and three delegates to attachObjects, and binds only on the first request.
' The notification table is cached per page instance, and a delete clears that cache before
' rebinding. Access is allowed unless the permission service answers Denied for the current
' project.
Imports System.Data
Imports System.Web.UI

Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.Data

Imports ZalteRex.PermissionSystem
Public Class NotificationList
 Inherits DataListPage

#Region "Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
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

#Region "Properties"

    Private _currentProject As Project = Nothing
    ''' <summary>
    ''' Loaded lazily from the "id" request value. If the conversion or lookup throws, the exception
    ''' is discarded and Nothing is returned, so the lookup is tried again on the next read.
    ''' </summary>
    Protected ReadOnly Property CurrentProject() As Project
        Get
            If _currentProject Is Nothing Then
                Try
                    _currentProject = CType(ProjectService.Mapper.Find(Convert.ToInt32(Request("id"))), Project)
                Catch ex As Exception
                End Try
            End If

            Return _currentProject
        End Get
    End Property


    ' ------------------------- PROJECT NOTIFICATION PROPS -------------------------------
    Private _listAllNotifications As DataTable = Nothing
    ''' <summary>
    ''' Cached for the life of this page instance. When the setter or ResetListNotificationSource
    ''' sets it to Nothing, the next read queries the mapper again.
    ''' </summary>
    Public Property ListAllNotifications() As DataTable
        Get
            If _listAllNotifications Is Nothing Then
                _listAllNotifications = NotificationService.Mapper.GetNotificationForProject(CurrentProject.ProjectID)
            End If
            Return _listAllNotifications
        End Get
        Set(ByVal value As DataTable)
            _listAllNotifications = value
        End Set
    End Property

#End Region

#Region "Data List Delegates"

    Private Function CheckMyPermissions(ByVal queryUser As User) As Boolean
        ' Any result other than Denied lets the user see the list, not only an explicit grant.
        Return PermissionService.DemandObjectRight(queryUser, ObjectTypeEnum.Project, CurrentProject) <> SecurityDemandObjectResultEnum.Denied
    End Function

    Private Function RequestNotificationList(ByVal queryUser As User) As DataTable

        Return ListAllNotifications
    End Function

    Private Function AcquireNotificationFilter() As Filter
        Return Nothing
    End Function

    Private Sub ResetListNotificationSource()
        _listAllNotifications = Nothing
    End Sub

#End Region

#Region "Databinding"

    Private Sub BindDataGrid()
        Bind(gridNotif)
    End Sub

#End Region

#Region "Page Load"

    ''' <summary>
    ''' attachObjects runs on every request, postbacks included, so the base class has its grid,
    ''' mapper and delegates before any event handler calls Bind.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' attach the objects declared in the aspx file
        attachObjects(gridNotif, tableNoData, New Integer() {}, NotificationService.Mapper, _
            AddressOf RequestNotificationList, AddressOf CheckMyPermissions, AddressOf AcquireNotificationFilter)

        If Not IsPostBack Then
            ' The sort field is set before the first Bind. Postbacks skip this block, so in this
            ' page only the delete command rebinds the grid.
            SortField = "Title"
            BindDataGrid()

            labelForProject.Text = CurrentProject.Name
        End If

    End Sub
#End Region

#Region "Web Control Events"

    Protected Sub ButtonCreateNewNotification_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonCreateNewNotification.Click
        ' The session keeps this list's URL as the return target, and the details page opens with
        ' id 0 for the current project.
        Session("goBackUrl") = "NotificationList.aspx?id=" & CurrentProject.ProjectID
        Response.Redirect("NotificationDetails.aspx?id=0&projectid=" & CurrentProject.ProjectID)
    End Sub

    Protected Sub ButtonGoBack_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonGoBack.Click
        Me.GoBack()
    End Sub

    Protected Sub GridNotif_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridNotif.ItemCommand
        If e.CommandName = "DeleteNotification" Then
            ' The ID comes from the hyperlink in the row's first cell: its NavigateUrl is split on
            ' '=' and the second piece is used. For a URL ending in "?id=42" the ID passed is
            ' "42".
            Dim link As WebControls.HyperLink = CType(CType(e.Item, WebControls.TableRow).Cells(0).Controls(0), WebControls.HyperLink)
            Dim parts() As String = link.NavigateUrl.Split(New Char() {"="c})
            NotificationService.Instance.DeleteNotification(parts(1))
            ' Clearing the cache first makes Bind fetch the table again. Without this, the deleted
            ' row would still show from the cached table.
            ResetListNotificationSource()
            BindDataGrid()
        End If
    End Sub

    Protected Sub Grid_ItemCreate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridNotif.ItemCreated
        Dim currentButton As SharedControls.MyImageButton
        ' Only data rows carry the delete button, so header and footer items are skipped. When the
        ' user cancels the confirm dialog it returns false, which stops the postback.
        If e.Item.ItemType = WebControls.ListItemType.AlternatingItem Or e.Item.ItemType = WebControls.ListItemType.Item Then
            currentButton = CType(CType(e.Item, WebControls.TableRow).Cells(1).FindControl("buttonDelete"), SharedControls.MyImageButton)
            currentButton.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("mes18") & "')")
        End If
    End Sub


#End Region

End Class
