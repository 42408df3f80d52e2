Imports System.Web.Security

''' <summary>
''' Sign-in button of the login form: checks the userName and password boxes of its naming
''' container through UserService.Authenticate and signs the user in with forms authentication.
''' </summary>
Public Class External
    Inherits Button

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Dim userName As TextBox = CType(NamingContainer.FindControl("userName"), TextBox)
        Dim password As TextBox = CType(NamingContainer.FindControl("password"), TextBox)
        Dim name As String = New BusinessLogic.Operations.UserService().Authenticate(userName.Text, ZalteRex.Web.Security.TTSecurity.Encrypt(password.Text))
        If name <> "" Then FormsAuthentication.RedirectFromLoginPage(name, False)
    End Sub
End Class
