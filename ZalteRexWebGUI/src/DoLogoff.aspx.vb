Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.Security.Principal
Imports ZalteRex.Web.Security
Imports System.Web.Security
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common


Public Class DoLogoff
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
        System.Web.Security.FormsAuthentication.SignOut()
        
        'empty the userroles cookie as well
        Response.Cookies("userroles").Value = ""
        Response.Cookies("userroles").Path = "/"
        Response.Cookies("userroles").Expires = New Date(1999, 10, 12)
        Context.User = Nothing

        Session.Abandon()
        Response.Redirect("Default.aspx", False)

    End Sub


End Class
