' Chooses the error text this page shows from the "id" request value. Most cases read an exception
' stored in Application or Session state. Depending on the case, the page shows that exception's
' HTML-encoded text, shows a fixed or resource message, or passes control to a more specific error
' page.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ZalteRex.Common
Imports ZalteRex.Templates
Imports Solvetix.Core

'''<preliminary/>
Public Class ErrorPage
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
       <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'###Put user code to initialize the page here###
		lblVer.Text = Common.Configuration.Version
		' Any "id" value other than "1" to "5", including a missing one, falls through to the Case
		' Else resource text.
		Select Case Request("id")
			Case "1"
				If Application("_exc") IsNot Nothing Then
					Dim exc As Exception = CType(Application("_exc"), Exception)
					' Encode before the replacements so the inserted <br> and &nbsp; stay
					' markup while the exception text stays literal.
					Descr.Text = Server.HtmlEncode(exc.ToString()).Replace(ControlChars.CrLf, "<br>").Replace(" ", "&nbsp;")
					tdMoreInfo.Visible = False
				End If
			Case "2"
				Descr.Text = Common.Configuration.ResourceProvider.GetResourceString("descr")
				Descr.Text &= "<a href='mailto:support@helpdesk.example'>support@helpdesk.example</a>"
			Case "3"
				If Session("_exc") IsNot Nothing Then
					Dim exc As Exception = CType(Session("_exc"), Exception)
					' The checks compare exact types, so an exception derived from one of these
					' types reaches the generic Else branch instead.
					If exc.[GetType]().Equals(GetType(HttpRequestValidationException)) Then
						Descr.Text = "HTML tags are not allowed in any input field. Click the 'Back' browser button and correct the input fields"
						tdMoreInfo.Visible = False
					ElseIf exc.[GetType]().Equals(GetType(ObjectNotFoundException)) Then
						' The exception is stored in Session for ObjectNotFound.aspx to read, and
						' Server.Transfer stops processing of this page at this point.
						Session("_lastNotFoundException") = CType(exc, ObjectNotFoundException)
						Server.Transfer("ObjectNotFound.aspx")
					ElseIf exc.[GetType]().Equals(GetType(NotificationException)) Then
						' The session exception is replaced with its inner exception before the
						' redirect, so NotificationError.aspx sees the wrapped error.
						Session("_exc") = exc.InnerException
						Response.Redirect("NotificationError.aspx")
					ElseIf exc.[GetType]().Equals(GetType(InvalidOperationException)) And exc.Message.ToLower().IndexOf("collection was modified") >= 0 Then
						Response.Redirect("MultiAccessError.aspx")
					Else
						Descr.Text = Server.HtmlEncode(exc.ToString()).Replace(ControlChars.CrLf, "<br>").Replace(" ", "&nbsp;")
					End If
				End If
			Case "4"
				tdMoreInfo.Visible = False
				Descr.Text = Common.Configuration.ResourceProvider.GetResourceString("errSession")
			Case "5"
				Dim exc As Exception = CType(Application("_ERROR"), Exception)
				If exc IsNot Nothing Then
					Dim bFound As Boolean = False
					Dim ExcFounded As Exception = exc
					Dim ExcLastSql As Exception = exc
					' Walks down the InnerException chain. It stops at the first SqlException with
					' Number 17 and otherwise remembers the deepest SqlException it saw. For
					' example, an Exception wrapping SqlException 2, which wraps SqlException 17,
					' sets bFound and shows the fixed connect message.
					Do
						If TypeOf ExcFounded Is System.Data.SqlClient.SqlException AndAlso DirectCast(ExcFounded, System.Data.SqlClient.SqlException).Number = 17 Then
							bFound = True
						ElseIf TypeOf ExcFounded Is System.Data.SqlClient.SqlException Then
							ExcLastSql = ExcFounded
						End If
						ExcFounded = ExcFounded.InnerException
					Loop While ExcFounded IsNot Nothing And Not bFound
					If Not bFound Then
						' ExcLastSql starts as exc, so when the chain holds no SqlException, the
						' outer exception's own text is shown.
						If ExcLastSql IsNot Nothing Then
							Descr.Text = Server.HtmlEncode(ExcLastSql.ToString()).Replace(ControlChars.CrLf, "<br>").Replace(" ", "&nbsp;")
						Else
							Descr.Text = Server.HtmlEncode(exc.ToString()).Replace(ControlChars.CrLf, "<br>").Replace(" ", "&nbsp;")
						End If
					Else
						Descr.Text = "Unable to connect to SQL Server: SQL Server does not exist or access denied."
					End If
					tdMoreInfo.Visible = False
				End If
			Case Else
				Descr.Text = Common.Configuration.ResourceProvider.GetResourceString("descr2")
		End Select
	End Sub

End Class
