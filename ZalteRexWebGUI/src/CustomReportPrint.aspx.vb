Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ReportGenerator.Operations
imports System.Xml
imports System.Xml.Xsl
imports ReportGenerator
Imports ReportGenerator.Entities
Imports System.IO
imports System.Web

Partial Public Class CustomReportPrint
   Inherits NavigatedPage

   Dim _template as Template

   Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
      ' The session normally holds the template; Page_Load shows the no-data panel when it does not.
      _template = Session("CustomReportTemplate")
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
   End Sub

#Region " Web Form Designer Generated Code "

   'Required by the Web Form Designer
   Private designerPlaceholderDeclaration As System.Object

   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub


#End Region

   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      If Not IsPostBack Then
         If _template Is Nothing Then
            tblNoData.Visible = True
            litReport.Visible = False
            Return
         End If
         lblReportName.Text = _template.Name
         DoRun()
      End If
   End Sub

   Private Sub DoRun()
      Dim dv As DataView

      dv = CustomReportService.GetReportData(_template, CurrentUser)

      If dv.Count = 0 Then
         tblNoData.Visible = True
         litReport.Visible = False
      Else
         tblNoData.Visible = False
         litReport.Visible = True

         Dim doc As XmlDocument = TemplateService.GetXMLReport(_template, dv)

         ' Any value for "xml" in the request, even an empty one, selects raw XML output.
         If not Request("xml") is nothing Then
            Dim writer as new XmlTextWriter(Response.Output)
            ' Drop any buffered page output so the response holds only the XML.
            Response.Clear()
            doc.WriteTo(writer)
            Response.Flush()
            ' Stop page processing here, or the page's own markup would follow the XML.
            Response.End()
         Else
            ' Plug the transformer and populate the page.
            Dim tw As New StringWriter
            Dim xslt As New XslTransform
            ' The folder and file names are joined directly, so the folder setting must end with a
            ' path separator.
            xslt.Load(Configuration.ReportsXSLTFolder & Configuration.ReportsXSLTPrint)
            xslt.Transform(doc.CreateNavigator(), Nothing, tw, Nothing)

            ' Display the result.
            litReport.Text = tw.ToString
         End If
      End If
   End Sub
End Class
