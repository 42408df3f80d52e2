' Defines two data commands that run when the base class raises OnExecute and report their results
' through SetOutput. XMLSourceCommand takes a command name from Params(0) and loads its XML
' definition from CommandFolder. It gathers a return entry plus join and where-clause filters,
' lets SQLQueryBuilder produce the SQL and its parameters, and appends any sortby ordering. It
' then either outputs the text and parameters or runs them as a dataset. TextCommand runs SQL text
' given directly, together with its parameter array.
Imports System.Xml
Imports System.Xml.Xsl
Imports Solvetix.Core.Data
Imports Solvetix.Core.Data.QueryBuilder
Imports ZalteRex.Common.Configuration
Imports ZalteRex.Common.FileManagment

Namespace MySQLStorage
    Public Class XMLSourceCommand
        Inherits SQLDataCommand

        ''' <summary>
        ''' Reused and reloaded on every execution, so the sortby attribute read after the loop
        ''' comes from the same file.
        ''' </summary>
        Private _xml As XmlDocument

        Private cmdText As String

        Protected commandName As String

        Public Sub New()
            MyBase.New("genericXMLCommand")

            _xml = New XmlDocument()
        End Sub

        Private Sub ExecuteXML() Handles MyBase.OnExecute
            Dim filters() As FilterEntry = {}
            commandName = Params(0)

            Dim onlycmdText As Boolean = False

            ' A leading "#" is stripped, and it switches the output to the SQL text and parameter
            ' array instead of executing the query.
            If commandName.Substring(0, 1) = "#" Then
                commandName = commandName.Remove(0, 1)

                onlycmdText = True
            End If

            ' For example, "#orders" loads orders.xml from CommandFolder and only returns its
            ' query.
            _xml.Load(CommandFolder & "\" & commandName & ".xml")

            Dim returnEntry As ReturnValueEntry

            For Each x As XmlNode In _xml.DocumentElement.ChildNodes
                Select Case x.Name.ToLower()
                    Case "returnvalueentry"
                        returnEntry = ReturnValueEntry.FromXml(x)
                    ' Join entries are appended after any filters already gathered, so joins and
                    ' where-clause conditions keep the order they have in the file.
                    Case "joins"
                        Dim joins() As JoinEntry = New JoinEntry(x.ChildNodes.Count - 1) {}
                        Dim j As Int32 = 0

                        For Each y As XmlNode In x.ChildNodes
                            joins(j) = JoinEntry.FromXml(y)
                            j += 1
                        Next

                        Dim iJ As Int32, xJ As Int32

                        If filters Is Nothing Then
                            filters = New FilterEntry(joins.Length - 1) {}

                            iJ = 0
                        Else
                            xJ = joins.Length
                            iJ = filters.Length
                            ReDim Preserve filters(filters.Length - 1 + xJ)
                        End If

                        Array.Copy(joins, 0, filters, iJ, joins.Length)
                    Case "whereclause"
                        Dim allFilters() As FilterEntry = New FilterEntry(x.ChildNodes.Count - 1) {}
                        Dim j As Int32 = 0

                        Dim xJ As Int32, iJ As Int32

                        For Each y As XmlNode In x.ChildNodes
                            allFilters(j) = FilterEntry.FromXml(y)
                            j += 1
                        Next

                        If filters Is Nothing Then
                            filters = New FilterEntry(allFilters.Length - 1) {}

                            iJ = 0
                        Else
                            xJ = allFilters.Length
                            iJ = filters.Length
                            ReDim Preserve filters(filters.Length - 1 + xJ)
                        End If

                        Array.Copy(allFilters, 0, filters, iJ, allFilters.Length)
                End Select
            Next

            Dim s As New SQLQueryBuilder(returnEntry, filters)

            cmdText = s.CreateQuery()
            ' Builder parameters come first, then the caller's Params after the name. For example,
            ' three Params and one non-null builder value give lParams of three items: the builder
            ' value, then Params(1) and Params(2). Null builder values are dropped.
            Dim lParams(Params.Length - 2) As Object, i As Int32 = 0

            For Each param As Object In s.Params
                If Not param Is Nothing Then
                    ReDim Preserve lParams(lParams.Length)
                    lParams(i) = param

                    i += 1
                End If
            Next

            Array.Copy(Params, 1, lParams, i, Params.Length - 1)

            ' The sortby text is appended verbatim after the built query.
            If _xml.DocumentElement.HasAttribute("sortby") Then
                cmdText &= " ORDER BY " + _xml.DocumentElement.GetAttribute("sortby")
            End If

            If onlycmdText Then
                SetOutput(New Object() {cmdText, lParams})
            Else
                SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, lParams)))
            End If
        End Sub
    End Class

    Public Class TextCommand
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("TextCommand")
        End Sub

        ''' <summary>
        ''' Params(0) is the SQL text, and Params(1) must be an Object array of its parameters, or
        ''' the cast fails.
        ''' </summary>
        Private Sub ExecuteText() Handles MyBase.OnExecute
            Dim commandText As String = Params(0)

            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(commandText, CType(Params(1), Object()))))
        End Sub
    End Class
End Namespace
