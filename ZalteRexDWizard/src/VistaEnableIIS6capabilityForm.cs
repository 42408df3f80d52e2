/*
 * Fixed message dialog with a single OK button that tells the user to turn on IIS 6 Management
 * Compatibility and run setup again as an administrator. It only informs, so the caller decides
 * what follows.
 */
using System.Drawing;
using System.Windows.Forms;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Tells a Windows Vista (or later) user to turn on IIS 6 compatibility, which setup needs.
	/// </summary>
	public class VistaEnableIIS6capabilityForm : Form
	{
		public VistaEnableIIS6capabilityForm()
		{
			Text = "ZalteRex .NET Installer";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(440, 150);
			Label label = new Label();
			label.SetBounds(12, 12, 416, 90);
			label.Text = "Setup cannot access IIS. On this version of Windows open Control Panel > Programs > "
				+ "Turn Windows features on or off, enable Internet Information Services > Web Management Tools > "
				+ "IIS 6 Management Compatibility (IIS Metabase and IIS 6 configuration compatibility), "
				+ "then run setup again as an administrator.";
			Button ok = new Button();
			ok.SetBounds(348, 112, 80, 26);
			ok.Text = "OK";
			// OK closes the modal dialog with DialogResult.OK. There is no Cancel button, but
			// closing the window yields Cancel.
			ok.DialogResult = DialogResult.OK;
			AcceptButton = ok;
			Controls.AddRange(new Control[] { label, ok });
		}
	}
}
