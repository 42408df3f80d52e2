Imports ZalteRex.Common

Public Class helper_copyTasks
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

    End Sub

    Private Sub lbtnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnContinue.Click
        Dim oCopyTasksHelper As CopyTasksHelper = CType(Session("TaskIDStoCopy"), CopyTasksHelper)
        If oCopyTasksHelper Is Nothing Then
            Response.Redirect("TaskNav2.aspx")
            Exit Sub
        End If
        oCopyTasksHelper.NeedToRedirect = False
        If oCopyTasksHelper.TaskIDS.Count > 0 Then
            oCopyTasksHelper.TaskIDS.RemoveAt(0)
            If oCopyTasksHelper.TaskIDS.Count > 0 Then
                Dim lngNetxTaskID As Integer = CInt(oCopyTasksHelper.TaskIDS(0))
                Response.Redirect("TaskDetails.aspx?id=" + CStr(lngNetxTaskID))
            Else
                Session("TaskIDStoCopy") = Nothing
                Response.Redirect("TaskNav2.aspx")
            End If
        Else
            Session("TaskIDStoCopy") = Nothing
            Response.Redirect("TaskNav2.aspx")
        End If
    End Sub

    Private Sub lbtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnCancel.Click
        Session("TaskIDStoCopy") = Nothing
        Response.Redirect("TaskNav2.aspx")
    End Sub
End Class
