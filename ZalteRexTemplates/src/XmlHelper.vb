' Turns a possibly malformed HTML fragment into well-formed XML by reading it with SgmlReader and
' copying each node into an XmlTextWriter. Parse problems collected by the reader are stored in
' the shared XmlHelperErrors property, which each completed call overwrites. Nothing as input
' returns an empty string and leaves the error text as it was.
Imports System
Imports System.IO
Imports System.Xml
Imports Sgml

Public Class XmlHelper

    Private Shared _xmlHelperErrors As String = String.Empty
    Public Shared Property XmlHelperErrors() As String
        Get
            Return XmlHelper._xmlHelperErrors
        End Get
        Set(ByVal value As String)
            XmlHelper._xmlHelperErrors = value
        End Set
    End Property
    Public Shared Function ProcessString(ByVal strInputHtml As String) As String
        If strInputHtml Is Nothing Then Return String.Empty
        Dim resultString As String = String.Empty
        Dim htmlReader As New Sgml.SgmlReader
        htmlReader.DocType = "HTML"
        htmlReader.ErrorLog = New StringWriter
        ' Wrapping the input in a <span> gives bare text or several top-level nodes a single root
        ' element; the output keeps that span.
        Dim sr As StringReader = New StringReader(String.Format("<span>{0}</span>", strInputHtml))
        htmlReader.InputStream = sr

        Dim sw As StringWriter = New StringWriter
        Dim outputWriter As XmlTextWriter = New XmlTextWriter(sw)
        ' After the first Read, each WriteNode copies the current node with its subtree and moves
        ' the reader past it, so the loop ends at EOF.
        htmlReader.Read()
        Do Until htmlReader.EOF
            outputWriter.WriteNode(htmlReader, True)
        Loop
        outputWriter.Flush()
        outputWriter.Close()
        ' Convert.ToString on the StringWriter returns the accumulated error text, replacing
        ' whatever an earlier or concurrent call stored.
        XmlHelperErrors = Convert.ToString(htmlReader.ErrorLog)

        Return sw.ToString()

    End Function
End Class
