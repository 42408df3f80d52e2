/*
 * Checks the description editor's tag filter: setting Text keeps the allowed markup and strips
 * every other tag, and a read-only editor renders only the filtered value.
 */
using System.IO;
using System.Web.UI;
using Xunit;

public class WebControlTests
{
    static string Render(Control c)
    {
        var sw = new StringWriter();
        // The control writes into a StringWriter, so its exact markup can be compared as a string.
        c.RenderControl(new HtmlTextWriter(sw));
        return sw.ToString();
    }

    [Fact]
    public void DescriptionKeepsAllowedTagsAndDropsOthers()
    {
        var editor = new DescriptionEditor.Editor();
        editor.Text = "<p>Fix <strong>now</strong></p><script>alert(1)</script><div class=\"x\">body</div>";
        // A disallowed tag loses only its markup, so the script's body and the div's text stay in
        // place.
        Assert.Equal("<p>Fix <strong>now</strong></p>alert(1)body", editor.Text);
    }

    [Fact]
    public void ReadOnlyDescriptionRendersFilteredTextNotAnEditor()
    {
        var editor = new DescriptionEditor.Editor { ReadOnly = true, Value = "<em>a</em><iframe src=\"x\"></iframe>" };
        Assert.Equal("<em>a</em>", Render(editor));
    }
}
