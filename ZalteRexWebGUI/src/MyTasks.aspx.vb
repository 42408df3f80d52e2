Imports ZalteRex.Common
Imports ZalteRex.Reports

Public Class MyTasks
    Inherits DataListPage
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Protected WithEvents Image4 As System.Web.UI.WebControls.Image
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents Image3 As System.Web.UI.WebControls.Image
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Datagrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Datagrid3 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Datagrid4 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DataGrid5 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DataGrid6 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents chbAssignedTasks As System.Web.UI.WebControls.CheckBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' With view state off, the table's visibility is not restored on postback; Page_Load sets
        ' it again on every request.
        Me.nodataTable.EnableViewState = False
    End Sub

#Region "Report Data-Source stuff"
    ' decalre our settings variables
    Dim dataSources As New ZalteRex.Reports.ReportXDataSource()
    ''' <summary>
    ''' The templates object is built over dataSources, and registerDS adds to both of them.
    ''' </summary>
    Dim templates As New ZalteRex.Reports.ReportXTemplate(dataSources)
    ''' <summary>
    ''' This field holds the template created by the most recent registerDS call.
    ''' </summary>
    Private _curtempl As ZalteRex.Reports.CustomReportTemplate

    Private Function registerDS(ByVal dataSourceType As System.Type, ByVal grid As System.Web.UI.WebControls.DataGrid) As ZalteRex.Reports.ReportDataSource
        Dim ds As ZalteRex.Reports.ReportDataSource
        ' GetConstructor returns Nothing when the type has no parameterless constructor, so Invoke
        ' then fails.
        Dim dst As System.Reflection.ConstructorInfo = dataSourceType.GetConstructor(New Type() {})
        ds = DirectCast(dst.Invoke(New Object() {}), ZalteRex.Reports.ReportDataSource)
        _curtempl = New ZalteRex.Reports.CustomReportTemplate(CType(ds, ZalteRex.Reports.ReportDataSource), grid)
        ' Appending the current source count to the type name gives a distinct key even when the
        ' same type is registered more than once.
        dataSources.AddDataSource(ds.GetType.FullName + dataSources.DataSources.Count.ToString(), ds)
        templates.AddTemplate(ds.GetType.FullName + dataSources.DataSources.Count.ToString(), _curtempl)
        ' Any failure while reading the user id is swallowed, and the source is then left without
        ' CurrentUserID.
        Try
            ds.ParamValue("CurrentUserID") = ZalteRex.Web.Security.TTSecurity.GetUserID
        Catch
        End Try
        Return ds
    End Function
#End Region


    ''' <summary>
    ''' Sets up the sources for DataGrid1 to DataGrid5; DataGrid6 is filled separately in BindData.
    ''' This must run before BindData, because templates.Bind only binds what has already been
    ''' registered. It reads chbAssignedTasks.Checked, so the checkbox has to be restored first.
    ''' </summary>
    Private Sub setupDataSources()
        Dim usr = CurrentUser
        Dim projlist() As Integer = PermissionSystem.PermissionService.GetAuthorizedProjectList(usr)
        Dim buglist() As Integer

        Dim dueStart, dueEnd As Date
        Dim curDate As Date = Now()
        ' get the start & due date based on current date, time and week start
        BusinessLogic.Operations.TimeEntryService.FillCorrectStartEndDates(curDate, dueStart, dueEnd)
        Dim ds As ZalteRex.Reports.ReportDataSource
        ' set-up the datasource for the top left
        ds = registerDS(GetType(ZalteRex.Reports.RDS_MyTasks_TasksDue), DataGrid1)
        CType(ds, ZalteRex.Reports.ReportDataSource).NoDataMessage = "{NO_DUE}"
        ds.ParamValue("ProjectID") = projlist
        ds.ParamValue("DueDate") = dueEnd
        ds.ParamValue("UserID") = CurrentUser.UserID
        ds.ParamValue("reportType") = 0
        ' The cast assumes that each of these source types derives from RDS_ProjectTasks. A
        ' checked box sets ForceOwnTasks to True.
        CType(ds, RDS_ProjectTasks).ForceOwnTasks = chbAssignedTasks.Checked
        ' set-up the datasource for the top center
        ds = registerDS(GetType(ZalteRex.Reports.RDS_MyTasks_Delayed), Datagrid2)
        CType(ds, ZalteRex.Reports.ReportDataSource).NoDataMessage = "{NO_DELAYED}"
        ds.ParamValue("ProjectID") = projlist
        ds.ParamValue("UserID") = CurrentUser.UserID
        ds.ParamValue("reportType") = 0
        CType(ds, RDS_ProjectTasks).ForceOwnTasks = chbAssignedTasks.Checked
        ' set-up the datasource for center middle
        ds = registerDS(GetType(ZalteRex.Reports.RDS_MyTasks_Overbudget), Datagrid3)
        CType(ds, ZalteRex.Reports.ReportDataSource).NoDataMessage = "{NO_OVERBUDGET}"
        ds.ParamValue("ProjectID") = projlist
        ds.ParamValue("UserID") = CurrentUser.UserID
        ds.ParamValue("reportType") = 0
        CType(ds, RDS_ProjectTasks).ForceOwnTasks = chbAssignedTasks.Checked
        ' open bugs table
        ds = registerDS(GetType(ZalteRex.Reports.RDS_MyTasks_OpenBugs), Datagrid4)
        CType(ds, ZalteRex.Reports.ReportDataSource).NoDataMessage = "{NO_BUGS}"
        ' RepType is 1 only when the user's list right on tasks is All and the box is unchecked.
        ' For example, All rights with the box checked gives 0.
        If (PermissionSystem.PermissionService.DemandListRight(CurrentUser, PermissionSystem.ObjectTypeEnum.Task) = PermissionSystem.SecurityDemandListResultEnum.All And Not chbAssignedTasks.Checked) Then
            ds.ParamValue("RepType") = 1
        Else
            ds.ParamValue("RepType") = 0
        End If
        ds.ParamValue("UserID") = CurrentUser.UserID
        ' Bugs use ProjID 0 together with the full authorized project list, and the bug list is
        ' fetched with the same 0.
        ds.ParamValue("ProjID") = 0
        ds.ParamValue("projects") = projlist
        buglist = ZalteRex.PermissionSystem.PermissionService.GetAuthorizedBugList(CurrentUser, 0)
        ds.ParamValue("bugsIDS") = buglist
        ' open requests table
        ds = registerDS(GetType(ZalteRex.Reports.RDS_MyTasks_OpenRequests), DataGrid5)
        CType(ds, ZalteRex.Reports.ReportDataSource).NoDataMessage = "{NO_REQS}"
        ' This follows the same rule as for bugs, but applied to the user's list right on
        ' requests.
        If (PermissionSystem.PermissionService.DemandListRight(CurrentUser, PermissionSystem.ObjectTypeEnum.Request) = PermissionSystem.SecurityDemandListResultEnum.All And Not chbAssignedTasks.Checked) Then
            ds.ParamValue("RepType") = 1
        Else
            ds.ParamValue("RepType") = 0
        End If
        ds.ParamValue("UserID") = CurrentUser.UserID
        ds.ParamValue("ProjID") = 0
        ds.ParamValue("projects") = projlist
        Dim reqlist() As Integer = ZalteRex.PermissionSystem.PermissionService.GetAuthorizedRequestList(CurrentUser, 0)
        ds.ParamValue("reqIDS") = reqlist
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On postback the checkbox state is saved to Storage; on first load it is restored. Either
        ' way this runs before setupDataSources reads the checkbox.
        If IsPostBack Then
            Storage.AddItem(StorageItem.FromControl(Me.chbAssignedTasks, "", Nothing))
            Storage.Save()
        Else
            Storage.Load()
            Storage.PopulateControls(chbAssignedTasks)
        End If

        ' The table stays hidden unless the message list below comes back empty.
        nodataTable.Visible = False

        setupDataSources()
        BindData()

        ' This check must follow BindData, which sets DataGrid6.DataSource. The cast assumes the
        ' source is a MessageCollection.
        If CType(DataGrid6.DataSource, BusinessLogic.Entities.MessageCollection).Count = 0 Then
            DataGrid6.Visible = False
            nodataTable.Visible = True
        End If
    End Sub

    Private Sub BindData()
        Me.templates.Bind(True)
        Me.fmt = New GridGroupFormatter(False, DataGrid6)
        ' The window covers the last seven days up to now. Now is read twice, so the two bounds
        ' differ by seven days plus the tiny gap between the two reads.
        DataGrid6.DataSource = BusinessLogic.Operations.MessageService.RequestRecentList(CurrentUser, Now.AddDays(-7), Now)
        DataGrid6.DataBind()
    End Sub
    Private fmt As GridGroupFormatter

End Class
