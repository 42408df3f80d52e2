/*
 * Second page of a troubleshooting dialog: it shows the answer options for the symptom chosen on
 * the first page, read from App.TroubleMode, and the canned advice for whichever option is
 * checked. Load builds the radio buttons in code, and RB_CheckedChanged swaps the advice text and
 * toggles the Continue button. Continue runs aspnet_regiis with -i, waiting up to a minute. Back
 * returns to the first page, and Exit ends the application with App.result set to 0.
 */
namespace ZalteRex.DWizard
{
	using System;
	using System.Drawing;
	using System.Collections;
	using System.ComponentModel;
	using System.Windows.Forms;

	using ZalteRex.DWizard.Helpers;
	using ZalteRex.DWizard.Helpers.Database;
    using Microsoft.Win32;
    using System.IO;
 using System.Diagnostics;

	public class TroubleAnswer : System.Windows.Forms.Form
	{
		#region Answer messages
		/// <summary>
		/// RB_CheckedChanged picks one of these by radio button name and shows Continue only when
		/// the chosen text equals MSG_rbBlankBlank, so these strings must stay different from one
		/// another.
		/// </summary>
		private const string MSG_rbBlankBlank = "Most likely IIS is not configured to support ASP.NET. \r\nPlease click \"Continue\" to run \"aspnet_regiis.exe -i\" command that will resolve this issue. \r\nIf you are not sure if you should run this command, please contact your system administrator or ZalteRex .NET Support team at: \r\nsupport@helpdesk.example";
		private const string MSG_rbBlankProgressBar = "It is possible the required resource component is missing.\r\n To view the error details please open the 'web.config' file and set the parameter \"customErrors mode\" to \"Off\". 'web.config' file is in the ZalteRex .NET working folder - c:\\inetpub\\wwwroot\\zalterex, by default. \r\nThen please send to support@helpdesk.example the screenshot with the error details. ";
		private const string MSG_rbNoneOfAbove = "Please contact support at support@helpdesk.example";
		private const string MSG_rbErrorLicense = "The ZalteRex .NET license file is missing or corrupted.\r\n Please check if the \"EasyLicense.config\" file is in the ZalteRex .NET working folder - c:\\inetpub\\wwwroot\\zalterex, by default.\r\n Otherwise, contact support team at support@helpdesk.example is order to get the license. ";
		#endregion

		private System.Windows.Forms.Button buttonExit;
		private System.Windows.Forms.Button buttonBack;
		private System.Windows.Forms.Panel panelHeader;
		private PictureBox pbLogo;
		private System.Windows.Forms.Label labelHeader;
		private System.Windows.Forms.TextBox textBoxAnswer;
		private GroupBox groupBox;
		/// <summary>
		/// Hidden by the designer; shown only while the blank-page answer is selected.
		/// </summary>
		private Button buttonRunIIS;
		private System.ComponentModel.Container components = null;

		private enum ControlType { Label, Radiobutton, Textbox }; 

		public TroubleAnswer()
		{
			InitializeComponent();
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(TroubleAnswer));
			this.buttonExit = new System.Windows.Forms.Button();
			this.buttonBack = new System.Windows.Forms.Button();
			this.panelHeader = new System.Windows.Forms.Panel();
			this.pbLogo = new System.Windows.Forms.PictureBox();
			this.labelHeader = new System.Windows.Forms.Label();
			this.textBoxAnswer = new System.Windows.Forms.TextBox();
			this.groupBox = new System.Windows.Forms.GroupBox();
			this.buttonRunIIS = new System.Windows.Forms.Button();
			this.panelHeader.SuspendLayout();
			this.SuspendLayout();
			// 
			// buttonExit
			// 
			this.buttonExit.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonExit.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.buttonExit.Location = new System.Drawing.Point(512, 320);
			this.buttonExit.Name = "buttonExit";
			this.buttonExit.TabIndex = 0;
			this.buttonExit.Text = "Exit";
			this.buttonExit.Click += new System.EventHandler(this.ButtonExit_Click);
			// 
			// buttonBack
			// 
			this.buttonBack.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.buttonBack.Location = new System.Drawing.Point(424, 320);
			this.buttonBack.Name = "buttonBack";
			this.buttonBack.TabIndex = 1;
			this.buttonBack.Text = "< Back";
			this.buttonBack.Click += new System.EventHandler(this.ButtonBack_Click);
			// 
			// panelHeader
			// 
			this.panelHeader.BackColor = System.Drawing.Color.White;
			this.panelHeader.Controls.Add(this.pbLogo);
			this.panelHeader.Controls.Add(this.labelHeader);
			this.panelHeader.Dock = System.Windows.Forms.DockStyle.Top;
			this.panelHeader.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.panelHeader.Location = new System.Drawing.Point(0, 0);
			this.panelHeader.Name = "panelHeader";
			this.panelHeader.Size = new System.Drawing.Size(598, 64);
			this.panelHeader.TabIndex = 2;
			// 
			// pbLogo
			// 
			this.pbLogo.Image = (System.Drawing.Image)(resources.GetObject("pbLogo.Image"));
			this.pbLogo.Location = new System.Drawing.Point(496, 16);
			this.pbLogo.Name = "pbLogo";
			this.pbLogo.Size = new System.Drawing.Size(96, 41);
			this.pbLogo.TabIndex = 2;
			this.pbLogo.TabStop = false;
			// 
			// labelHeader
			// 
			this.labelHeader.AutoSize = true;
			this.labelHeader.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.labelHeader.Location = new System.Drawing.Point(24, 24);
			this.labelHeader.Name = "labelHeader";
			this.labelHeader.Size = new System.Drawing.Size(113, 20);
			this.labelHeader.TabIndex = 0;
			this.labelHeader.Text = "Trouble Answer";
			// 
			// textBoxAnswer
			// 
			this.textBoxAnswer.AutoSize = false;
			this.textBoxAnswer.BackColor = System.Drawing.SystemColors.HighlightText;
			this.textBoxAnswer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.textBoxAnswer.Location = new System.Drawing.Point(280, 80);
			this.textBoxAnswer.Multiline = true;
			this.textBoxAnswer.Name = "textBoxAnswer";
			this.textBoxAnswer.ReadOnly = true;
			this.textBoxAnswer.Size = new System.Drawing.Size(300, 225);
			this.textBoxAnswer.TabIndex = 0;
			this.textBoxAnswer.TabStop = false;
			this.textBoxAnswer.Text = "";
			// 
			// groupBox
			// 
			this.groupBox.Location = new System.Drawing.Point(16, 72);
			this.groupBox.Name = "groupBox";
			this.groupBox.Size = new System.Drawing.Size(248, 232);
			this.groupBox.TabIndex = 0;
			this.groupBox.TabStop = false;
			// 
			// buttonRunIIS
			// 
			this.buttonRunIIS.Location = new System.Drawing.Point(344, 320);
			this.buttonRunIIS.Name = "buttonRunIIS";
			this.buttonRunIIS.TabIndex = 0;
			this.buttonRunIIS.Text = "Continue";
			this.buttonRunIIS.Visible = false;
			this.buttonRunIIS.Click += new System.EventHandler(this.ButtonRunIIS_Click);
			// 
			// TroubleAnswer
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.buttonExit;
			this.ClientSize = new System.Drawing.Size(598, 348);
			this.ControlBox = false;
			this.Controls.Add(this.buttonRunIIS);
			this.Controls.Add(this.groupBox);
			this.Controls.Add(this.textBoxAnswer);
			this.Controls.Add(this.panelHeader);
			this.Controls.Add(this.buttonBack);
			this.Controls.Add(this.buttonExit);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MaximumSize = new System.Drawing.Size(604, 376);
			this.Name = "TroubleAnswer";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "ZalteRex .NET Troubleshooting Studio ";
			this.Load += new System.EventHandler(this.TroubleAnswer_Load);
			this.panelHeader.ResumeLayout(false);
			this.ResumeLayout(false);

		}


		#region Work with controls

		/// <summary>
		/// Builds the options for the current mode and stacks "None of the above" 8 pixels under
		/// the last one. In blank mode the options sit at Y 24 (height 24) and Y 56 (height 48), so
		/// None lands at 56+48+8 = 112 with tab index 3, and Back/Exit get 4/5. In error mode one
		/// option sits at Y 24 (height 48), None lands at 80 with tab 2, and Back/Exit get 3/4.
		/// </summary>
		private void TroubleAnswer_Load(object sender, System.EventArgs e)
		{
			Point controlPoint = new Point(0, 0);
			int tabIndex = 0;
			string txtAnswer;
			int tabIndexButtons = 0;


            if (App.TroubleMode == App.TroubleModeEnum.Blank)
            { 
			RadioButton rbBlankBlank = new RadioButton();
			rbBlankBlank.Name = "rbBlankBlank";
			rbBlankBlank.Text = "Blank page";
            rbBlankBlank.Location = new Point(16, 24);
            // The option is checked before its handler is attached, so CheckedChanged does not run
            // here; the Continue button and the answer text are set by hand instead.
            rbBlankBlank.Checked = true;
            buttonRunIIS.Visible = true;
            rbBlankBlank.Font = new Font("Microsoft Sans Serif", 8.25F);
			rbBlankBlank.Size = new Size(216, 24);
			rbBlankBlank.TabIndex = 1;
			rbBlankBlank.TabStop = true;
			groupBox.Controls.Add(rbBlankBlank);
			rbBlankBlank.CheckedChanged += new EventHandler(RB_CheckedChanged);
			// 
			// Blank page, but progress indicator is changing
			// 
			RadioButton rbBlankProgressBar = new RadioButton();
			rbBlankProgressBar.Name = "rbBlankProgressBar";
			rbBlankProgressBar.Text = "Blank page, but progress indicator is changing";
			rbBlankProgressBar.Location = new Point(16, rbBlankBlank.Location.Y + rbBlankBlank.Height + 8);
			rbBlankProgressBar.Font = new Font("Microsoft Sans Serif", 8.25F);
			rbBlankProgressBar.Size = new Size(216, 48);
			rbBlankProgressBar.TabIndex = 2;
			rbBlankProgressBar.TabStop = true;
			groupBox.Controls.Add(rbBlankProgressBar);
			rbBlankProgressBar.CheckedChanged += new EventHandler(RB_CheckedChanged);
            
            controlPoint.Y = rbBlankProgressBar.Height + rbBlankProgressBar.Location.Y + 8;
			tabIndex = 3;
			txtAnswer = MSG_rbBlankBlank;
			tabIndexButtons = 4;
            }
            else
            {
                // 
                // Error license
                // 
                RadioButton rbErrorLicense = new RadioButton();
                rbErrorLicense.Name = "rbErrorLicense";
                rbErrorLicense.Text = "Error page about invalid license file";
                // Checked before the handler is attached, like the blank option; with this default
                // Continue stays hidden.
                rbErrorLicense.Checked = true;
                rbErrorLicense.Location = new Point(16, 24);
                rbErrorLicense.Font = new Font("Microsoft Sans Serif", 8.25F);
                rbErrorLicense.Size = new Size(216, 48);
                rbErrorLicense.TabIndex = 1;
                rbErrorLicense.TabStop = true;
                groupBox.Controls.Add(rbErrorLicense);
                rbErrorLicense.CheckedChanged += new EventHandler(RB_CheckedChanged);

                tabIndex = 2;
                controlPoint.Y = rbErrorLicense.Location.Y + rbErrorLicense.Height + 8;

                txtAnswer = MSG_rbErrorLicense;
                tabIndexButtons = 3;
            }
			// 
			// None of above
			// 
			controlPoint.X = 16;
			RadioButton rbNone = new RadioButton();
			rbNone.Name = "rbNone";
			rbNone.Text = "None of the above";
			rbNone.Location = controlPoint;
			rbNone.Font = new Font("Microsoft Sans Serif", 8.25F);
			rbNone.Size = new Size(216, 24);
			rbNone.TabIndex = tabIndex;
			rbNone.TabStop = true;
			groupBox.Controls.Add(rbNone);
			rbNone.CheckedChanged += new EventHandler(RB_CheckedChanged);

			// 
			// textBoxAnswer
			// 
			textBoxAnswer.Text = txtAnswer;
			
			// 
			// Back button
			// 
			buttonBack.TabIndex = tabIndexButtons;

			// 
			// Exit button
			//
			buttonExit.TabIndex = tabIndexButtons + 1;
        }

		/// <summary>
		/// Shared by all option buttons. It fires for the button losing the check as well as the
		/// one gaining it, so only the checked sender updates the text; a name not in the switch
		/// gives an empty answer and hides Continue.
		/// </summary>
		private void RB_CheckedChanged(object sender, System.EventArgs e)
		{  
			string currentValue = "";
			string controlName = ((RadioButton)sender).Name;

			if (((RadioButton)sender).Checked)
			{
				switch (controlName)
				{
					case "rbBlankBlank":
						currentValue = MSG_rbBlankBlank;
						break;
					case "rbBlankProgressBar":
						currentValue = MSG_rbBlankProgressBar;
						break;
					case "rbErrorLicense":
						currentValue = MSG_rbErrorLicense;
						break;
					case "rbNone":
						currentValue = MSG_rbNoneOfAbove;
						break;
				}

				textBoxAnswer.Text = currentValue;

                if (currentValue == MSG_rbBlankBlank)
                {
                    buttonRunIIS.Visible = true;
                } 
                else 
                {
                    buttonRunIIS.Visible = false;
                }
			}
		}
		#endregion

		private int AddControl(ControlType type, string name, string text, Point startLocation, Hashtable additionalData)
		{

			return -1;
		}

		private void ButtonBack_Click(object sender, System.EventArgs e)
		{
			// The first page is built anew, and its Load restores the symptom from
			// App.TroubleMode.
			Close();
			TroubleshootingStudio frm = new TroubleshootingStudio();
			frm.Show();
		}

		private void ButtonExit_Click(object sender, System.EventArgs e)
		{	
			// Exit sets the shared App.result to 0 before ending the application's message loop.
			App.result = 0;
			Application.Exit();
		}

    private void ButtonRunIIS_Click(object sender, EventArgs e)
    {
      try
      {
        // An empty machine name opens the local machine's HKLM hive.
        RegistryKey regKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
        RegistryKey iisRegKey = null;

        string keyName = @"SOFTWARE\Microsoft\.NETFramework\";
        iisRegKey = regKey.OpenSubKey(keyName);

        // The tool path is the framework's InstallRoot value plus a fixed version folder; a
        // missing key or value throws here and ends in the failure message below.
        string aspnet_regiis = Path.Combine(iisRegKey.GetValue("InstallRoot").ToString(), @"v2.0.50727\aspnet_regiis.exe");

        if (!File.Exists(aspnet_regiis))
        {
          aspnet_regiis = Path.Combine(iisRegKey.GetValue("InstallRoot").ToString(), @"v2.0.50727\aspnet_regiis.exe");

          if (!File.Exists(aspnet_regiis))
          {
            MessageBox.Show(String.Format("File \"aspnet_regiis.exe\" is not found"), "", MessageBoxButtons.OK, MessageBoxIcon.Error);
            return;
          }
        }

        // Runs the tool with -i without a visible window.
        Process proc = Process.Start(new ProcessStartInfo(aspnet_regiis, " -i ") { CreateNoWindow = true, WindowStyle = ProcessWindowStyle.Hidden });

        // Waits at most 60,000 ms. Exit code 0 reports success and any other code reports failure,
        // while a run still going after that shows no message at all.
        if(proc.WaitForExit(60*1000))
        {
          if(proc.ExitCode != 0)
            MessageBox.Show(".NET hasn't been installed successfully", "", MessageBoxButtons.OK, MessageBoxIcon.Error);
          else
            MessageBox.Show(".NET has been installed successfully", "", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
      }
      catch(Exception)
      {
        // Any exception, whether from the registry lookup, the file check or starting the process,
        // shows the same failure message as a non-zero exit code.
        MessageBox.Show(".NET hasn't been installed successfully", "", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }

 	}
}
