using System.Drawing;
using System.Windows.Forms;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Small borderless window with a message, shown while a long step runs.
	/// </summary>
	public class WaitForm : Form
	{
		private readonly Label label = new Label();

		public WaitForm()
		{
			FormBorderStyle = FormBorderStyle.FixedDialog;
			ControlBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(320, 70);
			Text = "ZalteRex .NET Deployment Wizard";
			label.Dock = DockStyle.Fill;
			label.TextAlign = ContentAlignment.MiddleCenter;
			Controls.Add(label);
		}

		public string Message
		{
			get { return label.Text; }
			set { label.Text = value; }
		}
	}
}
