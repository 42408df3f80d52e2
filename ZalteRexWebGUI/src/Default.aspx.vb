Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.Security.Principal
Imports ZalteRex.Web.Security
Imports System.Web.Security
Imports ZalteRex.BusinessLogic.Entities

Public Class _Default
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
        ' Put user code to initialize the page here

        ' check if user logged on
        Dim curuser As User
        Try
            curuser = CType(HttpContext.Current.User, CustomPrincipal).User
        Catch
            Exit Sub
        End Try

        If Request.IsAuthenticated Then
            ' go to page
            If TTSecurity.IsInRole("1") Then
                Response.Redirect("UserList.aspx")
            Else
                Response.Redirect("ProjectList.aspx")
            End If
        End If

    End Sub


End Class
