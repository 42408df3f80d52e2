/*
 * Gets the database engine setup onto the machine and starts its service, splitting the work
 * between the UI thread and thread-pool threads. The setup file is downloaded into the startup
 * folder through a DownloadForm unless it is already there. After it runs, the engine's Setup.exe
 * runs from a fixed folder or one the user picks, using a generated Setup.ini. Complete, Aborted
 * and Selection.Instance.IsMsdeInstalled carry the outcome, because not every path raises the
 * events.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.Net;
using System.ServiceProcess;

namespace ZalteRex.DWizard.Database
{
	public class MSDEHelper
	{
		public event EventHandler DownloadStart;
		public event EventHandler DownloadFinished;
		public event EventHandler InstallStart;
		public event EventHandler InstallFinished;

		/// <summary>
		/// Dialogs and the wait form are marshalled onto the UI thread through this control, so its
		/// handle must exist.
		/// </summary>
		private Control _parent=null;
		/// <summary>
		/// Set when the attempt ends on any path; this is the reliable signal, since some paths
		/// raise no InstallFinished.
		/// </summary>
		private bool _Complete=false;
		private bool _abt=false;
		private delegate void _installMsde(string path);
		private const string FOLDER_DLG_DESCR = "Choose the folder where MSDE installation files are located";
		public const string MSDE_URL="http://www.msde-setup.example/msde_link.asp";
		public const string MSDE_DEBUG_URL="http://localhost/MSDE2000A.exe";
		public const string MSDE_MANUAL_INFO_URL="http://www.msde-setup.example/msde_download.asp";
		public const string MSDE_DEBUG_MANUAL_INFO_URL="http://devhost.example/msde_download.htm";
		public const string MSDE_SERVICE_NAME="MSSQLSERVER";
		public const string MSG_MSDE_NOTSTARTED = "Could not automatically start MSDE. Restart your computer and re-run ZalteRex .NET Setup";
		public const string MSG_NO_INET = "Internet connection is not available";
		/// <summary>
		/// Read once when the type initialises and written into Setup.ini as the administrator
		/// password.
		/// </summary>
		public static readonly string DEFAULT_SAPWD = Selection.MsdeSaPwd;
		private WaitForm frm=null;

		public MSDEHelper(Control parent)
		{
			this._parent=parent;
		}

		
		protected virtual void OnDownloadStart()
		{
			if (DownloadStart != null) DownloadStart(this, new EventArgs());
		}

		protected virtual void OnDownloadFinished()
		{
			if (DownloadFinished != null) DownloadFinished(this, new EventArgs());
		}

		protected virtual void OnInstallStart()
		{
			if (InstallStart != null) InstallStart(this, new EventArgs());
		}

		protected virtual void OnInstallFinished()
		{
			if (InstallFinished != null) InstallFinished(this, new EventArgs());
		}

		public bool Complete 
		{
			get { return this._Complete; }
		}

		public bool Aborted
		{
			get { return this._abt; }
		}

		private bool checkIsMsdeSetupPresent()
		{

            string msdeSetupFile = Path.Combine(App.StartupPath, "MSDE2000A.exe");

			return File.Exists(msdeSetupFile);

		}

		public void DownloadAndInstall()
		{
			// Without the file, the download starts on the calling thread; with it, startInstall
			// runs on a thread-pool thread so the caller is not blocked.
			if (!this.checkIsMsdeSetupPresent())
				this.startDownload();
			else
			{
				MethodInvoker mi = new MethodInvoker(this.startInstall);
				mi.BeginInvoke(null, null);
			}
		}

		private void startDownload()
		{
			DownloadForm df = new DownloadForm();
			df.Show();
			df.DownloadComplete += new ZalteRex.DWizard.DownloadForm.DownloadCompleteEventHandler(this.dn_DownloadComplete);
			this.OnDownloadStart();
			string url = App.DebugMode ? MSDEHelper.MSDE_DEBUG_URL : MSDEHelper.MSDE_URL;

			if(this.checkInternetConnection(url))
			{
				df.Download(url, App.StartupPath + "\\MSDE2000A.exe");
			}
			else
			{
				// With no connection the form is closed and the attempt ends as aborted, raising
				// DownloadFinished but no install events.
				MessageBox.Show(MSDEHelper.MSG_NO_INET, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Error);
				df.Close();
				this._abt=true;
				Selection.Instance.IsMsdeInstalled=false;
				this._Complete=true;
				this.OnDownloadFinished();
			}
		}

		private void dn_DownloadComplete(bool wasDownloadAborted)
		{
			this.OnDownloadFinished();
			this._abt=wasDownloadAborted;
			string setupFile = Path.Combine(App.StartupPath, "MSDE2000A.exe");
			// A finished download that fails the signature check is deleted and counted as
			// aborted, so it is never run.
			if (!this._abt && !Helpers.Database.MSDEHelper.IsFileSigned(setupFile))
			{
				if (File.Exists(setupFile)) File.Delete(setupFile);
				this._abt=true;
			}
			if (!this._abt)
			{
				MethodInvoker mi = new MethodInvoker(this.startInstall);
				mi.BeginInvoke(null, null);
			}
			else
			{
				this._Complete=true;
				Selection.Instance.IsMsdeInstalled=false;
			}
		}


		private void startInstall()
		{
			this.OnInstallStart();
			ProcessStartInfo pi = new ProcessStartInfo(Path.Combine(App.StartupPath,"MSDE2000A.exe"));
			pi.UseShellExecute=false;
			Process pr=Process.Start(pi);
			pr.WaitForExit();
           
			// The engine's files are expected in this folder after the setup file above exits; if
			// Setup\Sql2000.msi is missing, the user is asked for the folder.
			string dir="C:\\MSDERelA";
			if(File.Exists(Path.Combine(dir,"Setup\\Sql2000.msi")))
			{
				this.installMsde(dir);
			}
			else
			{
				// Invoke blocks this worker until the dialog loop ends, since the folder dialog
				// must run on the UI thread.
				_parent.Invoke(new MethodInvoker(this.browseForMsde));
			}
		}

		private void browseForMsde()
		{
			string path=string.Empty;
			bool fileExists=false;
			FolderBrowserDialog fd = new FolderBrowserDialog();
			fd.Description=MSDEHelper.FOLDER_DLG_DESCR;
			fd.ShowNewFolderButton=false;
			// Loops until the chosen folder holds Setup\Sql2000.msi; cancelling ends the attempt
			// as aborted and raises InstallFinished.
			while(!fileExists)
			{
				if(fd.ShowDialog()==DialogResult.OK)
				{
					path=fd.SelectedPath;
					fileExists=File.Exists(path+"\\Setup\\Sql2000.msi");
				}
				else
				{
					this._Complete=true;
					this._abt=true;
					Selection.Instance.IsMsdeInstalled=false;
					this.OnInstallFinished();
					return;
				}
			}

			_installMsde mi = new _installMsde(installMsde);
			mi.BeginInvoke(path,null, null);
		}

		private void installMsde(string installFrom)
		{
			string fname=Path.Combine(installFrom,"Setup.ini");
			// CreateNew throws if the file exists, so any older Setup.ini is removed first.
			if(File.Exists(fname))File.Delete(fname);
			FileStream fs = new FileStream(fname, FileMode.CreateNew);
			StreamWriter sw = new StreamWriter(fs);
			sw.WriteLine("[Options]");
			sw.WriteLine("SECURITYMODE=SQL");
			sw.WriteLine("SAPWD=" + DEFAULT_SAPWD);
			sw.Close();
			fs.Close();

			ProcessStartInfo pi = new ProcessStartInfo(Path.Combine(installFrom,"Setup.exe"));
			pi.UseShellExecute=false;
			Process pr=Process.Start(pi);
			pr.WaitForExit();
			// The file holding the password is deleted once setup exits, whatever the outcome.
			File.Delete(fname);
			int exitCode = pr.ExitCode;
			// Only exit code 1602 counts as aborted; every other code is treated as installed and
			// the service is started.
			if (exitCode == 1602)
			{
				this._abt=true;
				Selection.Instance.IsMsdeInstalled = false;
			}
			else
			{
				this._abt=false;
				this.startMsdeService();
				Selection.Instance.IsMsdeInstalled = true;
			}


			this._Complete=true;
			this.OnInstallFinished();
		}

		private void showWaitForm()
		{
			this.frm = new WaitForm();
			this.frm.Message = "Starting MSDE service";
			this.frm.Show();
			// Pumps pending messages so the form is painted before Invoke returns to the worker
			// thread.
			Application.DoEvents();
			Application.DoEvents();
			Application.DoEvents();
		}


		private void closeWaitForm()
		{
			if(frm!=null)
			{
				this.frm.Close();
				Application.DoEvents();
				Application.DoEvents();
				Application.DoEvents();
			}
		}

		private void errorMsdeNotStarted()
		{
			MessageBox.Show(MSDEHelper.MSG_MSDE_NOTSTARTED, 
						   "ZalteRex .NET Deployment Wizard", 
						   MessageBoxButtons.OK, 
						   MessageBoxIcon.Error);
		}

		private void startMsdeService()
		{
			ServiceController sc = new ServiceController(MSDE_SERVICE_NAME);
			sc.Refresh();
			// Only a stopped service is started; any other status, pending ones included, is left
			// alone.
			if(sc.Status == ServiceControllerStatus.Stopped)
			{
				_parent.Invoke(new MethodInvoker(this.showWaitForm), null);
				sc.Start();
				// Waits up to one minute; a timeout is swallowed and the refreshed status decides
				// whether the error message appears.
				System.TimeSpan ts = new TimeSpan(0,1,0);
				try
				{
					sc.WaitForStatus(ServiceControllerStatus.Running, ts);
				}
				catch (System.ServiceProcess.TimeoutException)
				{
				}
				sc.Refresh();
				if(sc.Status!=ServiceControllerStatus.Running)this.errorMsdeNotStarted();
				_parent.Invoke(new MethodInvoker(this.closeWaitForm), null);
			}
		}

		private bool checkInternetConnection(string url)
		{
			Uri uri = new Uri(url);
			WebRequest wr = WebRequest.Create(uri);
			WebResponse resp=null;
			try 
			{
				// The probe is a full request to the same URL, closed at once; any exception
				// counts as no connection.
				resp=wr.GetResponse();
				resp.Close();
				return true;
			}
			catch
			{
			    return false;
			}
		}

	}
}
