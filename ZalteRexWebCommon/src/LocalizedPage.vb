' Does the same tag substitution as the localized control, but for whole pages. It times the
' render through Profiler and writes each tag and its lookup to the trace under the "localizer"
' category.
Imports System.Web.UI
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Solvetix.Core

Public Class LocalizedPage
    Inherits NavigatedPage

    Private _localizedStrings As XmlNodeList

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim sb As System.IO.StringWriter
        Dim ctxt As HtmlTextWriter

        sb = New System.IO.StringWriter
        ctxt = New HtmlTextWriter(sb)

        Profiler.StartItem("LocalizedPage.Render")
        MyBase.Render(ctxt)
        ctxt.Close()

        Dim strOutput As String = sb.GetStringBuilder().ToString()

        writer.Write(processElements(strOutput.ToString))
        Profiler.StopItem("LocalizedPage.Render")
    End Sub

    Protected Function processElements(ByVal srcText As String) As String
        Dim regexPattern As New Regex("\{\w*\}")
        ' This pattern allows "{}", so the empty tag is filtered out below and left in the output
        ' unchanged.
        Dim reMatches As MatchCollection = Regex.Matches(srcText, "\{\w*\}")
        Dim resultString As String = srcText

        For Each m As Match In reMatches
            ' The trace line performs its own lookup, so each tag, "{}" included, is resolved
            ' twice.
            Trace.Write("localizer", "m.Value=" & m.Value & ", localized string=" & Me.getLocalizedString(m.Value))
            If m.Value <> "{}" Then
                ' A tag with no entry gets Nothing, and Replace then deletes it from the output.
                resultString = resultString.Replace(m.Value, getLocalizedString(m.Value))
            End If
        Next

        Return resultString
    End Function

    Protected ReadOnly Property LocalizedStrings() As XmlNodeList
        Get
            ' The group is keyed by the runtime type name and cached per instance once found.
            If _localizedStrings Is Nothing Then
                Dim thisType As Type
                thisType = Me.GetType
                _localizedStrings = LocalizationHelper.GetLocalizedStrings(thisType.Name)
            End If
            Return _localizedStrings
        End Get
    End Property

    Protected Function getLocalizedString(ByVal id As String) As String
        Return LocalizationHelper.getLocalizedString(Me.LocalizedStrings, id)
    End Function

End Class
