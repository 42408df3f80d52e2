using System;
using System.Text;
using System.IO;
using System.Globalization;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace JSCalendar
{
	/// <summary>
	/// Summary description for JSCalendarControl.
	/// </summary>
	[
		DefaultProperty("Text"), 
		ToolboxData("<{0}:WebCustomControl1 runat=server></{0}:WebCustomControl1>")
	]
	public class JSCalendarControl : System.Web.UI.WebControls.WebControl
	{
		#region Private Fields
		TextBox textBoxDate = new TextBox();
		ImageButton buttonPopup = new ImageButton();
		CompareValidator compareValidator = new CompareValidator();
		RangeValidator rangeValidator = new RangeValidator();
		RequiredFieldValidator reqValidator = new RequiredFieldValidator();
		#endregion Private Fields

		/// <summary>
		/// Flag: TextBox in readOnly mode or not
		/// </summary>
		bool readOnly = false;
		/// <summary>
		/// User current culture Date&Time 
		/// </summary>
		DateTimeFormatInfo dateTimeFormat = null;
		/// <summary>
		/// JavaScript Date&Time format 
		/// </summary>
		string jsDateTimeFormat = null;
		/// <summary>
		/// Date Format for display under the textbox
		/// </summary>
		string dateFormatDisplay = null;
		/// <summary>
		/// path to Calendar Files (js & css). Отностилен до аплиацинята, напр. "Calendar";
		/// </summary>
		string calendarFilesPath = "calendar";
		/// <summary>
		/// Default Language
		/// </summary>
		string enLanguageFilePath = null;
		/// <summary>
		/// Потребителски език - опционален, сетва се от отценяването на UserLanguage
		/// </summary>
		string userLanguage = null;
		/// <summary>
		/// CSS File
		/// </summary>
		string cssFilePath = null;
		/// <summary>
		/// Is this Control Required (manualy) 
		/// </summary>
		bool isRequiredField = false;
		bool showUpperBlankLine = false;
		bool enableValidate = true;

		public JSCalendarControl()
		{
		}

		#region PUBLIC PROPERTIES

		/// <summary>
		/// Textbox is readOnly or not
		/// </summary>
		public bool ReadOnly
		{
			get { return readOnly; }
			set { readOnly = value; }
		}

		/// <summary>
		/// Date&Time format for Culture. Ex format "dd.MM.yyyy"
		/// </summary>
		public DateTimeFormatInfo DateTimeFormat
		{
			get {
				if (dateTimeFormat == null)
					dateTimeFormat = CultureInfo.CurrentCulture.DateTimeFormat;

				return dateTimeFormat;
			}
			set {
				// Clearing the cached JavaScript format makes JSDateTimeFormat rebuild from the
				// new pattern; dateFormatDisplay is not cleared here, so a hint already built
				// keeps the old pattern.
				jsDateTimeFormat = null;
				dateTimeFormat = value;
			}
		}
		/// <summary>
		/// Date&Time format for JavaScript calendar ("dd.mm.yyyy")
		/// </summary>
		public string JSDateTimeFormat {
			get {

				if (jsDateTimeFormat == null) {
					// The replacements run longest token first and park each result under a
					// placeholder letter (Q, q, w, E) so a later shorter pattern cannot match
					// inside an earlier result; the letters are swapped to the calendar's codes
					// only at the end. Example: "dd.MM.yyyy" becomes "%d.%m.%Y", and "M/d/yyyy"
					// becomes "%m/%e/%Y".
					StringBuilder sb = new StringBuilder(DateTimeFormat.ShortDatePattern);
					sb.Replace("yyyy", "%Q");
					sb.Replace("yy", "%q");
					sb.Replace("y", "%q");
					sb.Replace("MM", "%w");
					sb.Replace("M", "%w");
					sb.Replace("dd", "%E");
					// Single "d" maps to "%e", so a one-digit day pattern gives the calendar a
					// different day code than "dd" does.
					sb.Replace("d", "%e");		// ne moga da namgra drug format za dnite
					sb.Replace('Q', 'Y');
					sb.Replace('q', 'y');
					sb.Replace('w', 'm');
					sb.Replace('E', 'd');
					jsDateTimeFormat = sb.ToString();
				}
				return jsDateTimeFormat;
			}
		}
		/// <summary>
		/// Textbox Date value
		/// </summary>
		public string Date {
			get {
				// Only when no DateTimeFormat was assigned is the text checked with DateTime.Parse
				// under the current culture; text that fails to parse is returned as an empty
				// string, while an assigned format returns the raw text unchecked.
				if (dateTimeFormat == null) { // a javascript format - do parsing along with DateTime Parse Method
					try {
						string s = textBoxDate.Text.Trim();
						DateTime.Parse(s);
						return s;
					} catch (System.FormatException) {
						return "";
					} catch (System.ArgumentOutOfRangeException) {
						return "";
					}
				} else
					return textBoxDate.Text;
			}
			set {
				if (value != null)
					textBoxDate.Text = value.Trim();
				else
					textBoxDate.Text = "";
			}
		}

		public string Value {
			get { return Date; }
			set { Date = value; }
		}

		/// <summary>
		/// Date Format as Text under the textbox 
		/// </summary>
		public string DateFormatDisplay {
			get {
				// The three replaces turn every month token into "mm", so "M/d/yyyy" shows as
				// "mm/d/yyyy" and "dd.MM.yyyy" as "dd.mm.yyyy"; day and year tokens are shown as
				// they stand.
				if (dateFormatDisplay == null) 
					dateFormatDisplay= DateTimeFormat.ShortDatePattern
						.Replace("M", "m")
						.Replace("mm", "m")
						.Replace("m", "mm");
				return dateFormatDisplay;
			}
		}

		/// <summary>
		/// Opitional: relative (to app) path to Calendar Files (js & css).
		/// </summary>
		public string CalendarFilesPath {
			get { return calendarFilesPath; }
			// Trailing slashes are stripped because the paths built from this value always add "/"
			// themselves; a null value throws here.
			set { calendarFilesPath = value.TrimEnd('\\', '/'); }
		}

		/// <summary>
		/// English Language File Path
		/// </summary>
		protected string ENLanguageFilePath {
			get {
				// Cached on first use, so changing CalendarFilesPath afterwards does not change
				// this path.
				if (enLanguageFilePath == null)
					enLanguageFilePath = string.Format("{0}/lang/calendar-en.js", CalendarFilesPath); 
			
				return enLanguageFilePath;
			}
		}

		/// <summary>
		/// User Language File Path
		/// </summary>
		protected string UserLanguageFilePath {
			get {
				return string.Format("{0}/lang/calendar-{1}.js", CalendarFilesPath, UserLanguage);
			}
		}

		/// <summary>
		/// Get User Language
		/// </summary>
		protected string UserLanguage {
			get {
				if (userLanguage == null) {
					// The cached value is assigned before the File.Exists check, so the recursive
					// read of UserLanguage inside it returns this value instead of recursing
					// again. If no language file exists for the culture, "en" is used.
					userLanguage = CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower();
					// Page.MapPath needs the control to be on a page, so this property cannot be
					// read before the control is added.
					if (! File.Exists(Page.MapPath(string.Format("{0}/lang/calendar-{1}.js", CalendarFilesPath, this.UserLanguage))))
						userLanguage = "en";
				}
				return userLanguage;
			}
		}

		public string CssFilePath {
			get {
				if (cssFilePath == null)
					cssFilePath = this.CalendarFilesPath+"/skins/aqua/theme.css";
				return cssFilePath;
			}
			set { cssFilePath = value; }
		}

		/// <summary>
		/// Switches on/off the required field validator
		/// </summary>
		public bool IsRequiredField {
			get { return isRequiredField; }
			set { isRequiredField = value; }
		}

		public string CompareValidatorMessage {
			get { return this.compareValidator.ErrorMessage; }
			set { this.compareValidator.ErrorMessage = value; }
		}

		public string RangeValidatorMessage {
			get { return this.rangeValidator.ErrorMessage; }
			set { this.rangeValidator.ErrorMessage = value; }
		}

		public string RequiredValidatorMessage {
			get { return this.reqValidator.ErrorMessage; }
			set { this.reqValidator.ErrorMessage = value; }
		}

		public bool ShowUpperBlankLine {
			get { return showUpperBlankLine; }
			set { showUpperBlankLine = value; }
		}

		/// <summary>
		/// Rang + Req + Compare, skip Disabled Validators
		/// </summary>
		public void Validate()
		{
			// A disabled validator is forced valid so that a stale result from an earlier check
			// cannot fail the page.
			if (rangeValidator.Enabled) rangeValidator.Validate(); 
			else rangeValidator.IsValid = true;

			if (reqValidator.Enabled) reqValidator.Validate();
			else reqValidator.IsValid = true;

			if (compareValidator.Enabled) compareValidator.Validate();
			else compareValidator.IsValid = true;
		}

		public bool EnableValidate {
			get { return enableValidate; }
			set { enableValidate = value; }
		}

		/// <summary>
		/// Required + Compare + Range
		/// </summary>
		public bool IsValid {
			get {
				return
					(!compareValidator.Enabled || compareValidator.IsValid) &&
					(!reqValidator.Enabled || reqValidator.IsValid) &&
					(!rangeValidator.Enabled || rangeValidator.IsValid);
			}
		}
		#endregion PUBLIC PROPERTIES

		#region PROTECTED_METHODS
		protected static void RenderScriptReference(HtmlTextWriter output, string src)
		{
			// <script type="text/javascript" src="x.js"></script>
			output.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
			output.AddAttribute(HtmlTextWriterAttribute.Src, src);
			output.RenderBeginTag(HtmlTextWriterTag.Script);
			output.RenderEndTag();
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);

			// Child IDs are built from this control's ID, so each instance on a page needs its own
			// ID for its children to stay distinct.
			textBoxDate.ID = this.ID + "_textBoxDate";
			this.Controls.Add(textBoxDate);

			buttonPopup.ImageUrl = "images/icon-calendar.gif";
			buttonPopup.ID = this.ID + "_buttonPopup";
			this.Controls.Add(buttonPopup);

			// Range Validator
			rangeValidator.ID = this.ID + "_rval";
			rangeValidator.ControlToValidate = textBoxDate.ID;
			rangeValidator.Display = ValidatorDisplay.Dynamic;
			rangeValidator.Text = "*";
			rangeValidator.Type = ValidationDataType.Date;
			// The range bounds are written year first, the form RangeValidator accepts for Date
			// whatever the page culture.
			rangeValidator.MinimumValue = new DateTime(1900, 1, 1).ToString("yyyy/MM/dd");
			rangeValidator.MaximumValue = new DateTime(2100, 1, 1).ToString("yyyy/MM/dd");
			rangeValidator.EnableViewState = true;
			Page.Validators.Add(rangeValidator);
			this.Controls.Add(rangeValidator);
			
			// CompareValidator for Calebndar + Enable/Disable
			compareValidator.ID = this.ClientID + "_cval";
			compareValidator.ControlToValidate = textBoxDate.ID;
			compareValidator.Display = ValidatorDisplay.Dynamic;
			compareValidator.EnableClientScript = true;
			// Assigns the message to itself; it keeps whatever value CompareValidatorMessage
			// already held when OnInit runs.
			compareValidator.ErrorMessage = this.CompareValidatorMessage;
			compareValidator.Operator = ValidationCompareOperator.DataTypeCheck;
			compareValidator.Text = "*";
			compareValidator.Type = ValidationDataType.Date;
			compareValidator.EnableViewState = true;
			Page.Validators.Add(compareValidator);
			this.Controls.Add(compareValidator);

			// Required Field Validator - use the Manual IsRequiredField Property !
			reqValidator.ID = this.ID + "_rqval";
			reqValidator.ControlToValidate = textBoxDate.ID;
			reqValidator.Display = ValidatorDisplay.Dynamic;
			reqValidator.Text = "*";
			reqValidator.EnableViewState = true;
			Page.Validators.Add(reqValidator);
			this.Controls.Add(reqValidator);

			// Switch off the validation when the control is disabled 
			// or validation is not enabled
			if (! this.Enabled 
				|| ! this.EnableValidate) {
				this.reqValidator.Enabled = false;
				this.compareValidator.Enabled = false;
				this.rangeValidator.Enabled = false;
				this.reqValidator.IsValid = true;
				this.compareValidator.IsValid = true;
				this.rangeValidator.IsValid = true;
			} else {
				this.compareValidator.Enabled = true;
				this.rangeValidator.Enabled = true;
				if (this.IsRequiredField) 
					this.reqValidator.Enabled = true;
				else {
					this.reqValidator.Enabled = false;
					this.reqValidator.IsValid = true;
				}
			}

			// Marks the children as created so the framework does not call CreateChildControls and
			// build them a second time.
			base.ChildControlsCreated  = true;
			
		}
		
		/// <summary>
		/// Renders the calendar control
		/// </summary>
		/// <param name="output">The Html Writer that is used to render the HTML output</param>
		protected override void Render(HtmlTextWriter output)
		{
			// Передаване на параметри, Parameters Passing
			this.textBoxDate.ReadOnly = ReadOnly;
			// Writing Date back into the text box clears text that fails to parse when no
			// DateTimeFormat was assigned, so invalid text is not shown again.
			this.textBoxDate.Text = Date;
			this.textBoxDate.Width = Width;
			this.textBoxDate.Height = Height;
			this.textBoxDate.Enabled = Enabled;
			this.textBoxDate.CssClass = CssClass;
			this.buttonPopup.Visible = !ReadOnly && Enabled;

			// The core calendar script must load before the language files and the setup script,
			// which depend on it. The English file always loads first, and the user language file
			// after it can override its strings.
			RenderScriptReference(output, this.CalendarFilesPath + "/calendar.js");
			RenderScriptReference(output, this.ENLanguageFilePath);
			if (this.UserLanguage != "en")
				RenderScriptReference(output, this.UserLanguageFilePath);
			RenderScriptReference(output, this.CalendarFilesPath + "/calendar-setup.js");

			// Create an inline style for the calendar
			output.AddAttribute(HtmlTextWriterAttribute.Type, "text/css");
			output.RenderBeginTag(HtmlTextWriterTag.Style);
			output.Write("@import url( \"{0}\" );", this.CssFilePath);
			output.RenderEndTag();

			output.AddAttribute(HtmlTextWriterAttribute.Style, "font-family: arial;");
			// The outer element is a div, though its ID ends in "_Span".
			output.AddAttribute(HtmlTextWriterAttribute.Id, this.ID + "_Span");
			if (!Enabled)
				output.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled");

			// Render our main calendar table
			output.RenderBeginTag(HtmlTextWriterTag.Div); // enabled / disabled span tags
			output.AddAttribute(HtmlTextWriterAttribute.Border, "0");
			output.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
			output.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
			output.RenderBeginTag(HtmlTextWriterTag.Table);

			// TR FOR UPPER BLANK LINE
			if (ShowUpperBlankLine) {
				output.RenderBeginTag(HtmlTextWriterTag.Tr);
				output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2");
				output.RenderBeginTag(HtmlTextWriterTag.Td);
				output.Write("&nbsp;");
				output.RenderEndTag();
				output.RenderEndTag(); // tr
			}

			// TR FOR DATETIME TEXTBOX
			output.RenderBeginTag(HtmlTextWriterTag.Tr);
			output.AddAttribute(HtmlTextWriterAttribute.Valign, "center");
			output.AddAttribute(HtmlTextWriterAttribute.Style, "PADDING-LEFT: 0px");
			output.RenderBeginTag(HtmlTextWriterTag.Td);
			textBoxDate.RenderControl(output);
			// The validators are rendered next to the text box.
			compareValidator.RenderControl(output);
			reqValidator.RenderControl(output);
			rangeValidator.RenderControl(output);

			output.RenderEndTag(); // td
			output.AddAttribute(HtmlTextWriterAttribute.Valign, "top");
			output.RenderBeginTag(HtmlTextWriterTag.Td);
			buttonPopup.RenderControl(output);
			output.RenderEndTag();// td
			output.RenderEndTag();// tr

			// TR FOR TEXT BELOW DATETIME TEXTBOX
			output.RenderBeginTag(HtmlTextWriterTag.Tr);
			output.AddAttribute(HtmlTextWriterAttribute.Colspan, "2");
			output.AddAttribute(HtmlTextWriterAttribute.Align, "left");
			// This cell's ID must match the anchor passed to Calendar.setup below, which places
			// the pop-up against it.
			output.AddAttribute(HtmlTextWriterAttribute.Id, this.ClientID + "_Anchor");
			output.AddAttribute(HtmlTextWriterAttribute.Style, "color:gray;font-size:10px");
			output.RenderBeginTag(HtmlTextWriterTag.Td);
			output.Write(DateFormatDisplay);
			output.RenderEndTag(); //td
			output.RenderEndTag(); //tr

			// End our main calendar table
			output.RenderEndTag();
			output.RenderEndTag();

			// Render calendar initialization code
			output.AddAttribute(HtmlTextWriterAttribute.Type, "text/javascript");
			output.RenderBeginTag(HtmlTextWriterTag.Script);
			// Doubled braces write literal braces through string.Format. The format passed in must
			// match the text box format, or dates picked in the pop-up will not parse on the
			// server. firstDay passes the culture's FirstDayOfWeek as a number, with Sunday as 0.
			output.Write("Calendar.setup( {{ cache : true, inputField : \"{0}\", ifFormat : \"{1}\", button : \"{2}\", align : \"Br\", anchor : \"{3}\", firstDay : {4} }} )",
				/* inputField : */ textBoxDate.ClientID, 
				/* ifFormat : */ JSDateTimeFormat,
				/* button : */ buttonPopup.ClientID,
				/* anchor : */this.ClientID+"_Anchor",
				/* first DayOfWeek */ (int)DateTimeFormat.FirstDayOfWeek
				);

			output.RenderEndTag();
		}
		#endregion
	}
}
