Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
'''<preliminary/>
Public MustInherit Class Footer
	Inherits UserControl
	''' <summary>
	''' Declared here rather than in a designer file; the markup needs a control with this ID.
	''' </summary>
	Protected WithEvents traceLink As System.Web.UI.WebControls.HyperLink

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
       <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

#End Region

	''' <summary>
	''' InitializeComponent is empty, so this only keeps the designer convention.
	''' </summary>
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
	End Sub
End Class
