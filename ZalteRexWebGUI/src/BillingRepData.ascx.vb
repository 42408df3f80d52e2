''' <summary>
''' A report user control that exposes its title, project and tax labels and its hourly, fixed and
''' detailed grids through read-only properties, so a hosting page can fill them and bind the grids.
''' During PreRender, each grid styles the footers of its total columns. The hourly and detailed
''' grids mark the last column as the summary total and the third-from-last column as a total. The
''' fixed grid marks only its last column.
''' </summary>
Public Class BillingRepData
    Inherits System.Web.UI.UserControl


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
        'Put user code to initialize the page here
    End Sub

    Protected WithEvents dgHourly As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgFixed As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblPrjType As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrjName As System.Web.UI.WebControls.Label
    Protected WithEvents dgDetailed As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The properties return the designer-declared controls directly, so a caller's changes act on
    ''' the controls this control renders.
    ''' </summary>
    ReadOnly Property TitleLabel() As System.Web.UI.WebControls.Label
        Get
            TitleLabel = lblTitle
        End Get
    End Property
    ReadOnly Property ProjectTypeLabel() As System.Web.UI.WebControls.Label
        Get
            ProjectTypeLabel = lblPrjType
        End Get
    End Property
    ReadOnly Property ProjectNameLabel() As System.Web.UI.WebControls.Label
        Get
            ProjectNameLabel = lblPrjName
        End Get
    End Property
    Protected WithEvents lblWithTaxes As System.Web.UI.WebControls.Label
    ReadOnly Property WIthTaxesLabel() As System.Web.UI.WebControls.Label
        Get
            Return lblWithTaxes
        End Get


    End Property

    ReadOnly Property DetailedGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgDetailed
        End Get
    End Property
    ReadOnly Property HourlyGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgHourly
        End Get


    End Property
    ReadOnly Property FixedGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgFixed
        End Get


    End Property
    ''' <summary>
    ''' Footer classes are set on the column definitions at PreRender, after binding. With 6
    ''' columns, column 5 gets the summary class and column 3 gets the total class.
    ''' </summary>
    Protected Sub DisplayTotalItem_Hourly(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgHourly.PreRender
        CType(sender, System.Web.UI.WebControls.DataGrid).Columns(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 1).FooterStyle.CssClass = "report-text-totalSummary"
        CType(sender, System.Web.UI.WebControls.DataGrid).Columns(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 3).FooterStyle.CssClass = "report-text-total"
    End Sub
    ''' <summary>
    ''' Same footer styling as the hourly grid, applied to the detailed grid's columns.
    ''' </summary>
    Protected Sub DisplayTotalItem_Detailed(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgDetailed.PreRender
        CType(sender, System.Web.UI.WebControls.DataGrid).Columns(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 1).FooterStyle.CssClass = "report-text-totalSummary"
        CType(sender, System.Web.UI.WebControls.DataGrid).Columns(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 3).FooterStyle.CssClass = "report-text-total"
    End Sub
    ''' <summary>
    ''' The fixed grid styles only its last column's footer and has no third-from-last total.
    ''' </summary>
    Protected Sub DisplayTotalItem_Fixed(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgFixed.PreRender
        CType(sender, System.Web.UI.WebControls.DataGrid).Columns(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 1).FooterStyle.CssClass = "report-text-totalSummary"

    End Sub

End Class
