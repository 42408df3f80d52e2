Public Class MultiAccessError
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents moreInfo As System.Web.UI.HtmlControls.HtmlTable

    'The placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim exc As Exception = Session("_exc")
        If Not exc Is Nothing Then Me.lblError.Text &= "<br>" & Server.HtmlEncode(exc.ToString).Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;")
    End Sub
End Class
