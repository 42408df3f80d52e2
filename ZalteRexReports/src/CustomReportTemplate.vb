' Extends the base report template so that field descriptions of exactly
' HyperLinkColumnDescription become DataGrid hyperlink columns, with URL, URL format and text
' taken from the named data fields, while plain RDSFieldDescription objects keep the base column;
' hyperlink columns are also kept out of the base render processing.
Imports system.web.ui.webcontrols

Public Class CustomReportTemplate
    Inherits ReportTemplate


    Sub New(ByVal rds As ReportDataSource, ByVal grid As DataGrid)
        MyBase.New(rds, grid)
    End Sub

    Protected Overrides Function createColumn(ByVal fieldDesc As RDSFieldDescription) As DataGridColumn
        Dim col As DataGridColumn
        ' Types are compared exactly, so a subclass of either description matches neither branch.
        If fieldDesc.GetType.Equals(GetType(RDSFieldDescription)) Then
            col = MyBase.createColumn(fieldDesc)
        ElseIf fieldDesc.GetType.Equals(GetType(HyperLinkColumnDescription)) Then
            Dim rr As HyperLinkColumnDescription = fieldDesc
            Dim c As HyperLinkColumn = New HyperLinkColumn
            c.DataNavigateUrlField = rr.NavigateURLField
            c.DataNavigateUrlFormatString = rr.NavigateURLFormat
            c.DataTextField = rr.TextField
            col = c
        End If
        Return col
    End Function

    Protected Overrides Function processColumnRender(ByVal dcol As DataGridColumn) As Boolean

        If dcol.GetType.Equals(GetType(BoundColumn)) Then
            Return MyBase.processColumnRender(dcol)
        ElseIf dcol.GetType.Equals(GetType(HyperLinkColumn)) Then
            Return False
        End If

    End Function
End Class
