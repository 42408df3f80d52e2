' Draws a bar chart as a PNG from two pipe-delimited query string values, xValues and yValues.
' Page_Load clears buffered output, configures the chart, renders it to a bitmap and copies the
' encoded bytes to the response. If either value is absent, it ends an empty response.
Imports ZalteRex.Templates
Imports ZalteRex.PermissionSystem.Service
Imports ZalteRex.BusinessLogic
Imports ZalteRex.DataFacade
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports ZalteRex.Common
Imports ZalteRex.Web.Common


Public Class TimeEntryBarChart
    Inherits System.Web.UI.Page

   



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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Clearing first keeps any buffered markup out of the image bytes.
        Response.ClearContent()
        Response.ContentType = "image/png"

        Dim XValues As String = Request.QueryString.Get("xValues")
        Dim YValues As String = Request.QueryString.Get("yValues")

		' Both parameters are required; if either is missing, nothing is drawn.
		If Not XValues Is Nothing And Not YValues Is Nothing Then
            Dim graph As Chart.BarGraph

            'BarChart
            Dim chartImage As Bitmap
            Dim memoryStream As New MemoryStream
            graph = New Chart.BarGraph(Color.White)
            graph.MaxLabelWidth = 1

            Dim i As Integer
            ' With "a|b|c", Split yields three entries, so indices 0 through 3 get the same blue.
            For i = 0 To XValues.Split("|"c).Length
                graph.SetColor(i, Color.FromArgb(7, 91, 151))
            Next

            graph.VerticalTickCount = 2
            graph.ShowLegend = False
            graph.ShowData = True
            graph.TopBuffer = 5
            graph.BottomBuffer = 15
            graph.FontColor = Color.Gray
            graph.Width = 250
            graph.Height = 130
            graph.CollectDataPoints(XValues.Split("|"c), YValues.Split("|"c))

            chartImage = graph.Draw()
            Try
                ' Finally releases the bitmap even if encoding throws.
                chartImage.Save(memoryStream, ImageFormat.Png)
            Finally
                chartImage.Dispose()
            End Try
            memoryStream.WriteTo(Response.OutputStream)
        End If
        ' Ending here stops further page output after the image.
        Response.End()
    End Sub

End Class
