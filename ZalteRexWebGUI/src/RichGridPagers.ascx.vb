Option Strict Off

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ZalteRex.Common

''' <summary>
'''  Specifies a handler for SelectPage event
''' </summary>
Public Delegate Sub SelectPage(ByVal pageInt As Integer)


   ''' <summary>
   ''' Summary of RichGridPagers.
   ''' </summary>
   Public Class RichGridPagers
	Inherits System.Web.UI.UserControl
	Implements IPostBackEventHandler

	''' <summary>
	''' Represents the method that handles an OnSelectPage event.
	''' </summary>
	Public Event OnSelectPage As SelectPage

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents SelectPage As System.Web.UI.WebControls.DropDownList

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	'''  An event handler for Load event
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Only a first request resets to page 0, and not when the page reports going back, so
		' returning keeps the stored page. The hosting page must be a NavigatedPage or the
		' cast throws.
		If (Not Page.IsPostBack) Then
			If (Not CType(Page, NavigatedPage).IsGoingBack) Then
				Me.CurrentPage = 0
			End If
		End If

		If TypeOf Page Is DataListPage Then
			CType(Page, DataListPage).CurrentPage = Me.CurrentPage
		End If
	End Sub

	Private CurPage As Integer = 0 'type the current page
	Private Grid As System.Web.UI.WebControls.DataGrid 'type the DataGrid to be paged
	Private LinkTemlate As String = "<a href=""javascript:{0}"" class=""grid-page"" title=""{1}"">{2}</a>"
	Private InfoTemlate As String = "[Pages {0} of {1}]" '\[Pages 1 of 2]\

	Public LinkPrev As String 'prev link
	Public PageInfo As String 'page info
	Public PageCount As Integer 'page count
	Public LinkNext As String 'next link
	''' <summary>
	''' Sets the DataGrid to be paged
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public WriteOnly Property GridSource() As System.Web.UI.WebControls.DataGrid
		Set(ByVal Value As DataGrid)
			Grid = Value
		End Set
	End Property

	''' <summary>
	'''  Defines current page for the grid (keeps it in the session)
	''' </summary>
	Public Property CurrentPage() As Integer
		Get
			' The key includes the control ID, so each pager keeps its own page in the
			' session, and a stored value always overrides CurPage.
			If (Session("CurrentPage" + Me.ID) <> Nothing) Then
				CurPage = Convert.ToInt32(Session("CurrentPage" + Me.ID)) 'current page value from the Session
			End If

			Return CurPage
		End Get
		Set(ByVal Value As Integer)
			CurPage = Value
			Session("CurrentPage" + Me.ID) = CurPage 'change the Session value
		End Set
	End Property

	''' <summary>
	'''  Binds data to DataGrid
	''' </summary>
	''' <remarks></remarks>
	Public Sub Bind()
		' GridSource must be set before Bind. The grid's own CurrentPageIndex becomes the
		' stored page, replacing whatever was stored.
		PageCount = Grid.PageCount 'set page count
		CurrentPage = Grid.CurrentPageIndex 'set current page
		GenericPagersControl() 'call the function which generates the pager data
	End Sub

	''' <summary>
	'''  Makes data binding for paging
	''' </summary>
	''' <remarks>
	''' This function builds the pager links and info and fills the DropDownList
	''' </remarks>
	Private Sub GenericPagersControl()
		' With one page or none, nothing is rebuilt and the links, info and list keep their
		' earlier values.
		If (Grid.PageCount > 1) Then
			'prev link
			If (CurrentPage <> 0) Then
				' The "back:" and "next:" arguments must match the prefixes tested in
				' RaisePostBackEvent.
				LinkPrev = String.Format(LinkTemlate.ToString, Page.GetPostBackEventReference(Me, "back:"), "Previous page", "Previous")
			Else
				LinkPrev = ""
			End If

			'next link
			If (CurrentPage <> Grid.PageCount - 1) Then
				LinkNext = String.Format(LinkTemlate.ToString, Page.GetPostBackEventReference(Me, "next:"), "Next page", "Next")
			Else
				LinkNext = ""
			End If

			'page info
			PageInfo = String.Format(InfoTemlate.ToString, (Grid.CurrentPageIndex + 1).ToString, Grid.PageCount)

			'DropDownList
			SelectPage.Items.Clear()
			' List values are one-based page numbers, so index 1 of 3 pages shows as "2" here
			' and in "[Pages 2 of 3]".
			For i As Integer = 1 To Grid.PageCount Step 1
				SelectPage.Items.Add(New ListItem(i.ToString, i.ToString))
			Next i
			SelectPage.Items.FindByValue(CStr(Grid.CurrentPageIndex + 1)).Selected = True
		End If
	End Sub

	''' <summary>
	'''  Handles post-back event for control
	''' </summary>
	''' <param name="args"></param>
	Public Overridable Overloads Sub RaisePostBackEvent(ByVal args As String) Implements IPostBackEventHandler.RaisePostBackEvent
		If (args.StartsWith("back:")) Then
			' These steps stay in range because the previous link only renders off the first
			' page and the next link only off the last.
			CurrentPage = CurrentPage - 1
		ElseIf (args.StartsWith("next:")) Then
			CurrentPage = CurrentPage + 1
		End If

		SelectPage.SelectedIndex = SelectPage.Items.IndexOf(SelectPage.Items.FindByValue((CurrentPage + 1).ToString))

		' Bind copies the grid's CurrentPageIndex back into CurrentPage, so the hosting page
		' has to move the grid here first or the step is undone.
		If TypeOf Page Is DataListPage Then
			CType(Page, DataListPage).CurrentPage = Me.CurrentPage
		ElseIf TypeOf Page Is NavigatedPage Then
			CType(Page, NavigatedPage).SetPageGrid(Me.CurrentPage, Me.Grid)
		End If

		Bind()

	End Sub

	''' <summary>
	'''  Handles index changed event for DropDownList
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks>
	''' Changes current page depending on selected index
	''' </remarks>
	Private Sub SelectPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SelectPage.SelectedIndexChanged
		' Values are one-based, so selecting "3" stores page index 2. This handler does not
		' call Bind, so links and info are not rebuilt here.
		CurrentPage = Convert.ToInt32(SelectPage.SelectedValue) - 1

		SelectPage.SelectedIndex = SelectPage.Items.IndexOf(SelectPage.Items.FindByValue((CurrentPage + 1).ToString))

		If TypeOf Page Is DataListPage Then
			CType(Page, DataListPage).CurrentPage = Me.CurrentPage
		ElseIf TypeOf Page Is NavigatedPage Then
			CType(Page, NavigatedPage).SetPageGrid(Me.CurrentPage, Me.Grid)
		End If
	End Sub

End Class
