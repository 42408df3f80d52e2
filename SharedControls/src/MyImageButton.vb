' Swaps in a plain image from DisabledImageUrl when the button is disabled, and turns off view
' state before rendering.
Imports System.ComponentModel
imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), _
ToolboxData("<{0}:MyImageButton runat=server></{0}:MyImageButton>")> _
Public Class MyImageButton
    Inherits ImageButton

    <Category("Appearance")> _
    Public Property DisabledImageUrl() As String
        Get
            Return _disImgUrl
        End Get
        Set(ByVal Value As String)
            _disImgUrl = Value
        End Set
    End Property
    Private _disImgUrl As String

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        ' Set before the base pre-render so this control's view state is not saved.
        EnableViewState = False

        MyBase.OnPreRender(e)
    End Sub

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        If Not Enabled Then


            ' A separate Image with the same ID is drawn instead of the button, so a click still
            ' calls SetFlag but posts nothing back.
            Dim img As New Image
            img.ImageUrl = DisabledImageUrl
            img.Attributes.Add("onclick", "SetFlag();")
            img.ID = ID
            img.RenderControl(output)

        Else
            Dim img As New Image
            img.Attributes.Add("onclick", "SetFlag();")
            img.ID = ID
            MyBase.Render(output)
        End If
    End Sub
End Class
