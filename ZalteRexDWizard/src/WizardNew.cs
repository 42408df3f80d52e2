/*
 * Builds a seven-page installer wizard in code and gathers the user's choices into Selection and
 * the SQL Server options. Each Next click validates and copies the fields of the page being left,
 * and can cancel the move. On the database-server page it can instead start an MSDE download and
 * install, with Next disabled until MSDEHelper raises InstallFinished. The last page enables
 * Finish and shows Selection's report. Finish runs Installer on the UI thread, and each progress
 * update pumps messages.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Crownwood.Magic.Controls;
using ZalteRex.DWizard.Controls;
using ZalteRex.DWizard.Database;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// The installer's wizard: install folder, database server, database, IIS web site and virtual
	/// folder, notifications and attachments; Finish runs Installer.Install and shows its progress on the last page.
	/// </summary>
	public class WizardNew : Form
	{
		private const string MSG_VDIR_NOT_CREATED = "You must specify virtual folder for ZalteRex .NET before continuing";
		private readonly MyWizardControl wizard = new MyWizardControl();
		private readonly MSDEControl msdeControl = new MSDEControl();
		private readonly TextBox installDir = new TextBox(), dbName = new TextBox(), dbUser = new TextBox(), dbPassword = new TextBox(), vdirName = new TextBox();
		private readonly ComboBox webSite = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
		private readonly Label status = new Label(), summary = new Label();
		private readonly ProgressBar progress = new ProgressBar();
		private readonly SqlServerOptions options;

		public WizardNew()
		{
			Text = "ZalteRex .NET Deployment Wizard";
			ClientSize = new Size(620, 520);
			// The installer and mode are set first, because options is taken from
			// DBInstaller.Options and the pages write into it.
			Selection.DBInstaller = new SqlServerInstaller();
			Selection.DBMode = DBMode.Clean;
			options = (SqlServerOptions)Selection.DBInstaller.Options;
			installDir.Text = @"C:\Inetpub\wwwroot\ZalteRex";
			dbName.Text = options.Database;
			dbUser.Text = options.UserName;
			dbPassword.UseSystemPasswordChar = true;
			// Pages are indexed in the order they are added: 0 folder, 1 server, 2 database, 3
			// IIS, 4 notifications, 5 attachments, 6 install. wizard_NextClick and
			// wizard_SelectionChanged depend on these numbers.
			AddPage("Install folder", "Folder the web application is installed to", Fields("Install folder", installDir));
			AddPage("Database server", "SQL Server to install the database on", msdeControl);
			AddPage("Database", "Name of the new database and the SQL Server login", Fields("Database name", dbName, "User name", dbUser, "Password", dbPassword));
			AddPage("Internet Information Services Setup", "Web site and virtual folder the web application is configured in", Fields("Web site", webSite, "Virtual folder", vdirName));
			// Picking a site sets ParentVirtualFolder, which leaving page 3 requires.
			webSite.SelectedIndexChanged += delegate { Selection.ParentVirtualFolder = IISHelper.GetRootVDir((WebSiteInfo)webSite.SelectedItem); };
			AddPage("Notifications", "E-mail notification settings", new NotifControl());
			AddPage("Attachments", "Where attachments are stored", new AttachControl());
			status.Dock = DockStyle.Top;
			progress.Dock = DockStyle.Top;
			summary.Dock = DockStyle.Fill;
			AddPage("Install", "Click Finish to install", summary, progress, status);

			wizard.Dock = DockStyle.Fill;
			wizard.NextClick += wizard_NextClick;
			wizard.SelectionChanged += wizard_SelectionChanged;
			wizard.FinishClick += wizard_FinishClick;
			// App.AppClosing is set before Close, so code reacting to the close can tell that the
			// user cancelled.
			wizard.CancelClick += delegate { App.AppClosing = true; Close(); };
			Controls.Add(wizard);
			wizard.SelectedIndex = 0;
		}

		private void AddPage(string title, string subTitle, params Control[] content)
		{
			WizardPage page = new WizardPage();
			page.Title = title;
			page.SubTitle = subTitle;
			page.Controls.AddRange(content);
			wizard.WizardPages.Add(page);
		}

		/// <summary>
		/// Takes alternating label texts and controls and lays them out in rows 36 pixels apart.
		/// Boxes sit at y 22, 58 and 94 and labels two pixels lower. An odd-length array throws at
		/// the missing control.
		/// </summary>
		private static Control Fields(params object[] labelsAndBoxes)
		{
			Panel panel = new Panel();
			panel.Dock = DockStyle.Fill;
			for (int i = 0; i < labelsAndBoxes.Length; i += 2)
			{
				Control box = (Control)labelsAndBoxes[i + 1];
				box.SetBounds(150, 22 + i * 18, 360, 20);
				panel.Controls.Add(new Label { Text = (string)labelsAndBoxes[i], Bounds = new Rectangle(20, 24 + i * 18, 120, 20) });
				panel.Controls.Add(box);
			}
			return panel;
		}

		/// <summary>
		/// Lets the user go on to the next page, or keeps them on this one.
		/// </summary>
		public void EnableForwardNavigation(bool enable)
		{
			// Next stays disabled on the last page whatever enable says.
			wizard.NextButton.Enabled = enable && wizard.SelectedIndex < wizard.WizardPages.Count - 1;
		}

		private void wizard_NextClick(object sender, CancelEventArgs e)
		{
			if (wizard.SelectedIndex == 0)
				Selection.InstallDir = installDir.Text.Trim();
			else if (wizard.SelectedIndex == 1)
			{
				// When MSDE is chosen but not yet installed, the move is cancelled and MSDE is
				// installed instead. If that installation fails, IsMsdeInstalled stays false and
				// the next click starts it again.
				if (msdeControl.IsManualDownloadChosen && !Selection.IsMsdeInstalled)
				{
					// Installs MSDE first; Next comes back once it is done.
					e.Cancel = true;
					EnableForwardNavigation(false);
					MSDEHelper msde = new MSDEHelper(this);
					// InstallFinished can come from a worker thread, so re-enabling Next is
					// marshalled to the UI thread.
					msde.InstallFinished += delegate { Invoke(new MethodInvoker(delegate { EnableForwardNavigation(true); })); };
					msde.DownloadAndInstall();
					return;
				}
				options.Instance = msdeControl.IsManualDownloadChosen ? "(local)" : msdeControl.SqlServerName;
				if (msdeControl.IsManualDownloadChosen)
				{
					// These values are only placed in the boxes; leaving page 2 copies them into
					// options.
					dbUser.Text = "sa";
					dbPassword.Text = Selection.MsdeSaPwd;
				}
			}
			else if (wizard.SelectedIndex == 2)
			{
				options.Database = dbName.Text.Trim();
				options.UserName = dbUser.Text.Trim();
				// Unlike the name and user, the password is taken without trimming.
				options.Password = dbPassword.Text;
				options.UseExistingDatabase = false;
				e.Cancel = options.Database == "";
				if (e.Cancel)
					MessageBox.Show("You must specify the database name", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			else if (wizard.SelectedIndex == 3)
			{
				// Both a web site (its root folder is the parent) and a non-empty name are required.
				Selection.VirtualFolderName = vdirName.Text.Trim();
				e.Cancel = Selection.ParentVirtualFolder == null || Selection.VirtualFolderName == "";
				if (e.Cancel)
					MessageBox.Show(MSG_VDIR_NOT_CREATED, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		private void wizard_SelectionChanged(object sender, EventArgs e)
		{
			// The site list is filled only on the first visit to page 3, while it is still empty.
			if (wizard.SelectedIndex == 3 && webSite.Items.Count == 0)
			{
				// A default name is taken from the last folder of the install path, so
				// C:\Inetpub\wwwroot\ZalteRex\ gives "ZalteRex".
				if (vdirName.Text == "")
					vdirName.Text = Selection.InstallDir.TrimEnd('\\', '/').Split('\\', '/').Last();
				// Without IIS (or its ADSI interface) the list stays empty, and Next asks for a web site.
				try
				{
					foreach (WebSiteInfo site in IISHelper.GetWebSiteList().Values)
						webSite.Items.Add(site);
				}
				catch (Exception) { }
			}
			// Finish is enabled only on the last page, and the summary is rebuilt on every arrival
			// there.
			wizard.FinishButton.Enabled = wizard.SelectedIndex == wizard.WizardPages.Count - 1;
			if (wizard.FinishButton.Enabled)
				summary.Text = Selection.GetSelectionReport();
		}

		private void wizard_FinishClick(object sender, EventArgs e)
		{
			// Disabling Finish and Back stops a second run or a page change while installing. They
			// stay disabled if Install does not succeed.
			wizard.FinishButton.Enabled = wizard.BackButton.Enabled = false;
			Installer installer = new Installer();
			progress.Maximum = installer.NumberOfActions;
			installer.ActionUpdate += installer_ActionUpdate;
			if (installer.Install() == Wizards.Success)
				Close();
		}

		private void installer_ActionUpdate(object sender, ActionUpdateEventArgs e)
		{
			if (e.IsFileUpdate)
				status.Text = string.Format("Unpacking file {0} of {1}", e.ActionNumber, e.FileCount);
			else
			{
				status.Text = e.Description;
				// Clamped so that a count above NumberOfActions cannot set Value past Maximum,
				// which would throw.
				progress.Value = Math.Min(e.ActionNumber, progress.Maximum);
			}
			// Install runs on the UI thread, so pumping messages here is what repaints the label
			// and the bar.
			Application.DoEvents();
		}
	}
}
