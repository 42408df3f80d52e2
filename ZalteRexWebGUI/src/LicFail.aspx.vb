Imports ZalteRex.Common

Public Class LicFail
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
        Dim ua As Integer

        lblVer.Text = Configuration.Version

        ua = CInt(Request("id"))

        Select Case ua
            Case 1 'Invalid license
                lblLicCor.Visible = True
            Case 2 'Trial version time has expired.
                lbl7DayEnd.Visible = True
                hlReg23Day.Visible = True
            Case 3 'Reserved for enterprise version license expired.
                lblTrialEnd.Visible = True
                hlUpgr2.Visible = True
            Case 4 'Not used yet.
            Case 5 'Not used yet.
        End Select
    End Sub
End Class
