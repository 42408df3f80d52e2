Imports Resources.Resource
Imports ZalteRex.Common

Public Class NotificationError
	Inherits System.Web.UI.Page

#Region "  Web Form Designer Generated Code  "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents moreInfo As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents lblError As System.Web.UI.WebControls.Label
	Protected WithEvents lbtnContinue As System.Web.UI.WebControls.LinkButton

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Protected WithEvents copyTasksMsg As System.Web.UI.HtmlControls.HtmlTable

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Without an exception stored under "_exc", only the heading shows.
		Dim ex As Exception = CType(Session("_exc"), Exception)
		' Encode before inserting the <br> and &nbsp; markup; encoding afterwards would show
		' those tags as text.
		If ex IsNot Nothing Then lblError.Text = lblError.Text + "<br>" + Server.HtmlEncode(ex.ToString()).Replace(ControlChars.CrLf, "<br>").Replace(" ", "&nbsp;")
		copyTasksMsg.Visible = Not (Session("TaskIDStoCopy") Is Nothing)

	End Sub

	Private Sub lbtnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnContinue.Click
		Dim task As CopyTasksHelper = CType(Session("TaskIDStoCopy"), CopyTasksHelper)
		If task Is Nothing Then
			Response.Redirect("TaskNav2.aspx")
			Exit Sub
		End If
		task.NeedToRedirect = False
		If task.TaskIDS.Count > 0 Then
			' Index 0 is the task that failed; removing it makes the next task the new head.
			task.TaskIDS.RemoveAt(0)
			If task.TaskIDS.Count > 0 Then
				Dim taskID As Integer = CInt(task.TaskIDS(0))
				Response.Redirect("TaskDetails.aspx?id=" & taskID)
			Else
				' Clearing the entry ends the batch, so the copy message stays hidden on later
				' loads.
				Session("TaskIDStoCopy") = Nothing
				Response.Redirect("TaskNav2.aspx")
			End If
		Else
			Session("TaskIDStoCopy") = Nothing
			Response.Redirect("TaskNav2.aspx")
		End If
	End Sub
End Class
