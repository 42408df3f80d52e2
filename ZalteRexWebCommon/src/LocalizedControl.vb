' Renders a user control into a buffer, then replaces each brace tag in the markup with text from
' the localization group whose id is the control's runtime type name.
Imports System.IO
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class LocalizedControl
    Inherits UserControl

    Private _localizedStrings As XmlNodeList

    Public ReadOnly Property RM() As IResourceProvider
        Get
            Return Configuration.ResourceProvider
        End Get
    End Property

    ''' <summary>
    ''' The base output must be complete before substitution, so it goes to a private StringWriter
    ''' first and only the processed string reaches the real writer.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim sb As System.IO.StringWriter
        Dim ctxt As HtmlTextWriter
        sb = New System.IO.StringWriter
        ctxt = New HtmlTextWriter(sb)
        MyBase.Render(ctxt)
        ctxt.Close()
        Dim strOutput As String = sb.GetStringBuilder().ToString()
        writer.Write(processElements(strOutput))
    End Sub

    ''' <summary>
    ''' Every match is looked up here; "{}" is not matched. A tag with no entry gets Nothing back, and
    ''' Replace then removes the tag.
    ''' </summary>
    Protected Function processElements(ByVal srcText As String) As String
        Dim regexPattern As New Regex("\{\w*\}")
        Dim reMatches As MatchCollection = Regex.Matches(srcText, "\{\w+\}")
        Dim resultString As String = srcText
        ' Each Replace works on the already-substituted text and swaps every occurrence, so a
        ' repeated tag is fully handled on its first match. A replacement text that contains a tag
        ' matched later is substituted too.
        For Each m As Match In reMatches
            resultString = resultString.Replace(m.Value, getLocalizedString(m.Value))
        Next
        Return resultString
    End Function

    Protected ReadOnly Property LocalizedStrings() As XmlNodeList
        Get
            ' The group is looked up once per instance. If no page element matches, the field
            ' stays Nothing and the lookup runs again on every access.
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
