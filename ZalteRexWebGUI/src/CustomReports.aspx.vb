Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Web.Mail
Imports System.Security.Principal
Imports ZalteRex.Web.Security
Imports System.Web.Security


Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.ObjectMapping
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Reports
Imports ZalteRex.Common
Imports System.Drawing

''' <summary>
''' Page that lists report templates in a sortable grid, shows a no-data table when the list is
''' empty, and links to the editor for creating a new template.
''' </summary>
Public Class CustomReports
    Inherits LocalizedPage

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

    ''' <summary>
    ''' Kept in ViewState so the direction survives postbacks. It reads as True when it has never
    ''' been set.
    ''' </summary>
    Public Property SortAscending() As Boolean
        Get
            Dim o As Object = ViewState("SortAscending")
            If o Is Nothing Then Return True
            Return CType(o, Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ViewState("SortAscending") = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached only in this page instance and not in ViewState, so each request, postbacks included,
    ''' fetches the list again from TemplateService.
    ''' </summary>
    Private _reportsList As ReportGenerator.Entities.EntityCollection = Nothing

    Public Property ReportsList() As ReportGenerator.Entities.EntityCollection
        Get
            If _reportsList Is Nothing Then

                _reportsList = ReportGenerator.Operations.TemplateService.Mapper.GetList()

            End If
            Return _reportsList
        End Get
        Set(ByVal Value As ReportGenerator.Entities.EntityCollection)
            _reportsList = Value
        End Set
    End Property

    Protected WithEvents buttonCreateNewReport As SharedControls.MyImageButton


    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tableNoData As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tableListReports As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents buttonEdit As System.Web.UI.WebControls.ImageButton
    Protected WithEvents buttonRun As System.Web.UI.WebControls.ImageButton
    Protected WithEvents gridReports As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Put user code to initialize the page here
        If Not IsPostBack Then
            ' On the first load the list is sorted ascending, matching the default of
            ' SortAscending.
            ReportsList.Sort()

            BindReportsList()

            ' The grid is shown only when binding produced at least one row; otherwise tableNoData
            ' is shown in its place.
            gridReports.Visible = gridReports.Items.Count > 0
            tableNoData.Visible = Not gridReports.Visible
        End If
    End Sub

    Protected Sub BindReportsList()
        gridReports.DataSource = ReportsList
        gridReports.DataBind()
    End Sub

    
    Private Sub buttonCreateNewReport_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonCreateNewReport.Click
        Response.Redirect("CustomReportEdit.aspx")
    End Sub
    Protected Sub Grid_Style(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridReports.PreRender
        ' Sets the CSS class of every cell row by row. For a row type other than Item or
        ' AlternatingItem, CssClass keeps the previous row's value, or Nothing if it is the first
        ' row.
        If CType(sender, DataGrid).Items.Count < 1 Then Exit Sub

        Dim dgr As DataGridItem, CssClass As String
        For Each dgr In CType(sender, DataGrid).Items
            If dgr.ItemType = ListItemType.Item Then
                CssClass = "list-item"
            ElseIf dgr.ItemType = ListItemType.AlternatingItem Then
                CssClass = "list-alt-item"
            End If
            For i As Integer = 0 To dgr.Cells.Count - 1
                dgr.Cells(i).CssClass = CssClass
            Next
        Next
    End Sub

    Private Sub Sort_gridReports(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridReports.SortCommand
        ' The clicked column's sort expression is ignored, and each click only flips the
        ' direction. From the default True, the first click sets False, so the list is sorted and
        ' then reversed, which gives descending order.
        SortAscending = Not SortAscending
        ReportsList.Sort()
        If Not SortAscending Then
            ReportsList.Reverse()
        End If
        gridReports.DataSource = ReportsList
        gridReports.DataBind()
    End Sub

End Class
