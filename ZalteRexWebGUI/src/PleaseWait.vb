''' <summary>
''' Hidden "please wait" notice that the client shows when a registered control is clicked.
''' </summary>
Public Class PleaseWait
    Inherits WebControl

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    ''' <summary>Makes a click on ctrl show the notice before the control's own click script runs.</summary>
    Public Sub RegisterControl(ByVal ctrl As WebControl)
        ctrl.Attributes("onclick") = "document.getElementById('" & ClientID & "').style.display='';" & ctrl.Attributes("onclick")
    End Sub

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)
        writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        writer.WriteEncodedText("Please wait...")
    End Sub
End Class
