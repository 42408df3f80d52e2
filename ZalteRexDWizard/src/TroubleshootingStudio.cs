/*
 * First page of the troubleshooting dialog: the user picks whether the site shows a blank page or
 * an error page and sees a matching screenshot loaded from embedded resources. The choice is
 * stored in App.TroubleMode for TroubleAnswer to read. Load restores the last choice, and Next
 * closes this form and opens TroubleAnswer.
 */
namespace ZalteRex.DWizard
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Drawing.Imaging;
	using System.IO;
	using System.Windows.Forms;

	using System.Resources;

	using ZalteRex.DWizard.Helpers.Database;
	using ZalteRex.DWizard.Helpers;


	public class TroubleshootingStudio : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button buttonNext;
		private System.Windows.Forms.Button buttonExit;
		private System.Windows.Forms.RadioButton rbBlankPage;
		private System.Windows.Forms.RadioButton rbErrorPage;
		private System.Windows.Forms.PictureBox picPage;
		private System.Windows.Forms.GroupBox groupBox;
		private System.Windows.Forms.Panel panelHeader;
		private System.Windows.Forms.Label labelHeader;
		private PictureBox pbLogo;
		private System.ComponentModel.Container components = null;

		public TroubleshootingStudio()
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
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(TroubleshootingStudio));
            this.buttonNext = new System.Windows.Forms.Button();
            this.buttonExit = new System.Windows.Forms.Button();
            this.rbBlankPage = new System.Windows.Forms.RadioButton();
            this.rbErrorPage = new System.Windows.Forms.RadioButton();
            this.picPage = new System.Windows.Forms.PictureBox();
            this.groupBox = new System.Windows.Forms.GroupBox();
            this.panelHeader = new System.Windows.Forms.Panel();
            this.pbLogo = new System.Windows.Forms.PictureBox();
            this.labelHeader = new System.Windows.Forms.Label();
            this.groupBox.SuspendLayout();
            this.panelHeader.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonNext
            // 
            this.buttonNext.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.buttonNext.Location = new System.Drawing.Point(424, 320);
            this.buttonNext.Name = "buttonNext";
            this.buttonNext.TabIndex = 4;
            this.buttonNext.Text = "Next >";
            this.buttonNext.Click += new System.EventHandler(this.ButtonNext_Click);
            // 
            // buttonExit
            // 
            this.buttonExit.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonExit.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.buttonExit.Location = new System.Drawing.Point(512, 320);
            this.buttonExit.Name = "buttonExit";
            this.buttonExit.TabIndex = 5;
            this.buttonExit.Text = "Exit";
            this.buttonExit.Click += new System.EventHandler(this.ButtonExit_Click);
            this.buttonExit.BackgroundImageChanged += new System.EventHandler(this.ButtonExit_Click);
            // 
            // rbBlankPage
            // 
            this.rbBlankPage.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rbBlankPage.Location = new System.Drawing.Point(16, 24);
            this.rbBlankPage.Name = "rbBlankPage";
            this.rbBlankPage.Size = new System.Drawing.Size(192, 24);
            this.rbBlankPage.TabIndex = 2;
            this.rbBlankPage.Text = "Blank page";
            this.rbBlankPage.CheckedChanged += new System.EventHandler(this.BlankPage_CheckedChanged);
            // 
            // rbErrorPage
            // 
            this.rbErrorPage.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rbErrorPage.Location = new System.Drawing.Point(16, 56);
            this.rbErrorPage.Name = "rbErrorPage";
            this.rbErrorPage.Size = new System.Drawing.Size(192, 24);
            this.rbErrorPage.TabIndex = 3;
            this.rbErrorPage.Text = "Error page";
            this.rbErrorPage.CheckedChanged += new System.EventHandler(this.ErrorPage_CheckedChanged);
            // 
            // picPage
            // 
            this.picPage.Location = new System.Drawing.Point(280, 80);
            this.picPage.Name = "picPage";
            this.picPage.Size = new System.Drawing.Size(300, 225);
            this.picPage.TabIndex = 6;
            this.picPage.TabStop = false;
            // 
            // groupBox
            // 
            this.groupBox.Controls.Add(this.rbBlankPage);
            this.groupBox.Controls.Add(this.rbErrorPage);
            this.groupBox.Location = new System.Drawing.Point(16, 72);
            this.groupBox.Name = "groupBox";
            this.groupBox.Size = new System.Drawing.Size(248, 232);
            this.groupBox.TabIndex = 0;
            this.groupBox.TabStop = false;
            // 
            // panelHeader
            // 
            this.panelHeader.BackColor = System.Drawing.Color.White;
            this.panelHeader.Controls.Add(this.pbLogo);
            this.panelHeader.Controls.Add(this.labelHeader);
            this.panelHeader.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelHeader.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.panelHeader.Location = new System.Drawing.Point(0, 0);
            this.panelHeader.Name = "panelHeader";
            this.panelHeader.Size = new System.Drawing.Size(598, 64);
            this.panelHeader.TabIndex = 7;
            // 
            // pbLogo
            // 
            this.pbLogo.Image = ((System.Drawing.Image)(resources.GetObject("pbLogo.Image")));
            this.pbLogo.Location = new System.Drawing.Point(496, 16);
            this.pbLogo.Name = "pbLogo";
            this.pbLogo.Size = new System.Drawing.Size(89, 38);
            this.pbLogo.TabIndex = 3;
            this.pbLogo.TabStop = false;
            // 
            // labelHeader
            // 
            this.labelHeader.AutoSize = true;
            this.labelHeader.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.labelHeader.Location = new System.Drawing.Point(24, 24);
            this.labelHeader.Name = "labelHeader";
            this.labelHeader.Size = new System.Drawing.Size(342, 20);
            this.labelHeader.TabIndex = 0;
            this.labelHeader.Text = "Select the option that best describes your screen";
            // 
            // TroubleshootingStudio
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.buttonExit;
            this.ClientSize = new System.Drawing.Size(598, 348);
            this.ControlBox = false;
            this.Controls.Add(this.panelHeader);
            this.Controls.Add(this.groupBox);
            this.Controls.Add(this.picPage);
            this.Controls.Add(this.buttonExit);
            this.Controls.Add(this.buttonNext);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(604, 376);
            this.Name = "TroubleshootingStudio";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ZalteRex .NET Troubleshooting Studio ";
            this.Load += new System.EventHandler(this.TroubleshootingStudio_Load);
            this.groupBox.ResumeLayout(false);
            this.panelHeader.ResumeLayout(false);
            this.ResumeLayout(false);

		}

		/// <summary>
		/// Also runs when Load sets Checked, so the mode and image are set there as well; the event
		/// from the button losing the check is ignored by the Checked test.
		/// </summary>
		private void BlankPage_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbBlankPage.Checked)
			{
				LoadImage("BlankPage.png");
                App.TroubleMode = App.TroubleModeEnum.Blank;
			}
 		}

		private void ErrorPage_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbErrorPage.Checked)
			{
				LoadImage("ErrorPage.png");
                App.TroubleMode = App.TroubleModeEnum.Error;
			}
		}

		private void ButtonNext_Click(object sender, System.EventArgs e)
		{
			Close();
			TroubleAnswer frm = new TroubleAnswer();
			frm.Show();
		}
		
		private void ButtonExit_Click(object sender, System.EventArgs e)
		{
			App.result = 0;
			Application.Exit();
		}

		private void TroubleshootingStudio_Load(object sender, System.EventArgs e)
		{
			if (App.TroubleMode == App.TroubleModeEnum.Blank)
			{
				rbBlankPage.Checked = true;
				LoadImage("BlankPage.png");
			}
			else
			{
				rbErrorPage.Checked = true;
				LoadImage("ErrorPage.png");
			}
		}

		/// <summary>
		/// Reads an embedded resource named by a fixed prefix plus the file name, e.g.
		/// "BlankPage.png" gives ZalteRex.DWizard.TroubleshootingStudio.Images.BlankPage.png,
		/// converts it with StyleHelper and then closes the stream.
		/// </summary>
		private void LoadImage(string imageName)
		{
			Stream imageStream = this.GetType().Assembly.GetManifestResourceStream(string.Format("ZalteRex.DWizard.TroubleshootingStudio.Images.{0}",
				imageName));

			picPage.Image = StyleHelper.BitmapToAlphaBitmap(new Bitmap(imageStream));
			imageStream.Close();
		}
	}
}
