Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), _
ToolboxData("<{0}:MyPanel runat=server></{0}:MyPanel>")> _
Public Class MyPanel
    Inherits Panel

    <Category("Appearance"), DefaultValue(""), _
        Bindable(True)> _
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property
    Private _text As String

    ' <summary>
    ' Render this control to the output parameter specified.
    ' </summary>
    ' <param name="output"> The HTML writer to write out to </param>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        ' Only Text is written, without HTML encoding and without an enclosing tag, so child
        ' controls and the panel's own style never reach the page.
        output.Write(Text)
    End Sub ' Render
End Class ' MyPanel
