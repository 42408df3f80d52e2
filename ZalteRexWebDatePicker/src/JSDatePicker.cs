/*
 * An ASP.NET web control for entering a date: a text box with range, data-type and optional
 * required validators, a calendar icon and an inline script that builds a client-side JSDatePicker
 * object. OnInit registers one culture-specific script block per page and creates the text box, so
 * Render, IsEmpty and the Date setter depend on OnInit having run first. Render writes the wrapper
 * markup, sets up and renders each validator, and emits the per-instance script. Validate sets up
 * the same validators on the server and runs them, and IsValid combines their results. On
 * postback, OnLoad raises SelectedDateChanged when this control is the event target.
 */
using System;
using System.Web;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.Design;


namespace ZalteRex.Web.DatePicker  
{
	[DefaultProperty("Date"),ToolboxData("<{0}:JSDatePicker runat=server></{0}:JSDatePicker>")]
	public class JSDatePicker : WebControl 
	{
		/// <summary>
		/// Holds the shared script block, and is set only when this instance is the one that
		/// registers it.
		/// </summary>
		private string script;
		private System.Web.UI.WebControls.RangeValidator rval=new System.Web.UI.WebControls.RangeValidator();
		private System.Web.UI.WebControls.CompareValidator cval=new System.Web.UI.WebControls.CompareValidator();
		private System.Web.UI.WebControls.RequiredFieldValidator reqVal=new System.Web.UI.WebControls.RequiredFieldValidator();


		/// <summary>
		/// Created in OnInit and null before it; IsEmpty dereferences it without a check.
		/// </summary>
		System.Web.UI.WebControls.TextBox edit;



		public bool IsEmpty {
			get{
				// Whitespace-only text counts as empty.
				return (edit.Text.Trim()=="");
			}
		}

        bool _postBack = false;
        [Category("Behavior"),DefaultValue(-1),Bindable(true)]
        public bool PostBackOnChange
        {
            get
            {
                return _postBack;
            }
            set
            {
                _postBack = value;
            }
        }


		bool _readonly = false;
		[Bindable(true),Category("Appearance"),DefaultValue(false)]

		public bool ReadOnly
		{
			get
			{
				return _readonly;
			}
			set
			{
				_readonly = value;
			}
		}


		[Bindable(true),Category("Appearance"),DefaultValue(-1)]

		public string Date
		{
			// Parses the trimmed text only to check it, then returns the text rather than the
			// parsed value; for example " 3/4/2020 " gives "3/4/2020", while "abc" or "" throw
			// inside Parse and give "". Before OnInit it returns "".
			get
			{
				try
				{
					if(edit!=null)
					{
						System.DateTime tmp;
						string dt=this.edit.Text.Trim();
						tmp = System.DateTime.Parse(dt);
						return dt;
					}

					return "";
				}
				catch (FormatException)
				{
					return "";
				}
				catch (System.ArgumentOutOfRangeException)
				{
					return "";
				}
			}
			set
			{
				// Before OnInit there is no text box, so the assignment is dropped.
				if(edit!=null)
				this.edit.Text=value.ToString();
			}
		}

		[Bindable(true),Category("Appearance"),DefaultValue("Incorrect date format")]

		public string CompareValidatorMessage
		{
			get{return this.cval.ErrorMessage;}
			set{this.cval.ErrorMessage=value;}
		}


		[Bindable(true),Category("Appearance"),DefaultValue("Date is a required field")]

		public string RequiredValidatorMessage
		{
			get{return this.reqVal.ErrorMessage;}
			set{this.reqVal.ErrorMessage=value;}
		}


		bool _IsRequiredField=false;
		[Bindable(true),Category("Appearance"),DefaultValue(false)]

		public bool IsRequiredField
		{
			get
			{
				return _IsRequiredField;
			}
			set
			{
				_IsRequiredField = value;
			}
		}


		bool _showUpperBlankLine = true;
		[Bindable(true),Category("Appearance"),DefaultValue(true)]
		
		public bool ShowUpperBlankLine
		{
			get
			{
				return _showUpperBlankLine;
			}
			set
			{
				_showUpperBlankLine = value;
			}
		}




		[Bindable(true),Category("Appearance"),DefaultValue("Date is out of range")]
		
		public string RangeValidatorMessage
		{
			get{return this.rval.ErrorMessage;}
			set{this.rval.ErrorMessage=value;}
		}

		public bool IsValid
		{
			// A validator that was never run keeps its default IsValid of true, so reqVal does not
			// fail when IsRequiredField is off.
			get{return (this.rval.IsValid&&this.cval.IsValid&&this.reqVal.IsValid);}
		}

		/// <summary>
		/// Repeats the validator setup from Render, then runs each validator on the server so that
		/// IsValid reflects the posted text.
		/// </summary>
		public void Validate()
		{

			///Range validator
			rval.ID=this.ClientID+"rval";

			rval.ControlToValidate=this.edit.ID;
			rval.Display=ValidatorDisplay.Dynamic;
			rval.EnableClientScript=true;
			rval.ErrorMessage=RangeValidatorMessage;
			rval.Text="*";
			rval.Type =ValidationDataType.Date;
			// The bounds are formatted with the current culture's short date pattern ("1/1/1900"
			// in en-US), matching the culture the Date and range validators use.
			rval.MinimumValue =new DateTime(1900,1,1).ToString("d");
			rval.MaximumValue =new DateTime(2100,1,1).ToString("d");

			///Compare Validator
			cval.ID=this.ClientID+"cval";
			cval.ControlToValidate=this.edit.ID;
			cval.Display=ValidatorDisplay.Dynamic;
			cval.EnableClientScript=true;
			cval.ErrorMessage=CompareValidatorMessage ;
			cval.Operator=ValidationCompareOperator.DataTypeCheck;
			cval.Text="*";
			cval.Type = ValidationDataType.Date;

			// The validators join the control tree before Validate runs, so they can resolve
			// ControlToValidate to the text box.
			Controls.Add(rval);
			Controls.Add(cval);
			rval.Validate();
			cval.Validate();

			//if need required field validator
			if(this.IsRequiredField)
			{
				reqVal.ID=this.ClientID+"reqval";
				reqVal.ControlToValidate=this.edit.ID;
				reqVal.Display=ValidatorDisplay.Dynamic;
				reqVal.EnableClientScript=true;
				reqVal.ErrorMessage=RequiredValidatorMessage;
				reqVal.Text="*";
				reqVal.EnableViewState=true;
				Controls.Add(reqVal);
				reqVal.Validate();
			}
		}


		/// <summary>
		/// Replaces the default WebControl rendering: every child is rendered by hand inside one
		/// table cell.
		/// </summary>
		protected override void Render(HtmlTextWriter output) 
		{
			string disable="";
			if (!Enabled) 
				disable=" disabled=\"disabled\"; ";

			// The div id ClientID+"Span" is what the inline script looks up and passes to the
			// picker.
			output.Write("<div id=\""+this.ClientID+"Span\" style=\""+this.Style.Value+"\""+disable+" >");
			// With ShowUpperBlankLine, an extra first row holding only a non-breaking space is
			// written above the input row.
			if(_showUpperBlankLine)
				output.Write("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\"><tr>&nbsp;</tr>"+
					"<tr><td valign='center' style='PADDING-LEFT: 0px'>");
			else
				output.Write("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\"><tr>"+
					"<td valign='center' style='PADDING-LEFT: 0px'>");

			// CssClass is copied on each render, so the latest value reaches the text box.
			edit.CssClass = CssClass;
			edit.EnableViewState = true;
			// register the control
			Controls.Add(edit);
			// render it
			edit.RenderControl(output);
						///Range validator 
			rval.ID=this.ClientID+"rval";

			rval.ControlToValidate=this.edit.ID;
			rval.Display=ValidatorDisplay.Dynamic;
			rval.EnableClientScript=true;
			rval.ErrorMessage=RangeValidatorMessage;
			rval.Text="*";
			rval.Type =ValidationDataType.Date;
			rval.MinimumValue =new DateTime(1900,1,1).ToString("d");
			rval.MaximumValue =new DateTime(2100,1,1).ToString("d");
			rval.EnableViewState = true;
			Controls.Add(rval);
			rval.RenderControl(output); 

			///Compare validator 
			cval.ID=this.ClientID+"cval";
			cval.ControlToValidate=this.edit.ID;
			cval.Display=ValidatorDisplay.Dynamic;
			cval.EnableClientScript=true;
			cval.ErrorMessage=CompareValidatorMessage ;
			cval.Operator=ValidationCompareOperator.DataTypeCheck;
			cval.Text="*";
			cval.Type = ValidationDataType.Date;
			cval.EnableViewState = true;
			Controls.Add(cval);
			cval.RenderControl(output); 


			//if need required field validator
			if(this.IsRequiredField)
			{
				reqVal.ID=this.ClientID+"reqVal";
				reqVal.ControlToValidate=this.edit.ID;
				reqVal.Display=ValidatorDisplay.Dynamic;
				reqVal.EnableClientScript=true;
				reqVal.ErrorMessage=RequiredValidatorMessage;
				reqVal.Text="*";
				reqVal.EnableViewState = true;
				Controls.Add(reqVal);
				reqVal.RenderControl(output);
			}
			output.Write("</td><td valign='top'>");
			// The icon calls SwitchVis on the global variable ClientID+"Picker", which the script
			// emitted below defines.
			output.Write("<img src=\"images/icon-calendar.gif\"  align=\"absBottom\" border=\"0\" onClick=\""+this.ClientID+"Picker.SwitchVis();\"/>");
			output.Write("</td></tr>");
			// A format hint shows the lowercased short date pattern, for example "M/d/yyyy"
			// becomes "m/d/yyyy".
			output.Write("<tr><td id=\""+this.ClientID+"Anchor\" style=\"color:gray;font-size:10px\">"+System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern.ToLower()+"</td></tr></table>");

			// A template with [ClientID] and [EditID] placeholders. The picker receives the
			// current Date ("" when the text is not a valid date) and UniqueID. The page globals
			// to and ed are reassigned by each instance.
			string cmdClick="\r\n\t\t\t\t\t<script language=\"JavaScript\" type=\"text/javascript\" src=\"/aspnet_client/system_web/1_1_4322/WebUIValidation.js\"></script>\r\n\t\t\t\t\t<script language=\"JavaScript\" type=\"text/javascript\">\r\n\t\t\t\t\t\tvar to=document.getElementById(\"[ClientID]Span\");\r\n\t\t\t\t\t\tvar ed=document.getElementById(\"[EditID]\");\r\n\t\t\t\t\t\tvar [ClientID]Picker;\r\n\t\t\t\t\t\t[ClientID]Picker = new JSDatePicker(ed,to,\"" 
				+Date+"\", \""
				
				+this.UniqueID
				
				+"\"); \r\n\t\t\t\t\t\t/*ed.value=[ClientID]Picker.getDateStr();*/\r\n\t\t\t\t\t</script>";	


			// The text box's client id is its UniqueID with ':' replaced by '_', for example
			// "f:dpEd" becomes "f_dpEd".
			cmdClick=cmdClick.Replace("[ClientID]",this.ClientID).Replace("[EditID]",edit.UniqueID.Replace(":","_"));

			output.Write(cmdClick);


			output.Write("</div>");

		}


		/// <summary>
		/// Propagates the setting to the text box once it exists and to all three validators;
		/// OnInit copies Enabled for values set earlier.
		/// </summary>
		public override bool Enabled 
		{ 
			get { return base.Enabled; } 
			set 
			{ 
				base.Enabled = value; 
				if (this.edit != null)
					this.edit.Enabled = value; 
				this.rval.Enabled = value;
				this.cval.Enabled = value;
				this.reqVal.Enabled = value;
			} 
		} 

		protected override void OnInit(EventArgs e) 
		{
			// Keyed by a fixed name, so only the first picker on a page builds the block, and its
			// culture and PostBackOnChange apply to every picker.
			if (!Page.IsClientScriptBlockRegistered("JSDatePicker")) 
			{
			System.Text.StringBuilder sbscript = new System.Text.StringBuilder(); 

			sbscript.Append("<script language=\"JavaScript\" type=\"text/javascript\">"); 
			//month 

				System.Globalization.DateTimeFormatInfo dtinfo = 
				System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat; 

			sbscript.Append("var MonthNames=["); 
			int m=dtinfo.MonthNames.GetLowerBound(0); 

			// MonthNames has 13 entries (the last is empty for 12-month calendars). The loop
			// writes indices 0 to 10 with commas, and index 11 closes the array, giving 12 names.
			for (; m<dtinfo.MonthNames.GetUpperBound(0)-1; m++) 
				sbscript.Append("\""+dtinfo.MonthNames[m]+"\","); 

			sbscript.Append("\""+dtinfo.MonthNames[m]+"\"];\n"); 
			//days 
			sbscript.Append("var DayNames=["); 
			int d=dtinfo.AbbreviatedDayNames.GetLowerBound(0); 

			// AbbreviatedDayNames has 7 entries starting with Sunday: indices 0 to 5 are written
			// with commas, and index 6 closes the array.
			for (; d < dtinfo.AbbreviatedDayNames.GetUpperBound(0) ; d++) 
				sbscript.Append("\""+dtinfo.AbbreviatedDayNames[d]+"\","); 

			sbscript.Append("\""+dtinfo.AbbreviatedDayNames[d]+"\"];\n"); 

			//format 
			string dateformat=dtinfo.ShortDatePattern.ToLower(); 

			// Reduces the lowercased pattern to single letters, for example "dd.mm.yyyy" becomes
			// "d.m.y" and "m/d/yyyy" becomes "m/d/y".
			dateformat=dateformat.Replace("dd","d"); 
			dateformat=dateformat.Replace("mm","m"); 
			dateformat=dateformat.Replace("yyyy","y"); 
			dateformat=dateformat.Replace("yy","y"); 
			dateformat=dateformat.Replace("yy","y"); 

			sbscript.Append("var sDateFormat=\""+dateformat+"\";\n"); 
		
			//first day of week 
			int fdow = (int) dtinfo.FirstDayOfWeek; 

			// DayOfWeek values: Sunday is 0 and Monday is 1.
			sbscript.Append("var FirstWeekDay="+fdow+";\n"); 

			//call the post back 

			if (PostBackOnChange) 
				sbscript.Append("\nfunction jsPostBackCall(uid) {__doPostBack(uid, 'SelectedDateChanged');}");
			else

				sbscript.Append("\nfunction jsPostBackCall(uid) {}");

			// jsPostBackCall posts back with argument 'SelectedDateChanged' only when
			// PostBackOnChange was set; otherwise it does nothing.
			sbscript.Append("</script>"); 
			this.script=sbscript.ToString();

				// Registered before base.OnInit runs and before the text box exists.
				Page.RegisterClientScriptBlock("JSDatePicker", script);
			}




			// call the Base OnInit
			base.OnInit(e);

			//initiate TextBox
			{
				// ReadOnly, Enabled, Width and Height are copied once here, and only Enabled is
				// propagated again later. The ID ClientID+"Ed" is what the validators target.
				edit = new TextBox();
				edit.ReadOnly=ReadOnly;
				edit.Enabled=Enabled;
				this.edit.Width = this.Width;
				this.edit.Height = this.Height;
				this.edit.ID = this.ClientID+"Ed";
				edit.EnableViewState = true;
				Controls.Add(edit);
			}
			

		}


		public event EventHandler SelectedDateChanged;

		protected virtual void OnSelectedDateChanged() 
		{ 
			if (SelectedDateChanged != null) 
				SelectedDateChanged(this, new EventArgs()); 
		}


		private void edit_TextChanged(object sender, EventArgs e)
		{
			OnSelectedDateChanged();
		}


		protected override void OnLoad(EventArgs e) 
		{ 
			base.OnLoad(e); 
			// The non-short-circuit & evaluates both sides; the event fires only when the posted
			// event target equals UniqueID, which the inline script hands to the picker, and
			// PostBackOnChange is set.
			if ((Page.Request["__EVENTTARGET"] == UniqueID & PostBackOnChange )) 
			{ 
				OnSelectedDateChanged();            
			} 
		} 
		protected override bool OnBubbleEvent(object source, EventArgs args) 
		{ 
			return base.OnBubbleEvent(source, args); 
		} 
	}



}
