Imports System.IO
Imports System.Web.UI

''' <summary>
''' Each test builds a control by hand and checks only the HTML text it renders, so no page or
''' request is needed.
''' </summary>
Public Class SharedControlsTests

    ''' <summary>
    ''' Renders through an HtmlTextWriter over a StringWriter and returns the collected markup for
    ''' string assertions.
    ''' </summary>
    Private Shared Function Render(c As Control) As String
        Dim sw As New StringWriter()
        c.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub DisabledImageButtonRendersThePlainDisabledImage()
        ' Enabled False must make the button emit its DisabledImageUrl and no image input.
        Dim b As New SharedControls.MyImageButton With {.ID = "btnSave", .ImageUrl = "save.gif", .DisabledImageUrl = "save_dis.gif", .Enabled = False}
        Dim html = Render(b)
        Assert.Contains("save_dis.gif", html)
        Assert.DoesNotContain("type=""image""", html)
    End Sub
End Class
