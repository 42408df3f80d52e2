/*
 * A wizard page that lets the user pick a SQL Server instance or choose a manual download instead.
 * The Load handler is hooked only outside design mode. While it runs, the choices are hidden, the
 * wizard's forward navigation is turned off and a "searching" panel is shown. Then the combo box
 * is filled with sorted server names, the instance stored in Selection.DBInstaller.Options is made
 * sure to be present and selected, and the choices come back with navigation turned on again.
 * Callers read the result through SqlServerName and IsManualDownloadChosen.
 */
namespace ZalteRex.DWizard.Controls {

	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Drawing;

	using ZalteRex.DWizard.Helpers.Database;

	/// <summary>
	/// This user control is for choosing the SQL Server
	/// </summary>
	public class MSDEControl : System.Windows.Forms.UserControl {

		/// <summary>
		/// Walks exactly four Parent levels up and casts to WizardNew on first use, then caches it.
		/// A different nesting depth makes the cast or a null Parent throw, unless a caller assigns
		/// the wizard first through the setter.
		/// </summary>
		protected WizardNew Wizard {
			get {
				if(this.wizard == null)
					this.wizard = (WizardNew)this.Parent.Parent.Parent.Parent;
				return this.wizard;
			}
			set { this.wizard = value; }
		}
		private WizardNew wizard;

		private System.Windows.Forms.RadioButton rbtnUseSql;
		private System.Windows.Forms.ComboBox sqlServerList;
		private System.Windows.Forms.Panel msdeInstall;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Panel dbOps;
		private System.Windows.Forms.RadioButton rbtnManually;
		private System.Windows.Forms.Panel enumProgress;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label label3;

		private System.ComponentModel.Container components = null;

		
		public MSDEControl() {
			
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			// Add listeners if needed
			if(!DesignMode) {
				this.Load += new System.EventHandler(this.MSDEControl_Load);
			}
		}
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if(components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		private void InitializeComponent() {
			this.dbOps = new System.Windows.Forms.Panel();
			this.label3 = new System.Windows.Forms.Label();
			this.rbtnManually = new System.Windows.Forms.RadioButton();
			this.sqlServerList = new System.Windows.Forms.ComboBox();
			this.rbtnUseSql = new System.Windows.Forms.RadioButton();
			this.msdeInstall = new System.Windows.Forms.Panel();
			this.label2 = new System.Windows.Forms.Label();
			this.enumProgress = new System.Windows.Forms.Panel();
			this.label4 = new System.Windows.Forms.Label();
			this.dbOps.SuspendLayout();
			this.msdeInstall.SuspendLayout();
			this.enumProgress.SuspendLayout();
			this.SuspendLayout();
			// 
			// dbOps
			// 
			this.dbOps.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(247)), ((System.Byte)(248)), ((System.Byte)(249)));
			this.dbOps.Controls.Add(this.label3);
			this.dbOps.Controls.Add(this.rbtnManually);
			this.dbOps.Controls.Add(this.sqlServerList);
			this.dbOps.Controls.Add(this.rbtnUseSql);
			this.dbOps.Dock = System.Windows.Forms.DockStyle.Top;
			this.dbOps.Location = new System.Drawing.Point(5, 5);
			this.dbOps.Name = "dbOps";
			this.dbOps.Padding = new System.Windows.Forms.Padding(3);
			this.dbOps.Size = new System.Drawing.Size(534, 200);
			this.dbOps.TabIndex = 0;
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.label3.Location = new System.Drawing.Point(16, 20);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(107, 13);
			this.label3.TabIndex = 5;
			this.label3.Text = "SQL Server setup:";
			// 
			// rbtnManually
			// 
			this.rbtnManually.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right;
			this.rbtnManually.Location = new System.Drawing.Point(19, 92);
			this.rbtnManually.Name = "rbtnManually";
			this.rbtnManually.Size = new System.Drawing.Size(490, 24);
			this.rbtnManually.TabIndex = 4;
			this.rbtnManually.Text = "Manually download MS SQL Server 2005 Express (free edition)";
			this.rbtnManually.CheckedChanged += new System.EventHandler(this.rbtnManually_CheckedChanged);
			// 
			// sqlServerList
			// 
			this.sqlServerList.Location = new System.Drawing.Point(34, 65);
			this.sqlServerList.Name = "sqlServerList";
			this.sqlServerList.Size = new System.Drawing.Size(144, 21);
			this.sqlServerList.TabIndex = 3;
			// 
			// rbtnUseSql
			// 
			this.rbtnUseSql.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right;
			this.rbtnUseSql.CheckAlign = System.Drawing.ContentAlignment.TopLeft;
			this.rbtnUseSql.Checked = true;
			this.rbtnUseSql.Location = new System.Drawing.Point(19, 48);
			this.rbtnUseSql.Name = "rbtnUseSql";
			this.rbtnUseSql.Size = new System.Drawing.Size(490, 32);
			this.rbtnUseSql.TabIndex = 2;
			this.rbtnUseSql.TabStop = true;
			this.rbtnUseSql.Text = "Use the following Microsoft SQL Server located on your network or local computer:";
			this.rbtnUseSql.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.rbtnUseSql.CheckedChanged += new System.EventHandler(this.rbtnUseSql_CheckedChanged);
			// 
			// msdeInstall
			// 
			this.msdeInstall.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(247)), ((System.Byte)(248)), ((System.Byte)(249)));
			this.msdeInstall.Controls.Add(this.label2);
			this.msdeInstall.Dock = System.Windows.Forms.DockStyle.Top;
			this.msdeInstall.Location = new System.Drawing.Point(5, 205);
			this.msdeInstall.Name = "msdeInstall";
			this.msdeInstall.Padding = new System.Windows.Forms.Padding(3);
			this.msdeInstall.Size = new System.Drawing.Size(534, 56);
			this.msdeInstall.TabIndex = 2;
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.label2.Location = new System.Drawing.Point(6, 21);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(501, 17);
			this.label2.TabIndex = 0;
			this.label2.Text = "Microsoft SQL Server 2005 Express is being installed. Please wait...";
			// 
			// enumProgress
			// 
			this.enumProgress.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(247)), ((System.Byte)(248)), ((System.Byte)(249)));
			this.enumProgress.Controls.Add(this.label4);
			this.enumProgress.Dock = System.Windows.Forms.DockStyle.Top;
			this.enumProgress.Location = new System.Drawing.Point(5, 261);
			this.enumProgress.Name = "enumProgress";
			this.enumProgress.Padding = new System.Windows.Forms.Padding(3);
			this.enumProgress.Size = new System.Drawing.Size(534, 53);
			this.enumProgress.TabIndex = 3;
			this.enumProgress.Visible = false;
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(204)));
			this.label4.Location = new System.Drawing.Point(6, 18);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(310, 17);
			this.label4.TabIndex = 0;
			this.label4.Text = "Searching for SQL Servers. Please wait...";
			// 
			// MSDEControl
			// 
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.enumProgress);
			this.Controls.Add(this.msdeInstall);
			this.Controls.Add(this.dbOps);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F);
			this.Name = "MSDEControl";
			this.Padding = new System.Windows.Forms.Padding(5);
			this.Size = new System.Drawing.Size(544, 424);
			this.dbOps.ResumeLayout(false);
			this.dbOps.PerformLayout();
			this.msdeInstall.ResumeLayout(false);
			this.msdeInstall.PerformLayout();
			this.enumProgress.ResumeLayout(false);
			this.enumProgress.PerformLayout();
			this.ResumeLayout(false);

		}

		#region Event handlers

		private void MSDEControl_Load(object sender, System.EventArgs e) {
			msdeInstall.Visible = false;
			dbOps.Visible = false;
			Wizard.EnableForwardNavigation(false);
			enumProgress.Visible = true;
			this.Visible = true;

			// Update visual
			Application.DoEvents();
			Application.DoEvents();
			Application.DoEvents();

			// Pumping messages above lets the searching panel paint before this call blocks while
			// servers are enumerated.
			List<string> list;
			try {
				list = SqlHelper.GetServerList();
				// A null list only shows the message and leaves the combo empty, so the stored
				// instance below becomes its only item.
				if(list == null) {
					MessageBox.Show("ZalteRex .NET Deployment Wizard requires MS SQL Server Service Pack 2 or later", "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                
				} else {
					list.Sort();
					sqlServerList.Items.AddRange(list.ToArray());
				}
			}
			catch(Exception ee) {
				MessageBox.Show("Exception occurred when building server list. Contact the support please. Exception is:" + ee.ToString(),
					"ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Error);
				// Exit does not return early here, so the rest of this method still runs.
				Application.Exit();
			}
			
			// Options must be a SqlServerOptions, otherwise o is null and o.Instance throws. The
			// stored instance goes in at index 0, ahead of the sorted names.
			SqlServerOptions o = Selection.DBInstaller.Options as SqlServerOptions;
			if (!sqlServerList.Items.Contains(o.Instance))
				sqlServerList.Items.Insert(0, o.Instance);

			if(sqlServerList.Items.Count > 0) {
				sqlServerList.SelectedIndex = 0;
			} else {
				rbtnUseSql.Enabled = false;
				rbtnUseSql.Checked = false;
				sqlServerList.Enabled = false;
				rbtnManually.Checked = true;
			}
			// Overrides the index-0 selection. For example, found ["A","B"] with stored "B": index
			// 0 picks "A", then this line picks "B".
			sqlServerList.SelectedItem = o.Instance;

			dbOps.Visible = true;
			enumProgress.Visible = false;
			// Forward navigation is enabled again once loading is done.
			Wizard.EnableForwardNavigation(true);

			// Update visual
			Application.DoEvents();
			Application.DoEvents();
			Application.DoEvents();
		}

		#endregion

		#region Public functions

		/// <summary>
		/// Checking rbtnUseSql fires its handler, which enables the combo. This does not re-enable
		/// rbtnUseSql if Load disabled it; SetAllAvailable does.
		/// </summary>
		public void SetSqlServerOnly() {
			rbtnUseSql.Checked = true;
			rbtnManually.Enabled = false;
		}

		public void SetAllAvailable() {
			rbtnUseSql.Enabled = true;
			rbtnManually.Enabled = true;
		}

		#endregion

		/// <summary>
		/// Switching radios fires both handlers, so each acts only when its own button becomes
		/// checked.
		/// </summary>
		private void rbtnUseSql_CheckedChanged(object sender, System.EventArgs e) {
			if(rbtnUseSql.Checked)
				this.sqlServerList.Enabled = true;
		}

		private void rbtnManually_CheckedChanged(object sender, EventArgs e) {
			if(this.rbtnManually.Checked)
				this.sqlServerList.Enabled = false;
		}


		#region Public properties

		/// <summary>
		/// Uses Text rather than SelectedItem, so a name typed into the combo also counts.
		/// </summary>
		public string SqlServerName {
			get { return this.sqlServerList.Text; }
		}

		public bool IsManualDownloadChosen {
			get { return this.rbtnManually.Checked; }
		}

		#endregion

	}
}
