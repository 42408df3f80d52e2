Imports System.Xml
Imports Solvetix.Core.Mapping
Imports ReportGenerator.Entities

Namespace Operations

    ''' <summary>
    ''' Custom reports: storage, running a report's data source and the XML the report XSLT renders.
    ''' </summary>
    Public Class TemplateService

        Public Shared ReadOnly Property Mapper() As DACTemplates
            Get
                Return CType(MapperRegistry.GetMapper(GetType(Template)), DACTemplates)
            End Get
        End Property

        Public Shared ReadOnly Property FieldsMapper() As DACTemplateFields
            Get
                Return CType(MapperRegistry.GetMapper(GetType(TemplateField)), DACTemplateFields)
            End Get
        End Property

        ''' <summary>
        ''' The report's fields in SortOrder.
        ''' </summary>
        Private Shared Function SortedFields(ByVal templ As Template) As ArrayList
            Dim fields As New ArrayList(templ.Fields)
            fields.Sort()
            Return fields
        End Function

        ''' <summary>
        ''' Runs the data source query with its parameter values (the i-th '?' takes the value of
        ''' the i-th parameter by SortOrder), keeps the rows the template's filter lets through and
        ''' the template's fields in their order, and sorts by those fields in that order.
        ''' </summary>
        Public Shared Function GetReportData(ByVal templ As Template) As DataView
            Dim ds As Datasource = templ.Datasource
            Dim params As New ArrayList(ds.Params)
            params.Sort()
            Dim values(params.Count - 1) As Object
            For i As Integer = 0 To params.Count - 1
                values(i) = CType(params(i), DatasourceParam).Value
            Next
            Dim provider As Solvetix.Core.Data.IDataProvider = Solvetix.Core.Configuration.Provider
            Dim table As DataTable = provider.ExecuteDataset(provider.GetGenericCommand(ds.QueryText, values)).Tables(0)

            If Not templ.Filter Is Nothing Then
                For i As Integer = table.Rows.Count - 1 To 0 Step -1
                    If Not templ.Filter.Matches(table.Rows(i)) Then table.Rows.RemoveAt(i)
                Next
            End If

            Dim kept As New ArrayList
            Dim sort As String = ""
            For Each field As TemplateField In SortedFields(templ)
                If table.Columns.Contains(field.FieldName) AndAlso Not kept.Contains(table.Columns(field.FieldName).ColumnName) Then
                    Dim name As String = table.Columns(field.FieldName).ColumnName
                    kept.Add(name)
                    If sort <> "" Then sort &= ", "
                    sort &= "[" & name.Replace("]", "\]") & "]" & IIf(field.SortDirection = SortDirectionEnum.Desc, " DESC", " ASC")
                End If
            Next
            For i As Integer = table.Columns.Count - 1 To 0 Step -1
                If Not kept.Contains(table.Columns(i).ColumnName) Then table.Columns.RemoveAt(i)
            Next
            For i As Integer = 0 To kept.Count - 1
                table.Columns(CStr(kept(i))).SetOrdinal(i)
            Next

            Dim view As New DataView(table)
            view.Sort = sort
            Return view
        End Function

        ''' <summary>
        ''' The report as XML: report/@name, report/columns/column (@name, @title, @type, @width,
        ''' @align, @font, @size, @bold, @italic, @underline) and report/rows/row/cell, one cell per
        ''' column, the value formatted by the data source field's DataFormat.
        ''' </summary>
        Public Shared Function GetXMLReport(ByVal templ As Template, ByVal data As DataView) As XmlDocument
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.CreateElement("report")
            root.SetAttribute("name", templ.Name)
            doc.AppendChild(root)

            Dim formats As New Hashtable
            For Each dsField As DatasourceField In templ.Datasource.Fields
                formats(dsField.FieldName.ToLower()) = dsField.DataFormat
            Next

            Dim columns As XmlElement = doc.CreateElement("columns")
            root.AppendChild(columns)
            Dim shown As New ArrayList
            For Each field As TemplateField In SortedFields(templ)
                If data.Table.Columns.Contains(field.FieldName) Then
                    shown.Add(field)
                    Dim col As XmlElement = doc.CreateElement("column")
                    col.SetAttribute("name", field.FieldName)
                    col.SetAttribute("title", field.DisplayName)
                    col.SetAttribute("type", field.Datatype.ToString())
                    If field.Width > 0 Then col.SetAttribute("width", field.Width.ToString())
                    If [Enum].IsDefined(GetType(AlignmentEnum), field.Align) Then col.SetAttribute("align", field.Align.ToString().ToLower())
                    If field.FontName <> "" Then col.SetAttribute("font", field.FontName)
                    If field.FontSize > 0 Then col.SetAttribute("size", field.FontSize.ToString())
                    col.SetAttribute("bold", IIf(field.FontBold, "true", "false"))
                    col.SetAttribute("italic", IIf(field.FontItalic, "true", "false"))
                    col.SetAttribute("underline", IIf(field.FontUnderline, "true", "false"))
                    columns.AppendChild(col)
                End If
            Next

            Dim rows As XmlElement = doc.CreateElement("rows")
            root.AppendChild(rows)
            For Each drv As DataRowView In data
                Dim row As XmlElement = doc.CreateElement("row")
                For Each field As TemplateField In shown
                    Dim cell As XmlElement = doc.CreateElement("cell")
                    Dim value As Object = drv(field.FieldName)
                    Dim format As String = CStr(formats(field.FieldName.ToLower()))
                    If value Is DBNull.Value Then
                        cell.InnerText = ""
                    ElseIf format <> "" Then
                        cell.InnerText = String.Format(format, value)
                    Else
                        cell.InnerText = value.ToString()
                    End If
                    row.AppendChild(cell)
                Next
                rows.AppendChild(row)
            Next
            Return doc
        End Function

        ''' <summary>
        ''' The default filters a report can offer for the field: a range only for dates and
        ''' numbers; all of them for no field (a grid row rebuilt on postback, its list then comes from view state).
        ''' </summary>
        Public Shared Function GetAllowedDefFilterTypes(ByVal field As TemplateField) As DefaultFilterTypeEnum()
            If field Is Nothing Then Return New DefaultFilterTypeEnum() {DefaultFilterTypeEnum.None, DefaultFilterTypeEnum.ExactValue, DefaultFilterTypeEnum.Dropdown, DefaultFilterTypeEnum.Range}
            Select Case field.Datatype
                Case DataTypeEnum.DateTime, DataTypeEnum.Decimal, DataTypeEnum.Integer
                    Return New DefaultFilterTypeEnum() {DefaultFilterTypeEnum.None, DefaultFilterTypeEnum.ExactValue, DefaultFilterTypeEnum.Dropdown, DefaultFilterTypeEnum.Range}
                Case Else
                    Return New DefaultFilterTypeEnum() {DefaultFilterTypeEnum.None, DefaultFilterTypeEnum.ExactValue, DefaultFilterTypeEnum.Dropdown}
            End Select
        End Function

    End Class

End Namespace
