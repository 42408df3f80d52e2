Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports SharedControls
Imports ZalteRex.BusinessLogic.Entities

''' <summary>
'''	Note: The ID must be defined per language.
''' </summary>
'''<preliminary/>
Partial Public MustInherit Class BulletLinkControl
	Inherits LocalizedUserControlBase
	''' <summary>
	''' Raised when the inner image button is clicked; subscribers get the button as sender.
	''' </summary>
	Public Event Click As EventHandler
	Public ReadOnly Property IsClicked As Boolean
		Get
			' True only when ClickID matches the image button's current UniqueID, so it
			' reflects the ID set by Initialize.
			Return ClickID = ImageButton.UniqueID
		End Get
	End Property

	Protected WithEvents ImageButton As SharedControls.MyImageButton
	Protected WithEvents lblHyperLink As Label
	Protected WithEvents HyperLink As HyperLink
	Public Property ScriptParameter As String
	Public Property ScriptParameter2 As String
	Public Property ScriptParameter3 As String

	''' <summary>
	''' Must run before rendering. The id is inserted unquoted into the script call, so "5"
	''' yields ImageButtonClick(5); it must be a valid script literal.
	''' </summary>
	Public Sub Initialize(ByVal id As String, ByVal text As String)
		Me.lblHyperLink.Text = text
		' The prefixes keep the link and button IDs distinct while sharing one id.
		HyperLink.ID = "hy" & id
		ImageButton.ID = "im" & id
		ImageButton.Attributes.Add("onclick", String.Format("ImageButtonClick({0})", id))
	End Sub

       Private Sub ImageButton_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageButton.Init
           ' Put user code to initialize the page here
       End Sub

	''' <summary>
	''' Relays the click with the original sender and image coordinates.
	''' </summary>
	Private Sub ImageButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton.Click
		RaiseEvent Click(sender, e)
	End Sub
End Class

''' <summary>
'''		Summary of Header.
''' </summary>
'''<preliminary/>
Public MustInherit Class _Header
	Inherits LocalizedUserControlBase
#Region "CheckBox handling"

#Region "Web Form Designer Generated Code"

	'This call is required by the Web Form Designer.
       <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		' A bit of a hack to get the designer to load easily
		AddHandler Me.Load, AddressOf Page_Load
		AddHandler Me.Init, AddressOf Page_Init
	End Sub
#End Region

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs)
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
	End Sub
#End Region

	Public Property CurrentProjectID() As Integer
		Get
			' Returns 0 before any value is stored, because converting a missing entry to
			' Integer gives 0.
			Return CType(ViewState("_projID"), Integer)
		End Get
		Set(ByVal Value As Integer)
			ViewState("_projID") = Value
		End Set
	End Property
End Class
