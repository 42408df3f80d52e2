/*
 * Extends the FCKeditor control so its HTML passes through a tag filter on read and write, and in
 * read-only mode is rendered as filtered markup instead of the editor. Filter deletes tags outside
 * allowTags, then strips attributes whose names start with "on", repeating until nothing changes.
 */
namespace DescriptionEditor {
    using System;
    using System.Collections.Specialized;
    using System.Text.RegularExpressions;
    using System.Web.UI;
    using System.ComponentModel;
	
    [
    ToolboxData("<{0}:Editor runat=server></{0}:Editor>"),
    DefaultProperty("Text")
    ]
	
    public class Editor : FredCK.FCKeditorV2.FCKeditor {
			
        /// <summary>
        /// When read-only, no editor is rendered; the filtered HTML is written directly through a
        /// Literal.
        /// </summary>
        protected override  void Render(System.Web.UI.HtmlTextWriter wr) {
            if (_readonly) {
                System.Web.UI.WebControls.Literal l = new System.Web.UI.WebControls.Literal();
                l.Text = Filter(base.Value);
                l.RenderControl(wr);
            }
            else {
                base.Render(wr);
            }
				
        }
		
		
        /// <summary>
        /// Lowercase names compared against each lowered tag name in Filter; other tags are removed
        /// but their inner text is kept.
        /// </summary>
        readonly string[] allowTags = new string[]  
		{
			"strong", "em", "u", "strike", "hr", "p", "br",
			"sub", "sup", "blockquote", "font",
			"h1", "h2", "h3", "h4", "h5", "address", "pre", "dl", "dt",
			"ul", "ol", "li"
		};
		
        private bool _readonly = false;
		
        public Editor() {
            ConfigureToolBar();
        }
		
        private void ConfigureToolBar() {
            base.BasePath = "FCKeditor/";
            base.ToolbarSet = "MyToolbarSet";
        }
		
        private string Filter(string unfiltered) {
            if (unfiltered == null) {
                return unfiltered;
            }
            MatchCollection matches;
            // r captures a name right after "<" when followed by whitespace, "/" or ">", so
            // closing tags such as "</b>" are not captured; tagRegex matches whole opening tags,
            // allowing quoted attribute values.
            Regex r = new Regex("(?<=<)(\\w+)(?=[\\s/>])", RegexOptions.IgnoreCase);
            Regex tagRegex = new Regex("<\\w+\\b(?:[^>\"']|\"[^\"]*\"|'[^']*')*>");
            string returnString = unfiltered;

            StringCollection tagsCollection = new StringCollection();
            tagsCollection.AddRange(allowTags);
            string previous;
            // Passes repeat because removing a tag can join pieces into a new one: in
            // "<scr<b>ipt>" only "b" matches first, and the next pass removes the resulting
            // "<script>".
            do {
                previous = returnString;
                matches = r.Matches(returnString);
                for (int i = 0; i < matches.Count; i++) {
                    if (!tagsCollection.Contains(matches[i].Value.ToLower())) {
                        // Matches both opening and closing forms, so "<script>x</script><p>"
                        // becomes "x<p>".
                        string needToRemove = string.Format("</?{0}\\b.*?>", matches[i].Value);
                        for (Regex regx = new Regex(needToRemove, RegexOptions.IgnoreCase | RegexOptions.Singleline); 
                            regx.IsMatch(returnString); returnString = regx.Replace(returnString, "")) {
                        }
                    }
                }
                returnString = tagRegex.Replace(returnString, new MatchEvaluator(RemoveEventAttributes));
            } while (returnString != previous);
            return returnString;
        }

        private static string RemoveEventAttributes(Match tag) {
            return Regex.Replace(tag.Value, "([^\\s/>=\"']+)(\\s*=\\s*(\"[^\"]*\"|'[^']*'|[^\\s>]*))?", new MatchEvaluator(DropEventAttribute));
        }

        private static string DropEventAttribute(Match attr) {
            // Group 1 is the attribute name; "<p onclick='x'>" becomes "<p >".
            return attr.Groups[1].Value.StartsWith("on", StringComparison.OrdinalIgnoreCase) ? "" : attr.Value;
        }
		
        public string Text {
            get { 
                return Filter(base.Value);
            }
            set {  
                base.Value = Filter(value);
            }
        }
		
        public bool ReadOnly {
            get { 
                return _readonly;
            }
            set {
                _readonly = value;
            }
        }
    }
}
