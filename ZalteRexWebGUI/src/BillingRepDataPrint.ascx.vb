''' <summary>
''' Print version of the report. It exposes its labels and grids read-only so BillRepPrint can
''' fill and style them.
''' </summary>
Public Class BillingRepDataPrint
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

    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrjName As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrjType As System.Web.UI.WebControls.Label
    Protected WithEvents dgFixed As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgHourly As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblWithTaxes As System.Web.UI.WebControls.Label
    Protected WithEvents dgDetailed As System.Web.UI.WebControls.DataGrid

    ReadOnly Property TitleLabel() As System.Web.UI.WebControls.Label
        Get
            ' Assigning to the property name sets the value that Get returns.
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
    ''' <summary>
    ''' This label is shown only when taxes are applied.
    ''' </summary>
    ReadOnly Property WIthTaxesLabel() As System.Web.UI.WebControls.Label
        Get
            Return lblWithTaxes
        End Get
    End Property
    ''' <summary>
    ''' The detailed grid is used for the detailed layout of the hourly and task-rate types.
    ''' </summary>
    ReadOnly Property DetailedGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgDetailed
        End Get
    End Property
    ''' <summary>
    ''' The hourly grid is used for the summary layout of the hourly and task-rate types.
    ''' </summary>
    ReadOnly Property HourlyGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgHourly
        End Get
    End Property
    ''' <summary>
    ''' The fixed grid is used only for fixed-rate projects.
    ''' </summary>
    ReadOnly Property FixedGrid() As System.Web.UI.WebControls.DataGrid
        Get
            Return Me.dgFixed
        End Get
    End Property
End Class
