Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common

Public Class ProjectMessages
	Inherits ZalteRex.Common.NavigatedPage

    Protected WithEvents tblAttachments As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents dgMessages As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblProj As System.Web.UI.WebControls.Label


	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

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

    Private _currentProject As Project = Nothing
    Public Property CurrentProject() As Project
        Get
            If _currentProject Is Nothing Then
                _currentProject = ProjectService.Mapper.Find(Request.Item("id"))
            End If
            Return _currentProject
        End Get
        Set(ByVal Value As Project)
            _currentProject = Value
        End Set
    End Property

    Private fmt As GridGroupFormatter
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.RemoveFromNavHistory()

		If Not Page.IsPostBack Then
			Bind()
		End If
	End Sub

    Private Sub Bind()
        fmt = New GridGroupFormatter(False, dgMessages)

        dgMessages.DataSource = MessageService.GetMessagesForProject(CurrentProject, Me.CurrentUser)
        dgMessages.DataBind()

        lblProj.Text = CurrentProject.Name
    End Sub
End Class
