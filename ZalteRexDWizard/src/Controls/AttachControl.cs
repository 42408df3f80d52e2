/*
 * A wizard page that lets the user choose between storing attachments in the database or in a disk
 * folder, and keeps that choice in the shared Selection object. The radio button handlers write
 * AttachmentSaveMode and enable or disable the folder box and browse button, and each edit of the
 * folder box is copied, trimmed, into Selection.DirectoryStorage. On load, and whenever Selection
 * raises AttachmentModeChanged, the radio buttons and folder text are set again from Selection.
 * Validation runs through the Validating event or DoValidate and checks the folder only in file
 * mode, warning and cancelling on the first rule that fails.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using RenmeVio.ZalteRex.Service.Enums;

namespace ZalteRex.DWizard.Controls
{
	public class AttachControl : System.Windows.Forms.UserControl
	{
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.Button attachBrowseBtn;
		private System.Windows.Forms.TextBox attachFolderLoc;
		private System.Windows.Forms.Label label16;
		private System.Windows.Forms.RadioButton attachToFolder;
		private System.Windows.Forms.RadioButton attachInDB;
		private System.Windows.Forms.Label label13;
		private System.ComponentModel.Container components = null;
		private const string MSG_CHOOSE_ATTACH_FOLDER = "Choose the folder ZalteRex .NET will store your attachments to";
		private const string ERR_ATTACH_FOLDER_EMPTY = "You must specify the folder ZalteRex .NET will store your attachments to";
		private const string ERR_ATTACH_FOLDER_NOT_EXISTS = "The specified folder does not exist";
		private const string ERR_ROOT_DRIVE = "Using the root folder to store attachments is not supported";
		private const string ERR_APPLICATION_PATH = "Using the application folder to store attachments is not allowed";
		private const string ERR_RELATIVE_PATH = "Only absolute paths (i.e. C:\\inetpub\\wwwroot\\ZalteRex\\attachments) are allowed";
		/// <summary>
		/// Set by OnLeave and cleared by OnEnter or by the validating handler, so that validation
		/// is skipped once after focus leaves the control.
		/// </summary>
		private bool _isLeaving = false;
		/// <summary>
		/// Guards the mode-changed handler against running inside itself, because checking a radio
		/// button there writes Selection.AttachmentSaveMode again.
		/// </summary>
		private bool _isInAMCHandler = false;

		public AttachControl()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			Selection.AttachToDbEnabledChanged += new EventHandler(Instance_AttachToDbEnabledChanged);
			Selection.AttachmentModeChanged += new EventHandler(this.Instance_AttachmentModeChanged);
			this.Validating += new CancelEventHandler(AttachControl_Validating);
			this.Load += new EventHandler(AttachControl_Load);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.attachBrowseBtn = new System.Windows.Forms.Button();
			this.attachFolderLoc = new System.Windows.Forms.TextBox();
			this.label16 = new System.Windows.Forms.Label();
			this.attachToFolder = new System.Windows.Forms.RadioButton();
			this.attachInDB = new System.Windows.Forms.RadioButton();
			this.label13 = new System.Windows.Forms.Label();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.AddRange(new System.Windows.Forms.Control[] {
																					this.attachBrowseBtn,
																					this.attachFolderLoc,
																					this.label16,
																					this.attachToFolder,
																					this.attachInDB,
																					this.label13});
			this.groupBox2.Location = new System.Drawing.Point(0, 0);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(592, 312);
			this.groupBox2.TabIndex = 1;
			this.groupBox2.TabStop = false;
			this.groupBox2.Text = "Attachments";
			// 
			// attachBrowseBtn
			// 
			this.attachBrowseBtn.Enabled = false;
			this.attachBrowseBtn.Location = new System.Drawing.Point(424, 136);
			this.attachBrowseBtn.Name = "attachBrowseBtn";
			this.attachBrowseBtn.Size = new System.Drawing.Size(32, 23);
			this.attachBrowseBtn.TabIndex = 4;
			this.attachBrowseBtn.Text = "...";
			this.attachBrowseBtn.Click += new System.EventHandler(this.attachBrowseBtn_Click);
			// 
			// attachFolderLoc
			// 
			this.attachFolderLoc.Enabled = false;
			this.attachFolderLoc.Location = new System.Drawing.Point(152, 136);
			this.attachFolderLoc.MaxLength = 1024;
			this.attachFolderLoc.Name = "attachFolderLoc";
			this.attachFolderLoc.Size = new System.Drawing.Size(264, 20);
			this.attachFolderLoc.TabIndex = 3;
			this.attachFolderLoc.Text = "";
			this.attachFolderLoc.TextChanged += new System.EventHandler(this.attachFolderLoc_TextChanged);
			// 
			// label16
			// 
			this.label16.AutoSize = true;
			this.label16.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label16.Location = new System.Drawing.Point(32, 136);
			this.label16.Name = "label16";
			this.label16.Size = new System.Drawing.Size(102, 18);
			this.label16.TabIndex = 6;
			this.label16.Text = "Attachment folder";
			// 
			// attachToFolder
			// 
			this.attachToFolder.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.attachToFolder.Location = new System.Drawing.Point(16, 104);
			this.attachToFolder.Name = "attachToFolder";
			this.attachToFolder.Size = new System.Drawing.Size(320, 24);
			this.attachToFolder.TabIndex = 2;
			this.attachToFolder.Text = "Specify a folder on the disk drive";
			this.attachToFolder.CheckedChanged += new System.EventHandler(this.attachToFolder_CheckedChanged);
			// 
			// attachInDB
			// 
			this.attachInDB.Checked = true;
			this.attachInDB.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.attachInDB.Location = new System.Drawing.Point(16, 72);
			this.attachInDB.Name = "attachInDB";
			this.attachInDB.Size = new System.Drawing.Size(320, 24);
			this.attachInDB.TabIndex = 1;
			this.attachInDB.TabStop = true;
			this.attachInDB.Text = "Store attachments in ZalteRex .NET database";
			this.attachInDB.CheckedChanged += new System.EventHandler(this.attachInDB_CheckedChanged);
			// 
			// label13
			// 
			this.label13.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World);
			this.label13.Location = new System.Drawing.Point(8, 24);
			this.label13.Name = "label13";
			this.label13.Size = new System.Drawing.Size(560, 40);
			this.label13.TabIndex = 0;
			this.label13.Text = "ZalteRex .NET allows you to attach all sorts of documents to projects, tasks" +
				", bugs and requests. The system can be configured to store these assets in two s" +
				"eparate places.";
			// 
			// AttachControl
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.groupBox2});
			this.Name = "AttachControl";
			this.Size = new System.Drawing.Size(600, 320);
			this.groupBox2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		#region handlers
		/// <summary>
		/// When database storage becomes unavailable, the folder option is checked; its
		/// CheckedChanged handler then switches the mode to File and enables the folder inputs.
		/// </summary>
		private void Instance_AttachToDbEnabledChanged(object sender, EventArgs e)
		{
			this.attachInDB.Enabled = Selection.AttachToDbEnabled;
			if(!this.attachInDB.Enabled)this.attachToFolder.Checked = true;
		}

		/// <summary>
		/// Runs whenever this button's checked state changes in either direction; it does not read
		/// Checked.
		/// </summary>
		private void attachInDB_CheckedChanged(object sender, System.EventArgs e)
		{
			Selection.AttachmentSaveMode = AttachmentSaveModeID.Database;
			this.attachFolderLoc.Enabled=false;
			this.attachBrowseBtn.Enabled=false;
		}

		private void attachToFolder_CheckedChanged(object sender, System.EventArgs e)
		{
			Selection.AttachmentSaveMode = AttachmentSaveModeID.File;
			this.attachFolderLoc.Enabled=true;
			this.attachBrowseBtn.Enabled=true;
		}

		private void attachDisable_CheckedChanged(object sender, System.EventArgs e)
		{
			Selection.AttachmentSaveMode = AttachmentSaveModeID.Disabled;
			this.attachFolderLoc.Enabled=false;
			this.attachBrowseBtn.Enabled=false;
		}

		/// <summary>
		/// Stores the trimmed text, so "  D:\att  " becomes "D:\att"; validation trims again before
		/// checking.
		/// </summary>
		private void attachFolderLoc_TextChanged(object sender, System.EventArgs e)
		{
			Selection.DirectoryStorage = attachFolderLoc.Text.Trim();
		}

		/// <summary>
		/// The dialog opens at the install folder; on OK, assigning the text fires TextChanged,
		/// which updates DirectoryStorage, and on cancel nothing changes.
		/// </summary>
		private void attachBrowseBtn_Click(object sender, System.EventArgs e)
		{
			FolderBrowserDialog fd = new FolderBrowserDialog();
			fd.SelectedPath = Selection.InstallDir;
			fd.ShowNewFolderButton = true;
			fd.Description = MSG_CHOOSE_ATTACH_FOLDER;
			if(fd.ShowDialog() == DialogResult.OK)
			{
				this.attachFolderLoc.Text=fd.SelectedPath;
			}
		}
		#endregion

		/// <summary>
		/// Raises the Validating handlers directly with a fresh args object and returns true when
		/// none of them cancelled.
		/// </summary>
		public bool DoValidate()
		{
			System.ComponentModel.CancelEventArgs cancel = new System.ComponentModel.CancelEventArgs();
			this.OnValidating(cancel);
			return !cancel.Cancel;
		}

		private void AttachControl_Validating(object sender, CancelEventArgs e)
		{
			string msg="";

			// Skips checks while the application closes, the wizard goes back, or focus has just
			// left; clearing _isLeaving limits that skip to one validation.
			if(App.AppClosing || App.GoingBack || this._isLeaving)
			{
				_isLeaving = false;
				return;
			}
			
			// Rules run in order and the first failure wins: "docs\att" fails as relative, and
			// "C:\" passes the existence check but equals its own root, so it fails as a root
			// folder.
			if(Selection.AttachmentSaveMode==AttachmentSaveModeID.File)
			{
				if(this.attachFolderLoc.Text.Trim()=="")
				{
					e.Cancel=true;
					msg = ERR_ATTACH_FOLDER_EMPTY;
				}
				else if (!Path.IsPathRooted(this.attachFolderLoc.Text.Trim()))
				{
					msg = ERR_RELATIVE_PATH;
					e.Cancel = true;
				}
				else if (InstallerFileHelper.ComparePath(Selection.InstallDir, this.attachFolderLoc.Text))
				{
					msg = ERR_APPLICATION_PATH;
					e.Cancel = true;
				}
				else if(!Directory.Exists(this.attachFolderLoc.Text.Trim()))
				{
					e.Cancel=true;
					msg = ERR_ATTACH_FOLDER_NOT_EXISTS;
				}
				else if(Path.GetPathRoot(this.attachFolderLoc.Text.Trim())==this.attachFolderLoc.Text.Trim())
				{
					msg = ERR_ROOT_DRIVE;
					e.Cancel=true;
				}

			}

            // Only a cancelled validation sets msg, so in database mode no message is ever shown.
            if (e.Cancel)
            {
                MessageBox.Show(msg, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
		}

		private void AttachControl_Load(object sender, System.EventArgs e)
		{
			// Modes other than Database and File leave the radio buttons in their designer state,
			// with database storage checked.
			switch (Selection.AttachmentSaveMode)
			{
				case AttachmentSaveModeID.Database:
					this.attachInDB.Checked = true;
					break;
				case AttachmentSaveModeID.File:
					this.attachToFolder.Checked = true;
					this.attachFolderLoc.Text = Selection.DirectoryStorage;
					break;
			}
		}


		protected override void OnLeave(EventArgs e)
		{
			_isLeaving = true;
		}

		protected override void OnEnter(EventArgs e)
		{
			_isLeaving = false;
		}

		private void Instance_AttachmentModeChanged(object sender, System.EventArgs e)
		{
			if(this._isInAMCHandler)return;

			_isInAMCHandler = true;
			// Does the same work as the load handler, but inside the reentrancy guard.
			switch (Selection.AttachmentSaveMode)
			{
				case AttachmentSaveModeID.Database:
					this.attachInDB.Checked = true;
					break;
				case AttachmentSaveModeID.File:
					this.attachToFolder.Checked = true;
					this.attachFolderLoc.Text = Selection.DirectoryStorage;
					break;
			}
			_isInAMCHandler = false;
		}
	}
}
