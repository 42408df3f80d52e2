/*
 * Runs a setup wizard whose Next and Back handlers cancel the page control's own one-page move and
 * instead set SelectedIndex from a per-mode step table, indexed by currentStep. Next on page 0
 * picks that table and stores the mode in the shared Selection singleton. Later Next clicks copy
 * and check the SQL settings, confirm the virtual folder, and validate the notification and
 * attachment controls before advancing. Each check writes allowFinish, and SelectionChanged copies
 * that flag onto the Finish button at every page change. Finish runs the install through a
 * progress form only on the last page; on any earlier page it shows the summary page.
 */
#region using... directives

using System;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.ServiceProcess;
using System.Data.SqlClient;
using System.Windows.Forms;

using Crownwood.Magic.Controls;

using ZalteRex.DWizard.Controls;
using ZalteRex.DWizard.Database;

#endregion

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Setup wizard form. Page order is fixed by the designer, and Next and Back pick the next page
	/// through the step table for the chosen database mode.
	/// </summary>
	public class Wizard : Form
	{
		
		private const string MSG_VDIR_NOT_CREATED = "You must specify virtual folder for ZalteRex .NET before continuing";
		private const string MSG_EXISTING_VDIR    = "Are you sure you want to install ZalteRex to selected virtual directory? The directory will be recreated and its current settings will be lost";
		private const string MSG_EXIT       = "You have chosen to abort the installation procedure. ZalteRex .NET will not be installed on your machine. Would you like to proceed and exit the Deployment Wizard?";
		private const string MSG_NO_SQLDMO  = "Microsoft SQL Server installation is disabled because the SQL management library (SQL-DMO) is not installed";
		private const string MSG_PRE_SP2    = "Microsoft SQL Server installation is disabled because SQL Server service pack 2 or later is not installed";
		private const string MSG_ALREADY_UPGRADED = "The selected database is already a valid current version database. Please use the 'Clean installation' mode on the previous page and check 'Use existing database' checkbox";
		/// <summary>
		/// CheckDBVersion fills the {0} placeholder with the name of the detected starting version,
		/// using string.Format.
		/// </summary>
		private const string MSG_INVALID_DATABASE_UPGRADING = "The database selected has '{0}' version that can not be upgraded using this installer";
		private const string MSG_INVALID_DATABASE_EXISTING = "The database selected is not a valid current version database";

		/// <summary>
		/// Holds seven pages in designer order, so index 0 is the method page and index 6 is the
		/// finish page. Finish detects the last page by comparing against WizardPages.Count - 1.
		/// </summary>
		private Crownwood.Magic.Controls.WizardControl wizardCtrl;
		private Crownwood.Magic.Controls.WizardPage dbInstallMethodPage;
		/// <summary>
		/// These three radio buttons are read only by Next on page 0. cleanInstallSelected starts
		/// checked. If neither demo nor clean is checked, the upgrade table is used.
		/// </summary>
		private System.Windows.Forms.RadioButton demoInstallSelected;
		private System.Windows.Forms.RadioButton cleanInstallSelected;
		private System.Windows.Forms.RadioButton upgradeSelected;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label7;
		private Crownwood.Magic.Controls.WizardPage iisInstall;
		private Crownwood.Magic.Controls.WizardPage notifPage;
		private Crownwood.Magic.Controls.WizardPage attachPage;
		private ZalteRex.DWizard.Controls.IISControl iisControl1;
		private ZalteRex.DWizard.Controls.AttachControl attachControl1;
		private Crownwood.Magic.Controls.WizardPage finishPage;
		private System.Windows.Forms.PictureBox pictureBox2;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.Label label10;
		private ZalteRex.DWizard.Controls.NotifControl notifControl1;
		/// <summary>
		/// Filled from Selection.GetSelectionReport on Next from index 7, and on Finish from any
		/// page before the last.
		/// </summary>
		private System.Windows.Forms.TextBox resultText;
		private System.Windows.Forms.TreeView treeView1;
		private Crownwood.Magic.Controls.WizardPage msdePage;
		private ZalteRex.DWizard.Controls.MSDEControl msdeControl1;
		private Crownwood.Magic.Controls.WizardPage dbInstall;
		private ZalteRex.DWizard.Controls.DBControl dbControl1;
		private System.ComponentModel.IContainer components = null;
        
		/// <summary>
		/// Uses the demo table until Next on page 0 stores the chosen mode.
		/// </summary>
		private int[] dbsteps = sqlDBDemoSteps;
		/// <summary>
		/// Starts at 1 because Next on page 0 returns without cancelling, so the control itself
		/// moves to page 1 and the count begins at the table's second entry.
		/// </summary>
		private int currentStep = 1;
		/// <summary>
		/// Set true after the virtual-folder check and the attachment check pass, and set false by
		/// most failed checks. SelectionChanged copies it to the Finish button, and FinishClick
		/// clears it when its revalidation fails.
		/// </summary>
		protected bool allowFinish = false;
		
        public Wizard()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			this.Load += new EventHandler(Wizard_Load);

			this.wizardCtrl.NextClick += new CancelEventHandler(this.wizardCtrl_NextClick);
			this.wizardCtrl.BackClick += new CancelEventHandler(this.wizardCtrl_BackClick);
			this.wizardCtrl.CancelClick += new EventHandler(this.wizardCtrl_CancelClick);
			this.wizardCtrl.FinishClick += new EventHandler(this.wizardCtrl_FinishClick);
			this.Closing += new CancelEventHandler(this.Wizard_Closing);
			// Starts disabled. It becomes enabled only through allowFinish or a passing attachment
			// check.
			this.wizardCtrl.FinishButton.Enabled = false;
			this.wizardCtrl.SelectionChanged += new EventHandler(this.wizardCtrl_SelectionChanged);

			// Overrides the designer's SelectedIndex of 6. This runs after SelectionChanged is
			// hooked, so the title and Finish state are set for page 0.
			this.wizardCtrl.SelectedIndex = 0;
			// The first page has nothing to go back to.
			this.wizardCtrl.BackButton.Enabled = false;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if ( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(Wizard));
			this.wizardCtrl = new Crownwood.Magic.Controls.WizardControl();
			this.dbInstallMethodPage = new Crownwood.Magic.Controls.WizardPage();
			this.label7 = new System.Windows.Forms.Label();
			this.label6 = new System.Windows.Forms.Label();
			this.label5 = new System.Windows.Forms.Label();
			this.upgradeSelected = new System.Windows.Forms.RadioButton();
			this.cleanInstallSelected = new System.Windows.Forms.RadioButton();
			this.demoInstallSelected = new System.Windows.Forms.RadioButton();
			this.msdePage = new Crownwood.Magic.Controls.WizardPage();
			this.msdeControl1 = new ZalteRex.DWizard.Controls.MSDEControl();
			this.dbInstall = new Crownwood.Magic.Controls.WizardPage();
			this.dbControl1 = new ZalteRex.DWizard.Controls.DBControl();
			this.iisInstall = new Crownwood.Magic.Controls.WizardPage();
			this.treeView1 = new System.Windows.Forms.TreeView();
			this.iisControl1 = new ZalteRex.DWizard.Controls.IISControl();
			this.notifPage = new Crownwood.Magic.Controls.WizardPage();
			this.notifControl1 = new ZalteRex.DWizard.Controls.NotifControl();
			this.attachPage = new Crownwood.Magic.Controls.WizardPage();
			this.attachControl1 = new ZalteRex.DWizard.Controls.AttachControl();
			this.finishPage = new Crownwood.Magic.Controls.WizardPage();
			this.resultText = new System.Windows.Forms.TextBox();
			this.label10 = new System.Windows.Forms.Label();
			this.label9 = new System.Windows.Forms.Label();
			this.pictureBox2 = new System.Windows.Forms.PictureBox();
			this.dbInstallMethodPage.SuspendLayout();
			this.msdePage.SuspendLayout();
			this.dbInstall.SuspendLayout();
			this.iisInstall.SuspendLayout();
			this.notifPage.SuspendLayout();
			this.attachPage.SuspendLayout();
			this.finishPage.SuspendLayout();
			this.SuspendLayout();
			// 
			// wizardCtrl
			// 
			this.wizardCtrl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.wizardCtrl.Location = new System.Drawing.Point(0, 0);
			this.wizardCtrl.Name = "wizardCtrl";
			this.wizardCtrl.Picture = ((System.Drawing.Image)(resources.GetObject("wizardCtrl.Picture")));
			this.wizardCtrl.SelectedIndex = 6;
			this.wizardCtrl.Size = new System.Drawing.Size(600, 461);
			this.wizardCtrl.TabIndex = 0;
			this.wizardCtrl.Title = "ZalteRex .NET Deployment Wizard";
			this.wizardCtrl.WizardPages.AddRange(new Crownwood.Magic.Controls.WizardPage[] {
																								this.dbInstallMethodPage,
																								this.msdePage,
																								this.dbInstall,
																								this.iisInstall,
																								this.notifPage,
																								this.attachPage,
																								this.finishPage});
			// 
			// dbInstallMethodPage
			// 
			this.dbInstallMethodPage.CaptionTitle = "Database Installation: Choose Installation Method";
			this.dbInstallMethodPage.Controls.Add(this.label7);
			this.dbInstallMethodPage.Controls.Add(this.label6);
			this.dbInstallMethodPage.Controls.Add(this.label5);
			this.dbInstallMethodPage.Controls.Add(this.upgradeSelected);
			this.dbInstallMethodPage.Controls.Add(this.cleanInstallSelected);
			this.dbInstallMethodPage.Controls.Add(this.demoInstallSelected);
			this.dbInstallMethodPage.FullPage = false;
			this.dbInstallMethodPage.Location = new System.Drawing.Point(0, 0);
			this.dbInstallMethodPage.Name = "dbInstallMethodPage";
			this.dbInstallMethodPage.Selected = false;
			this.dbInstallMethodPage.Size = new System.Drawing.Size(600, 332);
			this.dbInstallMethodPage.SubTitle = "Choose the database installation method: demonstration install, clean install or " +
				"upgrade.";
			this.dbInstallMethodPage.TabIndex = 5;
			this.dbInstallMethodPage.Title = "Database Installation: Choose Installation Method";
			// 
			// label7
			// 
			this.label7.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label7.Location = new System.Drawing.Point(192, 152);
			this.label7.Name = "label7";
			this.label7.Size = new System.Drawing.Size(392, 32);
			this.label7.TabIndex = 7;
			this.label7.Text = "Use this option to upgrade your previous version of ZalteRex .NET database";
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label6.Location = new System.Drawing.Point(192, 88);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(198, 18);
			this.label6.TabIndex = 6;
			this.label6.Text = "Empty ZalteRex .NET database";
			// 
			// label5
			// 
			this.label5.AutoSize = true;
			this.label5.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label5.Location = new System.Drawing.Point(192, 24);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(354, 18);
			this.label5.TabIndex = 5;
			this.label5.Text = "ZalteRex .NET database will be populated with sample data";
			// 
			// upgradeSelected
			// 
			this.upgradeSelected.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.upgradeSelected.Location = new System.Drawing.Point(16, 152);
			this.upgradeSelected.Name = "upgradeSelected";
			this.upgradeSelected.Size = new System.Drawing.Size(128, 16);
			this.upgradeSelected.TabIndex = 4;
			this.upgradeSelected.Text = "Upgrade";
			// 
			// cleanInstallSelected
			// 
			this.cleanInstallSelected.Checked = true;
			this.cleanInstallSelected.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.cleanInstallSelected.Location = new System.Drawing.Point(16, 88);
			this.cleanInstallSelected.Name = "cleanInstallSelected";
			this.cleanInstallSelected.Size = new System.Drawing.Size(128, 16);
			this.cleanInstallSelected.TabIndex = 3;
			this.cleanInstallSelected.TabStop = true;
			this.cleanInstallSelected.Text = "Clean install";
			// 
			// demoInstallSelected
			// 
			this.demoInstallSelected.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.demoInstallSelected.Location = new System.Drawing.Point(16, 24);
			this.demoInstallSelected.Name = "demoInstallSelected";
			this.demoInstallSelected.Size = new System.Drawing.Size(128, 16);
			this.demoInstallSelected.TabIndex = 2;
			this.demoInstallSelected.Text = "Demonstration";
			// 
			// msdePage
			// 
			this.msdePage.CaptionTitle = "(Page Title)";
			this.msdePage.Controls.Add(this.msdeControl1);
			this.msdePage.FullPage = false;
			this.msdePage.Location = new System.Drawing.Point(0, 0);
			this.msdePage.Name = "msdePage";
			this.msdePage.Selected = false;
			this.msdePage.Size = new System.Drawing.Size(600, 332);
			this.msdePage.SubTitle = "Here you can setup your MSDE installation settings";
			this.msdePage.TabIndex = 17;
			// 
			// msdeControl1
			// 
			this.msdeControl1.DockPadding.All = 5;
			this.msdeControl1.Location = new System.Drawing.Point(0, 0);
			this.msdeControl1.Name = "msdeControl1";
			this.msdeControl1.Size = new System.Drawing.Size(600, 332);
			this.msdeControl1.TabIndex = 0;
			// 
			// dbInstall
			// 
			this.dbInstall.CaptionTitle = "Database Installation: Configure";
			this.dbInstall.Controls.Add(this.dbControl1);
			this.dbInstall.FullPage = false;
			this.dbInstall.Location = new System.Drawing.Point(0, 0);
			this.dbInstall.Name = "dbInstall";
			this.dbInstall.Selected = false;
			this.dbInstall.Size = new System.Drawing.Size(600, 332);
			this.dbInstall.SubTitle = "Configure your database installation";
			this.dbInstall.TabIndex = 10;
			this.dbInstall.Title = "Database Installation: Configure";
			// 
			// dbControl1
			// 
			this.dbControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.dbControl1.DockPadding.All = 5;
			this.dbControl1.Location = new System.Drawing.Point(0, 0);
			this.dbControl1.Name = "dbControl1";
			this.dbControl1.Size = new System.Drawing.Size(600, 332);
			this.dbControl1.TabIndex = 0;
			// 
			// iisInstall
			// 
			this.iisInstall.CaptionTitle = "Internet Information Services Setup";
			this.iisInstall.Controls.Add(this.treeView1);
			this.iisInstall.Controls.Add(this.iisControl1);
			this.iisInstall.FullPage = false;
			this.iisInstall.Location = new System.Drawing.Point(0, 0);
			this.iisInstall.Name = "iisInstall";
			this.iisInstall.Selected = false;
			this.iisInstall.Size = new System.Drawing.Size(600, 332);
			this.iisInstall.SubTitle = "Choose the desired web-site and virtual directory ZalteRex .NET will be conf" +
				"igured to run from.";
			this.iisInstall.TabIndex = 12;
			this.iisInstall.Title = "Internet Information Services Setup";
			// 
			// treeView1
			// 
			this.treeView1.ImageIndex = -1;
			this.treeView1.Location = new System.Drawing.Point(200, 24);
			this.treeView1.Name = "treeView1";
			this.treeView1.SelectedImageIndex = -1;
			this.treeView1.Size = new System.Drawing.Size(384, 304);
			this.treeView1.TabIndex = 5;
			this.treeView1.Visible = false;
			// 
			// iisControl1
			// 
			this.iisControl1.Location = new System.Drawing.Point(0, 0);
			this.iisControl1.Name = "iisControl1";
			this.iisControl1.Size = new System.Drawing.Size(536, 320);
			this.iisControl1.TabIndex = 0;
			// 
			// notifPage
			// 
			this.notifPage.CaptionTitle = "ZalteRex .NET Notification System";
			this.notifPage.Controls.Add(this.notifControl1);
			this.notifPage.FullPage = false;
			this.notifPage.Location = new System.Drawing.Point(0, 0);
			this.notifPage.Name = "notifPage";
			this.notifPage.Selected = false;
			this.notifPage.Size = new System.Drawing.Size(600, 332);
			this.notifPage.SubTitle = "Specify the e-mail server settings for ZalteRex .NET to use when sending not" +
				"ifications";
			this.notifPage.TabIndex = 13;
			this.notifPage.Title = "ZalteRex .NET Notification System";
			// 
			// notifControl1
			// 
			this.notifControl1.Location = new System.Drawing.Point(0, 0);
			this.notifControl1.Name = "notifControl1";
			this.notifControl1.Size = new System.Drawing.Size(600, 312);
			this.notifControl1.TabIndex = 0;
			// 
			// attachPage
			// 
			this.attachPage.CaptionTitle = "Miscellaneous options";
			this.attachPage.Controls.Add(this.attachControl1);
			this.attachPage.FullPage = false;
			this.attachPage.Location = new System.Drawing.Point(0, 0);
			this.attachPage.Name = "attachPage";
			this.attachPage.Selected = false;
			this.attachPage.Size = new System.Drawing.Size(600, 332);
			this.attachPage.SubTitle = "Specify other options that control different ZalteRex .NET features";
			this.attachPage.TabIndex = 14;
			this.attachPage.Title = "Miscellaneous options";
			// 
			// attachControl1
			// 
			this.attachControl1.Location = new System.Drawing.Point(8, 0);
			this.attachControl1.Name = "attachControl1";
			this.attachControl1.Size = new System.Drawing.Size(592, 320);
			this.attachControl1.TabIndex = 0;
			// 
			// finishPage
			// 
			this.finishPage.CaptionTitle = "ZalteRex .NET Deployment Wizard";
			this.finishPage.Controls.Add(this.resultText);
			this.finishPage.Controls.Add(this.label10);
			this.finishPage.Controls.Add(this.label9);
			this.finishPage.Controls.Add(this.pictureBox2);
			this.finishPage.FullPage = false;
			this.finishPage.Location = new System.Drawing.Point(0, 0);
			this.finishPage.Name = "finishPage";
			this.finishPage.Size = new System.Drawing.Size(600, 332);
			this.finishPage.SubTitle = "Finishing ZalteRex .NET Setup";
			this.finishPage.TabIndex = 15;
			this.finishPage.Title = "ZalteRex .NET Deployment Wizard";
			// 
			// resultText
			// 
			this.resultText.Location = new System.Drawing.Point(176, 160);
			this.resultText.Multiline = true;
			this.resultText.Name = "resultText";
			this.resultText.ReadOnly = true;
			this.resultText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.resultText.Size = new System.Drawing.Size(408, 168);
			this.resultText.TabIndex = 4;
			this.resultText.Text = "";
			// 
			// label10
			// 
			this.label10.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label10.Location = new System.Drawing.Point(176, 64);
			this.label10.Name = "label10";
			this.label10.Size = new System.Drawing.Size(408, 88);
			this.label10.TabIndex = 3;
			this.label10.Text = "ZalteRex .NET Deployment Wizard has gathered enough information to set up Ea" +
				"sy Projects .NET on your computer.\r\n\r\nPlease revise the settings you specified" +
				" in previous steps below and click Finish to save your configuration. Click Bac" +
				"k if you would like to change them.";
			// 
			// label9
			// 
			this.label9.BackColor = System.Drawing.SystemColors.Control;
			this.label9.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Bold);
			this.label9.Location = new System.Drawing.Point(184, 8);
			this.label9.Name = "label9";
			this.label9.Size = new System.Drawing.Size(376, 48);
			this.label9.TabIndex = 2;
			this.label9.Text = "Congratulations! Click Finish to proceed";
			this.label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// pictureBox2
			// 
			this.pictureBox2.BackColor = System.Drawing.SystemColors.Control;
			this.pictureBox2.Dock = System.Windows.Forms.DockStyle.Left;
			this.pictureBox2.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox2.Image")));
			this.pictureBox2.Location = new System.Drawing.Point(0, 0);
			this.pictureBox2.Name = "pictureBox2";
			this.pictureBox2.Size = new System.Drawing.Size(168, 332);
			this.pictureBox2.TabIndex = 1;
			this.pictureBox2.TabStop = false;
			// 
			// Wizard
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(600, 461);
			this.ControlBox = false;
			this.Controls.Add(this.wizardCtrl);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Name = "Wizard";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "ZalteRex .NET Deployment Wizard";
			this.dbInstallMethodPage.ResumeLayout(false);
			this.msdePage.ResumeLayout(false);
			this.dbInstall.ResumeLayout(false);
			this.iisInstall.ResumeLayout(false);
			this.notifPage.ResumeLayout(false);
			this.attachPage.ResumeLayout(false);
			this.finishPage.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		private void Wizard_Load(object sender, EventArgs e)
		{
			// Removes the RunOnce entry before any other setup work in this handler.
			CheckForStartUpRegistryKey();
			wizardCtrl.FinishButton.Enabled = false;
			// Lets Cancel work even while a page control fails validation.
			wizardCtrl.CancelButton.CausesValidation = false;
			// CreateDirectory does nothing if the folder already exists.
			Directory.CreateDirectory(Selection.Instance.InstallDir + @"\attachments");
			// NextClick casts Options to SqlServerOptions, which relies on this installer being
			// set here.
			Selection.Instance.DBInstaller = new SqlServerInstaller();
			// Set on the singleton together with the installer, before any page is submitted.
			Selection.Instance.AttachToDbEnabled = true;
		}

		/// <summary>
		/// Opens the machine-wide RunOnce key writable, because the true argument requests write
		/// access, and deletes its EPSetup value.
		/// </summary>
		private void CheckForStartUpRegistryKey()
		{
			Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce",true);
			// Passing false means a missing EPSetup value raises no error.
			key.DeleteValue("EPSetup",false);
			key.Close();			
		}
		
		protected override void WndProc(ref Message m)
		{
			// 0x10 is WM_CLOSE. The flag is set before base processing so the close handlers can
			// see it.
			if( m.Msg == 0x10 ) 
				App.AppClosing = true;
			base.WndProc(ref m);
		}	
		
		/// <summary>
		/// These three getters read the SQL selector and the password controls from dbControl1.
		/// NextClick uses them when leaving a database page.
		/// </summary>
		private SqlSelector GetSqlSelector()
		{
			return dbControl1.SqlSelector;
		}

		private AdminPassword GetSQLAdminPwd()
		{
			return dbControl1.AdminPwd;
		}

		private DemoPassword GetDemoPassword()
		{
			return dbControl1.DemoPwd;
		}

		/// <summary>
		/// Check database version for upgrade/attach or demonstration modes
		/// </summary>
		/// <returns>
		/// true == Installing of demo allowed/Database could be upgraded or attached
		/// false == Installing of demo disallowed/Database upgrading or atatching isn't allowed
		/// </returns>
		private bool CheckDBVersion()
		{
			Selection.Instance.ResetDBVersion();

			// Upgrade fails when the database is already at LastVersion or when the upgrade chain
			// stalls. Clean mode with an existing SQL Server database fails unless that database
			// is at LastVersion. Demo mode and all other cases return true.
			if (Selection.Instance.DBMode == DBMode.Upgrade)
			{
				if (Selection.Instance.DBVersion == Installer.LastVersion)				
				{
					MessageBox.Show(MSG_ALREADY_UPGRADED, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
					// NoDBUpgrade is set only here. Unlike the other failure branches, this one
					// leaves allowFinish unchanged.
					Selection.Instance.NoDBUpgrade = true;
					return false;
				}
				else
				{
					VersionEnum curVersion = Selection.Instance.DBVersion;
					// Walks the upgrade chain one step at a time, for example V1 to V2 to
					// LastVersion. A step that does not move the version forward stops the walk,
					// so the loop cannot repeat forever.
					while(true)
					{
						VersionEnum newVersion = Selection.Instance.DBInstaller.CheckUpgradeStep(curVersion);
						if (newVersion == Installer.LastVersion)
							break;
						else
						{
							// For example, if a step starting at V3 returns V3 or lower, there is
							// no path forward. The message then names the starting DBVersion, not
							// curVersion.
							if (newVersion <= curVersion)
							{
								allowFinish = false;
								MessageBox.Show(string.Format(MSG_INVALID_DATABASE_UPGRADING, Selection.Instance.DBVersion.ToString()), "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
								return false;
							}
							curVersion = newVersion;
						}
					}
				}
			}
			else if ((Selection.Instance.DBMode == DBMode.Clean) && 
				(Selection.Instance.DBInstaller.GetType().Equals(typeof(SqlServerInstaller))) &&
				((SqlServerOptions)Selection.Instance.DBInstaller.Options).UseExistingDatabase &&
				(Selection.Instance.DBVersion != Installer.LastVersion))
			{
				// Reached only in clean mode, with a SqlServerInstaller whose options ask to reuse
				// an existing database that is not at LastVersion.
				allowFinish = false;
				MessageBox.Show(MSG_INVALID_DATABASE_EXISTING, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return false;
			}

			return true;
		}

		private void msdehelper_DownloadStart(object sender, EventArgs e)
		{
			msdeControl1.StartMsdeDownload();
		}

		/// <summary>
		/// NextClick cancelled the move from page 1 and left currentStep unchanged, so this handler
		/// performs that step once the download is reported done.
		/// </summary>
		private void msdehelper_DownloadFinished(object sender, EventArgs e)
		{
			msdeControl1.FinishMsdeDownload();
			// Advances the step and shows the page the table maps to it.
			this.currentStep++;
			wizardCtrl.SelectedIndex = dbsteps[this.currentStep];
		}

		/// <summary>
		/// Subscribed in NextClick. Both install handlers take no action.
		/// </summary>
		private void msdehelper_InstallStart(object sender, EventArgs e)
		{
		}

		private void msdehelper_InstallFinished(object sender, EventArgs e)
		{

		}

		/// <summary>
		/// Each table maps currentStep to a wizard page index, one table per mode. Next and Back
		/// both index the table in dbsteps, so its contents decide every page reached from step 1
		/// onward.
		/// </summary>
		private static readonly int[] sqlDBDemoSteps = new int[]{0,1,2,6,7,8,9};
		private static readonly int[] sqlDBCleanSteps = new int[]{0,1,3,6,7,8,9};
		/// <summary>
		/// The upgrade table is one entry longer, visiting pages 4 and 5 before 6. For example, in
		/// clean mode the finished download sets currentStep to 2, which selects page 3; the next
		/// Next sets step 3, which selects page 6.
		/// </summary>
		private static readonly int[] sqlDBUpgradeSteps = new int[]{0,1,4,5,6,7,8,9};

		private void wizardCtrl_NextClick(object sender, CancelEventArgs e)
		{
			// The Back state is computed from the page being left, before any move.
			this.wizardCtrl.BackButton.Enabled = (this.wizardCtrl.SelectedIndex > 0);
			if (this.wizardCtrl.SelectedIndex == 1)
			{
				// A new helper is built on each Next from page 1, with this form passed in. Its
				// DownloadFinished event, not this click, decides when the page changes.
				MSDEHelper msdehelper = new MSDEHelper(this);

				msdehelper.DownloadStart+=new EventHandler(msdehelper_DownloadStart);
				msdehelper.DownloadFinished+=new EventHandler(msdehelper_DownloadFinished);
				msdehelper.InstallStart +=new EventHandler(msdehelper_InstallStart);
				msdehelper.InstallFinished +=new EventHandler(msdehelper_InstallFinished);
				msdehelper.DownloadAndInstall();
				// Cancels the normal move. msdehelper_DownloadFinished jumps to the next mapped page instead.
				e.Cancel = true;
				return;
			}
            else if (this.wizardCtrl.SelectedIndex == 0)
			{
                // The chosen table takes effect from the next step lookup onward. currentStep is
                // not changed here.
                if (this.demoInstallSelected.Checked)
                {
                    dbsteps = sqlDBDemoSteps;
                    Selection.Instance.DBMode = DBMode.Demo;
                }
                else if (this.cleanInstallSelected.Checked)
                {
                    dbsteps = sqlDBCleanSteps;
                    Selection.Instance.DBMode = DBMode.Clean;
                }
                else
                {
                    dbsteps = sqlDBUpgradeSteps;
                    Selection.Instance.DBMode = DBMode.Upgrade;
                }
                // Leaves e.Cancel unset so the control's own move to page 1 happens.
                return;
			}
			else if (wizardCtrl.SelectedIndex == 2 || wizardCtrl.SelectedIndex == 3 || wizardCtrl.SelectedIndex == 4)
			{
				// The options are copied before validation, so the installer holds the entered
				// values even when the checks below fail.
				SqlServerOptions o = Selection.Instance.DBInstaller.Options as SqlServerOptions;
				SqlSelector s = this.GetSqlSelector();
				o.Database = s.Options.Database;
				o.Instance = s.Options.Instance;
				o.Password = s.Options.Password;
				o.TrustedConnection = s.Options.TrustedConnection;
				o.UseExistingDatabase = s.Options.UseExistingDatabase;
				o.UserName = s.Options.UserName;
                
				// The three selector checks run in this order: DoValidate, then the connection
				// test PerformTest(true), then Validate. A failure in either of the first two
				// cancels the move and clears allowFinish.
				if (!s.DoValidate()) 
				{
					allowFinish = false;
					e.Cancel=true;
					return;
				}
				if (!s.PerformTest(true))
				{
					e.Cancel=true;
					allowFinish = false;
					return;
				}
				else
				{
					if (!s.Validate())
					{
						allowFinish = false;
						return;
					}

					AdminPassword ap = GetSQLAdminPwd();
					
					// AdminPwd may be null, in which case this check is skipped.
					if ((ap != null) && !ap.Validate())
					{
						allowFinish = false;
						return;
					}

					// A demo password is checked only in demo mode.
					if (Selection.Instance.DBMode == DBMode.Demo && !GetDemoPassword().DoValidate())
					{
						// A failed demo password cancels the move but leaves allowFinish as it
						// was.
						e.Cancel = true;
						return;
					}

					// Page 4 appears only in the upgrade table.
					if (wizardCtrl.SelectedIndex == 4)
						((IDbDefValues)Selection.Instance.DBInstaller).OldProjectsCreationDate = Selection.Instance.DefaultDate;

					// CheckDBVersion has already shown its own warning whenever it returns false,
					// so this only cancels the move.
					e.Cancel = !CheckDBVersion();
					if (e.Cancel) 
						return;
				}
			}

			int curIndex = this.wizardCtrl.SelectedIndex;
			if (curIndex == 5)
			{
				// Both a parent folder and a non-empty name are required.
				if ((Selection.Instance.ParentVirtualFolder == null) || (Selection.Instance.VirtualFolderName == ""))
				{
					MessageBox.Show(MSG_VDIR_NOT_CREATED, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
					e.Cancel = true;
					allowFinish = false;
					return;
				}
				// Reusing an existing virtual directory needs an explicit OK, because the warning
				// says it will be recreated.
				if (this.iisControl1.IsExistingSelected)
				{
					if (MessageBox.Show(MSG_EXISTING_VDIR, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) != DialogResult.OK)
					{
						e.Cancel = true;
						allowFinish = false;
						return;
					}
				}
				// From here on, SelectionChanged enables Finish on later pages, and Finish on any
				// page before the last jumps straight to the summary.
				allowFinish = true;
			}

			else if (curIndex == 6)
			{
				if (!this.notifControl1.Validate())
				{
					allowFinish = false;
					return;
				}
			}
			else if (curIndex == 7)
			{
				// DoValidate is checked again on Finish, so a failure there also clears
				// allowFinish.
				if (!this.attachControl1.DoValidate())
				{
					allowFinish = false;
					e.Cancel = true;
					return;
				}

				allowFinish = true;
				// The summary is built now, so it is ready when the finish page appears.
				resultText.Text = Selection.Instance.GetSelectionReport();
				if (allowFinish)
						this.wizardCtrl.FinishButton.Enabled = true;
			}

			// Cancels the control's own one-page move and jumps to the page the table maps to the
			// next step.
			this.currentStep++;
			e.Cancel = true;
			this.wizardCtrl.SelectedIndex = dbsteps[this.currentStep];
		}

		private void wizardCtrl_BackClick(object sender, CancelEventArgs e)
		{
			// GoingBack is true only while the page changes, so code that runs on that change can
			// tell it is a backward move.
			App.GoingBack = true;
			// Never goes below 1, so Back from the first mapped step stays on dbsteps[1].
			if (this.currentStep > 1)
				this.currentStep--;
			e.Cancel = true;
			this.wizardCtrl.SelectedIndex = dbsteps[this.currentStep];
			this.wizardCtrl.BackButton.Enabled = (this.wizardCtrl.SelectedIndex > 0);
			App.GoingBack = false;
		}

		/// <summary>
		/// Sets App.result to 1 and marks the app as closing before exiting. This handler shows no
		/// prompt.
		/// </summary>
		private void wizardCtrl_CancelClick(object sender, EventArgs e)
		{
			App.result=1;
			App.AppClosing = true;
			Application.Exit();
		}

		private void wizardCtrl_FinishClick(object sender, EventArgs e)
		{
			// Both controls are checked again because their values may have changed after their
			// pages were passed.
			if (!this.attachControl1.DoValidate() || !this.iisControl1.DoValidate() )
			{
				this.allowFinish = false;
				this.wizardCtrl.FinishButton.Enabled = false;
				return;
			}
			this.wizardCtrl.FinishButton.Enabled = true;
			
			// The first Finish on an earlier page only shows the summary page. A Finish on the
			// last page runs the install.
			if (this.wizardCtrl.SelectedIndex == this.wizardCtrl.WizardPages.Count - 1)
			{
				// Install receives finishInstall as its completion callback. The progress form is
				// hidden once Install returns.
				ProgressForm pf = new ProgressForm();
				pf.Show();
				pf.Install(new InstallFinishedEventHandler(this.finishInstall));
				pf.Hide();
			}
			else
			{
				resultText.Text = Selection.Instance.GetSelectionReport();
				// Sets the page directly, bypassing dbsteps and leaving currentStep unchanged. A
				// later Back therefore uses the step reached before Finish.
				this.wizardCtrl.SelectedIndex = this.wizardCtrl.WizardPages.Count - 1;
			}
		}

		private void finishInstall(object sender, InstallFinishedEventArgs e)
		{
			// Hide does not raise Closing, so the exit prompt is not shown after the install.
			this.Hide();
			// The completion form receives the virtual folder reported by the installer.
			CompleteForm cf = new CompleteForm(e.VirtualFolder);
			cf.Show();
		}

		private void inst_ActionUpdate(object sender, ActionUpdateEventArgs e)
		{
			MessageBox.Show(e.Description);
		}

		/// <summary>
		/// Yes marks the app as closing and lets the close continue. No and Cancel both keep the
		/// form open.
		/// </summary>
		private void Wizard_Closing(object sender, CancelEventArgs e)
		{
			DialogResult res = MessageBox.Show(MSG_EXIT, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
			if (res == DialogResult.Yes)
			{
				App.AppClosing = true;
			}
			else
				e.Cancel = true;
		}

		private void wizardCtrl_SelectionChanged(object sender, EventArgs e)
		{
			// Each page change sets the Finish button from allowFinish.
			this.wizardCtrl.FinishButton.Enabled = allowFinish;
			this.wizardCtrl.Title = this.wizardCtrl.WizardPages[this.wizardCtrl.SelectedIndex].Title;
		}
	}
}
