/*
 * Modal licence-agreement dialog whose Accept button stays disabled until the agreement box is
 * ticked. The buttons' DialogResult values close the form, so the caller reads OK or Cancel from
 * ShowDialog.
 */
using System.Drawing;
using System.Windows.Forms;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// The licence agreement: Accept closes with OK, Cancel (or closing the window) with Cancel.
	/// </summary>
	public class LicenseForm : Form
	{
		private readonly TextBox text = new TextBox();
		private readonly CheckBox agree = new CheckBox();
		private readonly Button accept = new Button();
		private readonly Button cancel = new Button();

		public LicenseForm()
		{
			Text = "ZalteRex .NET - License Agreement";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(520, 400);
			text.Multiline = true;
			text.ReadOnly = true;
			text.ScrollBars = ScrollBars.Vertical;
			text.SetBounds(12, 12, 496, 306);
			text.Text = "Please read the license agreement of ZalteRex .NET. The software is licensed, not sold; "
				+ "it runs under the terms of the license you purchased or of the trial license.";
			agree.SetBounds(12, 326, 496, 20);
			agree.Text = "I accept the terms of the license agreement";
			// Unticking the box disables Accept again, so OK can only be chosen while the box is
			// ticked.
			agree.CheckedChanged += delegate { accept.Enabled = agree.Checked; };
			accept.SetBounds(340, 360, 80, 26);
			accept.Text = "Accept";
			accept.Enabled = false;
			accept.DialogResult = DialogResult.OK;
			cancel.SetBounds(428, 360, 80, 26);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			// Enter and Esc map to Accept and Cancel, and closing the window also returns Cancel.
			AcceptButton = accept;
			CancelButton = cancel;
			Controls.AddRange(new Control[] { text, agree, accept, cancel });
		}
	}
}
