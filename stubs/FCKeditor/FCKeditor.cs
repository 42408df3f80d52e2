// Stand-in for FCKeditor.NET (FredCK.FCKeditorV2.FCKeditor), which no package registry serves.
// Holds only what DescriptionEditor.Editor uses: BasePath, ToolbarSet, Value and rendering of an
// editable field whose value posts back. The rich-text script of the real editor is not reproduced.
namespace FredCK.FCKeditorV2
{
    using System.Collections.Specialized;
    using System.Web;
    using System.Web.UI;

    public class FCKeditor : Control, IPostBackDataHandler
    {
        public string BasePath
        {
            get { return (string)ViewState["BasePath"]; }
            set { ViewState["BasePath"] = value; }
        }

        public string ToolbarSet
        {
            get { return (string)ViewState["ToolbarSet"]; }
            set { ViewState["ToolbarSet"] = value; }
        }

        public string Value
        {
            get { return (string)ViewState["Value"] ?? string.Empty; }
            set { ViewState["Value"] = value; }
        }

        protected override void OnInit(System.EventArgs e)
        {
            base.OnInit(e);
            if (Page != null) Page.RegisterRequiresPostBack(this);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<textarea name=\"{0}\" id=\"{1}\" rows=\"8\" style=\"width:100%\">{2}</textarea>",
                UniqueID, ClientID, HttpUtility.HtmlEncode(Value));
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string posted = postCollection[postDataKey];
            if (posted == null || posted == Value) return false;
            Value = posted;
            return true;
        }

        public void RaisePostDataChangedEvent() { }
    }
}
