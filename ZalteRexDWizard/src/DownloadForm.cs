/*
 * Shows a fixed dialog that downloads one file asynchronously through a WebClient and mirrors its
 * progress in a bar and a kilobyte label. Download starts the transfer, and Cancel asks the client
 * to stop. However the transfer ends, the completion handler shows any error, closes the form and
 * raises DownloadComplete with true for a cancelled or failed download.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Net;
using System.Windows.Forms;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Downloads one file with a progress bar and a Cancel button; DownloadComplete tells whether
	/// the download was aborted (cancelled or failed).
	/// </summary>
	public class DownloadForm : Form
	{
		public delegate void DownloadCompleteEventHandler(bool wasDownloadAborted);
		public event DownloadCompleteEventHandler DownloadComplete;

		private readonly ProgressBar progress = new ProgressBar();
		private readonly Label status = new Label();
		private readonly Button cancel = new Button();
		private readonly WebClient client = new WebClient();

		public DownloadForm()
		{
			Text = "ZalteRex .NET Deployment Wizard - downloading";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(380, 100);
			status.SetBounds(12, 10, 356, 18);
			progress.SetBounds(12, 32, 356, 20);
			cancel.SetBounds(288, 64, 80, 24);
			cancel.Text = "Cancel";
			cancel.Click += delegate { client.CancelAsync(); };
			Controls.AddRange(new Control[] { status, progress, cancel });
			client.DownloadProgressChanged += delegate(object s, DownloadProgressChangedEventArgs e)
			{
				progress.Value = e.ProgressPercentage;
				// Integer division by 1024 truncates, so 1,500 of 3,000 bytes shows "1 of 2 KB".
				// When no length is reported, TotalBytesToReceive is -1 and the total shows 0.
				status.Text = string.Format("{0:N0} of {1:N0} KB", e.BytesReceived / 1024, e.TotalBytesToReceive / 1024);
			};
			client.DownloadFileCompleted += client_DownloadFileCompleted;
		}

		public void Download(string url, string path)
		{
			status.Text = url;
			client.DownloadFileAsync(new Uri(url), path);
		}

		private void client_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
		{
			bool aborted = e.Cancelled || e.Error != null;
			if (e.Error != null)
				MessageBox.Show(e.Error.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			// The form closes before the event is raised, so subscribers run after the dialog is
			// gone.
			Close();
			if (DownloadComplete != null)
				DownloadComplete(aborted);
		}
	}
}
