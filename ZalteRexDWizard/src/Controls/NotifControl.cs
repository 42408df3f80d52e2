/*
 * A wizard page for e-mail notification settings. Each edit copies its field into the matching
 * Selection property, trimmed except for the password. Load copies those properties back into the
 * fields, and LostFocus writes every field again. Validating keeps the user on the page with a
 * warning while required fields are missing or passwords differ, except when App reports closing
 * or going back. The enableNotif box gates the whole settings panel, and withSMTP gates the
 * credential boxes.
 */
namespace ZalteRex.DWizard.Controls {
	
	using System;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Drawing;

	/// <summary>
	/// This user control is for the notification settings
	/// </summary>
	public class NotifControl : System.Windows.Forms.UserControl {

		/// <summary>
		/// These messages are shown by Validating, one at a time.
		/// </summary>
		private const string ERR_PWD_NOT_MATCH				= "Passwords do not match";
		private const string ERR_SERVER_REQUIRED			= "You must specify server name or IP address";
		private const string ERR_USER_REQUIRED				= "You must specify user name to perform SMTP authentication";
		private const string ERR_FROMADDRESS_REQUIRED		= "You must specify at least the 'From address' field";

		private System.Windows.Forms.TextBox emailPassword;
		private System.Windows.Forms.Label label12;
		private System.Windows.Forms.TextBox emailUserName;
		private System.Windows.Forms.Label label11;
		private System.Windows.Forms.TextBox emailServer;
		private System.Windows.Forms.Label label10;
		private System.Windows.Forms.CheckBox withSMTP;
		private System.Windows.Forms.CheckBox enableNotif;
		private System.Windows.Forms.Panel notifSettings;
		private System.Windows.Forms.TextBox emailConfPass;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox fromAddress;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox fromName;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label labelEmailServerSettings;

		private System.ComponentModel.Container components = null;

		
		public NotifControl() {
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			// Hooked here rather than in InitializeComponent; Load is hooked there.
			this.Validating += new CancelEventHandler(NotifControl_Validating);
			this.LostFocus += new System.EventHandler(this.NotifControl_LostFocus);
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
			this.notifSettings = new System.Windows.Forms.Panel();
			this.labelEmailServerSettings = new System.Windows.Forms.Label();
			this.fromName = new System.Windows.Forms.TextBox();
			this.label3 = new System.Windows.Forms.Label();
			this.fromAddress = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.emailConfPass = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.emailPassword = new System.Windows.Forms.TextBox();
			this.label12 = new System.Windows.Forms.Label();
			this.emailUserName = new System.Windows.Forms.TextBox();
			this.label11 = new System.Windows.Forms.Label();
			this.emailServer = new System.Windows.Forms.TextBox();
			this.label10 = new System.Windows.Forms.Label();
			this.withSMTP = new System.Windows.Forms.CheckBox();
			this.enableNotif = new System.Windows.Forms.CheckBox();
			this.notifSettings.SuspendLayout();
			this.SuspendLayout();
			// 
			// notifSettings
			// 
			this.notifSettings.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.notifSettings.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(247)), ((System.Byte)(248)), ((System.Byte)(249)));
			this.notifSettings.Controls.Add(this.labelEmailServerSettings);
			this.notifSettings.Controls.Add(this.fromName);
			this.notifSettings.Controls.Add(this.label3);
			this.notifSettings.Controls.Add(this.fromAddress);
			this.notifSettings.Controls.Add(this.label2);
			this.notifSettings.Controls.Add(this.emailConfPass);
			this.notifSettings.Controls.Add(this.label1);
			this.notifSettings.Controls.Add(this.emailPassword);
			this.notifSettings.Controls.Add(this.label12);
			this.notifSettings.Controls.Add(this.emailUserName);
			this.notifSettings.Controls.Add(this.label11);
			this.notifSettings.Controls.Add(this.emailServer);
			this.notifSettings.Controls.Add(this.label10);
			this.notifSettings.Controls.Add(this.withSMTP);
			this.notifSettings.Enabled = false;
			this.notifSettings.Font = new System.Drawing.Font("Tahoma", 8.25F);
			this.notifSettings.Location = new System.Drawing.Point(8, 40);
			this.notifSettings.Name = "notifSettings";
			this.notifSettings.Size = new System.Drawing.Size(528, 285);
			this.notifSettings.TabIndex = 3;
			this.notifSettings.TabStop = false;
			this.notifSettings.Enter += new System.EventHandler(this.notifSettings_Enter);
			// 
			// labelEmailServerSettings
			// 
			this.labelEmailServerSettings.AutoSize = true;
			this.labelEmailServerSettings.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World, ((System.Byte)(204)));
			this.labelEmailServerSettings.Location = new System.Drawing.Point(8, 19);
			this.labelEmailServerSettings.Name = "labelEmailServerSettings";
			this.labelEmailServerSettings.Size = new System.Drawing.Size(146, 14);
			this.labelEmailServerSettings.TabIndex = 18;
			this.labelEmailServerSettings.Text = "E-mail Server Settings:";
			// 
			// fromName
			// 
			this.fromName.Location = new System.Drawing.Point(291, 115);
			this.fromName.MaxLength = 50;
			this.fromName.Name = "fromName";
			this.fromName.Size = new System.Drawing.Size(217, 21);
			this.fromName.TabIndex = 17;
			this.fromName.Text = "ZalteRex .NET Notification System";
			this.fromName.TextChanged += new System.EventHandler(this.fromName_TextChanged);
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(291, 99);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(69, 13);
			this.label3.TabIndex = 16;
			this.label3.Text = "\'From\' Name:";
			// 
			// fromAddress
			// 
			this.fromAddress.Location = new System.Drawing.Point(11, 115);
			this.fromAddress.MaxLength = 50;
			this.fromAddress.Name = "fromAddress";
			this.fromAddress.Size = new System.Drawing.Size(256, 21);
			this.fromAddress.TabIndex = 15;
			this.fromAddress.Text = "epnotifier@yourdomain.com";
			this.fromAddress.TextChanged += new System.EventHandler(this.fromAddress_TextChanged);
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(11, 99);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(112, 13);
			this.label2.TabIndex = 14;
			this.label2.Text = "\'From\' E-mail Address:";
			// 
			// emailConfPass
			// 
			this.emailConfPass.Enabled = false;
			this.emailConfPass.Location = new System.Drawing.Point(291, 243);
			this.emailConfPass.MaxLength = 50;
			this.emailConfPass.Name = "emailConfPass";
			this.emailConfPass.PasswordChar = '*';
			this.emailConfPass.Size = new System.Drawing.Size(217, 21);
			this.emailConfPass.TabIndex = 6;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(291, 227);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(97, 13);
			this.label1.TabIndex = 13;
			this.label1.Text = "Confirm password:";
			// 
			// emailPassword
			// 
			this.emailPassword.Enabled = false;
			this.emailPassword.Location = new System.Drawing.Point(11, 243);
			this.emailPassword.MaxLength = 50;
			this.emailPassword.Name = "emailPassword";
			this.emailPassword.PasswordChar = '*';
			this.emailPassword.Size = new System.Drawing.Size(256, 21);
			this.emailPassword.TabIndex = 5;
			this.emailPassword.TextChanged += new System.EventHandler(this.emailPassword_TextChanged);
			// 
			// label12
			// 
			this.label12.AutoSize = true;
			this.label12.Location = new System.Drawing.Point(11, 227);
			this.label12.Name = "label12";
			this.label12.Size = new System.Drawing.Size(57, 13);
			this.label12.TabIndex = 5;
			this.label12.Text = "Password:";
			// 
			// emailUserName
			// 
			this.emailUserName.Enabled = false;
			this.emailUserName.Location = new System.Drawing.Point(11, 203);
			this.emailUserName.MaxLength = 50;
			this.emailUserName.Name = "emailUserName";
			this.emailUserName.Size = new System.Drawing.Size(256, 21);
			this.emailUserName.TabIndex = 4;
			this.emailUserName.TextChanged += new System.EventHandler(this.emailUserName_TextChanged);
			// 
			// label11
			// 
			this.label11.AutoSize = true;
			this.label11.Location = new System.Drawing.Point(11, 187);
			this.label11.Name = "label11";
			this.label11.Size = new System.Drawing.Size(62, 13);
			this.label11.TabIndex = 3;
			this.label11.Text = "User name:";
			// 
			// emailServer
			// 
			this.emailServer.Location = new System.Drawing.Point(11, 67);
			this.emailServer.MaxLength = 50;
			this.emailServer.Name = "emailServer";
			this.emailServer.Size = new System.Drawing.Size(256, 21);
			this.emailServer.TabIndex = 2;
			this.emailServer.TextChanged += new System.EventHandler(this.emailServer_TextChanged);
			// 
			// label10
			// 
			this.label10.AutoSize = true;
			this.label10.Location = new System.Drawing.Point(11, 51);
			this.label10.Name = "label10";
			this.label10.Size = new System.Drawing.Size(168, 13);
			this.label10.TabIndex = 0;
			this.label10.Text = "SMTP Server name or IP address:";
			// 
			// withSMTP
			// 
			this.withSMTP.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.withSMTP.Location = new System.Drawing.Point(11, 155);
			this.withSMTP.Name = "withSMTP";
			this.withSMTP.Size = new System.Drawing.Size(320, 24);
			this.withSMTP.TabIndex = 3;
			this.withSMTP.Text = "Perform SMTP authentication";
			this.withSMTP.CheckedChanged += new System.EventHandler(this.withSMTP_CheckedChanged);
			// 
			// enableNotif
			// 
			this.enableNotif.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World);
			this.enableNotif.Location = new System.Drawing.Point(8, 8);
			this.enableNotif.Name = "enableNotif";
			this.enableNotif.Size = new System.Drawing.Size(320, 24);
			this.enableNotif.TabIndex = 1;
			this.enableNotif.Text = "Enable the Notification System";
			this.enableNotif.CheckedChanged += new System.EventHandler(this.enableNotif_CheckedChanged);
			// 
			// NotifControl
			// 
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.notifSettings);
			this.Controls.Add(this.enableNotif);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F);
			this.Name = "NotifControl";
			this.Size = new System.Drawing.Size(544, 328);
			this.Load += new System.EventHandler(this.NotifControl_Load);
			this.notifSettings.ResumeLayout(false);
			this.notifSettings.PerformLayout();
			this.ResumeLayout(false);

		}

		/// <summary>
		/// The DesignMode guard keeps the designer from writing to Selection.
		/// </summary>
		private void enableNotif_CheckedChanged(object sender, System.EventArgs e) {
			if(!DesignMode) {
				this.notifSettings.Enabled = enableNotif.Checked;
				Selection.NotificationsEnabled = enableNotif.Checked;
			}
		}

		private void withSMTP_CheckedChanged(object sender, System.EventArgs e) {
			if(!DesignMode) {
				this.emailUserName.Enabled = withSMTP.Checked;
				this.emailPassword.Enabled = withSMTP.Checked;
				this.emailConfPass.Enabled = withSMTP.Checked;
				
				Selection.NotificationsPerformSMTP = withSMTP.Checked; 
			}
		}

		private void emailServer_TextChanged(object sender, System.EventArgs e) {
			if(!DesignMode) {
				Selection.NotificationsEmailServer = emailServer.Text.Trim();
			}
		}

		private void emailUserName_TextChanged(object sender, System.EventArgs e) {
			if(!DesignMode) {
				Selection.NotificationsEmailUser = emailUserName.Text.Trim();
			}
		}

		/// <summary>
		/// The password is stored untrimmed, matching the raw comparison made in Validating.
		/// </summary>
		private void emailPassword_TextChanged(object sender, System.EventArgs e) {
			if (!DesignMode) {
				Selection.NotificationsEmailPassword = emailPassword.Text;
			}
		}

		/// <summary>
		/// Each failed check overwrites msg, so only the last failure is reported. The priority is
		/// password mismatch, then user, then from address, then server. Example: an empty server
		/// with mismatched passwords shows "Passwords do not match".
		/// </summary>
		private void NotifControl_Validating(object sender, CancelEventArgs e) {
			string msg = "";

			if(App.AppClosing || App.GoingBack)
				return;

			if(enableNotif.Checked) {
				if(this.emailServer.Text.Trim() == "") {
					e.Cancel = true;
					msg = ERR_SERVER_REQUIRED;
				}
				if(this.fromAddress.Text.Trim() == "") {
					e.Cancel = true;
					msg = ERR_FROMADDRESS_REQUIRED;
				}
				if(withSMTP.Checked) {
					if(this.emailUserName.Text.Trim() == "") {
						e.Cancel = true;
						msg = ERR_USER_REQUIRED;
					}
					// The texts are compared untrimmed, so two empty boxes pass.
					if(this.emailPassword.Text != this.emailConfPass.Text) {
						e.Cancel = true;
						msg = ERR_PWD_NOT_MATCH;
					}
				}
			}

			if(e.Cancel) {
				MessageBox.Show(msg, "ZalteRex .NET Deployment Wizard",
					MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Clearing the box leaves the previous Selection value in place; only LostFocus writes an
		/// empty one.
		/// </summary>
		private void fromAddress_TextChanged(object sender, System.EventArgs e) {
			if(fromAddress.Text.Trim() != "")
				Selection.NotificationsFromAddress = fromAddress.Text.Trim();
		}

		private void fromName_TextChanged(object sender, System.EventArgs e) {
			if(fromName.Text.Trim() != "")
				Selection.NotificationsFromName = fromName.Text.Trim();
		}

		/// <summary>
		/// Unlike the TextChanged handlers, this writes empty values too. It also resyncs the
		/// panel's enabled state with the checkbox.
		/// </summary>
		private void NotifControl_LostFocus(object sender, System.EventArgs e) {
			Selection.NotificationsFromName = fromName.Text.Trim();
			Selection.NotificationsFromAddress = fromAddress.Text.Trim();

			Selection.NotificationsEmailPassword = emailPassword.Text;
			Selection.NotificationsEmailUser = emailUserName.Text.Trim();
			Selection.NotificationsEmailServer = emailServer.Text.Trim();
			Selection.NotificationsPerformSMTP = withSMTP.Checked;
			notifSettings.Enabled = enableNotif.Checked;
		}

		private void notifSettings_Enter(object sender, System.EventArgs e) {
		
		}

		/// <summary>
		/// Setting each Text fires the TextChanged handlers, which write the same values back. A
		/// checkbox fires its handler only if the value actually changes, so the credential boxes
		/// and panel keep their designer-disabled state when the stored flags are false.
		/// </summary>
		private void NotifControl_Load(object sender, System.EventArgs e) {
			fromName.Text = Selection.NotificationsFromName;
			fromAddress.Text = Selection.NotificationsFromAddress;

			emailPassword.Text = Selection.NotificationsEmailPassword;
			emailUserName.Text = Selection.NotificationsEmailUser;
			emailServer.Text = Selection.NotificationsEmailServer;
			withSMTP.Checked = Selection.NotificationsPerformSMTP;
			enableNotif.Checked = Selection.NotificationsEnabled;
		}
	}
}
