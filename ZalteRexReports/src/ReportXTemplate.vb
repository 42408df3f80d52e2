' Groups several report templates under one composite data source. Templates are registered by
' name, and Bind passes the useFormatters flag to each one in turn; the base Bind is not run for
' the composite itself.
Imports System.Web.UI.WebControls

Public Class ReportTemplateCollection
  Inherits System.Collections.Hashtable

  Public Sub Add(ByVal templateName As String, ByVal template As ReportTemplate)
    ' Hashtable.Add throws when the template name is already registered.
    MyBase.Add(templateName, template)
  End Sub

  Default Public Shadows Property Item(ByVal templateName As String) As ReportTemplate
    Get
      Return CType(MyBase.Item(templateName), ReportTemplate)
    End Get
    Set(ByVal Value As ReportTemplate)
      MyBase.Item(templateName) = Value
    End Set
  End Property
End Class


Public Class ReportXTemplate
  Inherits ReportTemplate

  Private _tmps As New ReportTemplateCollection

  Public Sub AddTemplate(ByVal templateName As String, ByVal template As ReportTemplate)
    _tmps.Add(templateName, template)
  End Sub

  Public Sub New(ByVal dataSource As ReportXDataSource)
    MyBase.New(dataSource)
  End Sub

  Public Overrides Sub Bind(Optional ByVal useFormatters As Boolean = True)
    Dim e As System.Collections.IEnumerator = _tmps.GetEnumerator
    Dim de As DictionaryEntry
    Dim t As ReportTemplate
    ' Templates are bound in Hashtable enumeration order, not in the order they were added.
    While e.MoveNext
      de = e.Current
      t = DirectCast(de.Value, ReportTemplate)
      t.Bind(useFormatters)
    End While
  End Sub

End Class
