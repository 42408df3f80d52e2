using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Crownwood.Magic.Controls;
using ZalteRex.DWizard.Controls;
using ZalteRex.DWizard.Database;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// The installer's wizard: install folder, database server, database, notifications,
	/// attachments, then Finish runs Installer.Install with its progress shown on the last page.
	/// </summary>
	public class WizardNew : Form
	{
		private readonly MyWizardControl wizard = new MyWizardControl();
		private readonly MSDEControl msdeControl = new MSDEControl();
		private readonly TextBox dbName = new TextBox(), dbUser = new TextBox(), dbPassword = new TextBox();
		private readonly TextBox installDir = new TextBox(), virtualFolder = new TextBox();
		private readonly Label summary = new Label(), status = new Label();
		private readonly ProgressBar progress = new ProgressBar();
		private SqlServerOptions options;

		public WizardNew()
		{
			Text = "ZalteRex .NET Deployment Wizard";
			ClientSize = new Size(620, 560);
			StartPosition = FormStartPosition.CenterScreen;
			Selection.DBInstaller = new SqlServerInstaller();
			Selection.DBMode = DBMode.Clean;
			SilentHelper.EPInstallMode = SilentHelper.InstallMode.NewWebApp;
			options = (SqlServerOptions)Selection.DBInstaller.Options;
			dbPassword.UseSystemPasswordChar = true;
			dbName.Text = options.Database;
			dbUser.Text = options.UserName;
			installDir.Text = @"C:\Inetpub\wwwroot\ZalteRex";
			virtualFolder.Text = "ZalteRex";

			AddPage("Web application", "Folder to install to and the virtual folder in IIS", Fields(
				"Install folder", installDir, "Virtual folder", virtualFolder));
			AddPage("Database server", "Choose the SQL Server to install the database on", msdeControl);
			AddPage("Database", "Name of the new database and the SQL Server login", Fields(
				"Database name", dbName, "User name", dbUser, "Password", dbPassword));
			AddPage("Notifications", "E-mail notification settings", new NotifControl());
			AddPage("Attachments", "Where attachments are stored", new AttachControl());
			progress.Dock = DockStyle.Bottom;
			status.Dock = DockStyle.Bottom;
			summary.Dock = DockStyle.Fill;
			AddPage("Ready to install", "Click Finish to install", summary, status, progress);

			msdeControl.Load += delegate { EnableForwardNavigation(true); };
			wizard.Dock = DockStyle.Fill;
			wizard.NextClick += wizard_NextClick;
			wizard.BackClick += delegate { App.GoingBack = true; };
			wizard.SelectionChanged += wizard_SelectionChanged;
			wizard.FinishClick += wizard_FinishClick;
			wizard.CancelClick += delegate { App.AppClosing = true; Close(); };
			Controls.Add(wizard);
			wizard.SelectedIndex = 0;
		}

		private void AddPage(string title, string subTitle, params Control[] content)
		{
			WizardPage page = new WizardPage();
			page.Title = title;
			page.SubTitle = subTitle;
			foreach (Control c in content)
				page.Controls.Add(c);
			wizard.WizardPages.Add(page);
		}

		private static Control Fields(params object[] labelsAndBoxes)
		{
			Panel panel = new Panel();
			panel.Dock = DockStyle.Fill;
			for (int i = 0; i < labelsAndBoxes.Length; i += 2)
			{
				Label label = new Label();
				label.Text = (string)labelsAndBoxes[i];
				label.SetBounds(20, 24 + i * 18, 120, 20);
				Control box = (Control)labelsAndBoxes[i + 1];
				box.SetBounds(150, 22 + i * 18, 360, 20);
				panel.Controls.Add(label);
				panel.Controls.Add(box);
			}
			return panel;
		}

		/// <summary>
		/// Lets the user go on to the next page, or keeps them on this one.
		/// </summary>
		public void EnableForwardNavigation(bool enable)
		{
			wizard.NextButton.Enabled = enable && wizard.SelectedIndex < wizard.WizardPages.Count - 1;
		}

		private void wizard_NextClick(object sender, CancelEventArgs e)
		{
			switch (wizard.SelectedIndex)
			{
				case 0:
					Selection.InstallDir = installDir.Text.Trim();
					Selection.VirtualFolderName = virtualFolder.Text.Trim();
					break;
				case 1:
					if (msdeControl.IsManualDownloadChosen && !Selection.IsMsdeInstalled)
					{
						e.Cancel = true;
						EnableForwardNavigation(false);
						MSDEHelper msde = new MSDEHelper(this);
						msde.InstallFinished += delegate { Invoke(new MethodInvoker(delegate { EnableForwardNavigation(true); })); };
						msde.DownloadAndInstall();
						return;
					}
					options.Instance = Selection.IsMsdeInstalled && msdeControl.IsManualDownloadChosen ? "(local)" : msdeControl.SqlServerName;
					if (msdeControl.IsManualDownloadChosen)
					{
						dbUser.Text = "sa";
						dbPassword.Text = Selection.MsdeSaPwd;
					}
					break;
				case 2:
					options.Database = dbName.Text.Trim();
					options.UserName = dbUser.Text.Trim();
					options.Password = dbPassword.Text;
					options.UseExistingDatabase = false;
					if (options.Database == "")
					{
						e.Cancel = true;
						MessageBox.Show("You must specify the database name", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					}
					break;
			}
		}

		private void wizard_SelectionChanged(object sender, EventArgs e)
		{
			App.GoingBack = false;
			bool last = wizard.SelectedIndex == wizard.WizardPages.Count - 1;
			wizard.FinishButton.Enabled = last;
			if (last)
				summary.Text = Selection.GetSelectionReport();
		}

		private void wizard_FinishClick(object sender, EventArgs e)
		{
			wizard.FinishButton.Enabled = false;
			wizard.BackButton.Enabled = false;
			Installer installer = new Installer();
			progress.Maximum = installer.NumberOfActions;
			installer.ActionUpdate += installer_ActionUpdate;
			try
			{
				if (Selection.ParentVirtualFolder == null)
					foreach (WebSiteInfo site in IISHelper.GetWebSiteList().Values)
						if (site.Number == 1)
							Selection.ParentVirtualFolder = IISHelper.GetRootVDir(site);
			}
			catch (Exception ex)
			{
				Installer.ReportError(ex);
				return;
			}
			if (installer.Install() == Wizards.Success)
			{
				MessageBox.Show("ZalteRex .NET has been installed.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
				Close();
			}
		}

		private void installer_ActionUpdate(object sender, ActionUpdateEventArgs e)
		{
			if (e.IsFileUpdate)
				status.Text = string.Format("Unpacking file {0} of {1}", e.ActionNumber, e.FileCount);
			else
			{
				status.Text = e.Description;
				progress.Value = Math.Min(e.ActionNumber, progress.Maximum);
			}
			Application.DoEvents();
		}
	}
}
