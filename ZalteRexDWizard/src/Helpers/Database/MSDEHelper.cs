/*
 * Gets MSDE onto the machine and running. It downloads the setup program unless it already exists
 * at EnvironmentHelper.MSDESetupPath, checks the download's signature with WinVerifyTrust, and
 * runs the program to unpack the files. It then runs Setup.exe with a generated Setup.ini that
 * selects SQL authentication and the sa password. Unpacking and installing run on thread-pool
 * threads started with delegate BeginInvoke, while the folder dialog and the wait form are
 * marshalled through the parent control's Invoke. Four events report progress, and Complete,
 * Aborted and Selection.IsMsdeInstalled record the outcome; InstallFinished can fire on a worker
 * thread.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.ServiceProcess;

using ZalteRex.DWizard;

namespace ZalteRex.DWizard.Helpers.Database
{
	/// <summary>
	/// Summary description for MSDEHelper.
	/// </summary>
	public class MSDEHelper
	{
		#region Constants
        const string FOLDER_DLG_DESCR = "Choose the folder where MSDE installation files are located";

        // URL for MSDE download
        public const string MSDE_URL = "http://www.setup-downloads.example/msde_link.asp";
        public const string MSDE_DEBUG_URL = "http://dev-server.example/MSDE2000A.exe";

		// URL for manual download information
		public const string MSDE_MANUAL_INFO_URL = "http://www.setup-downloads.example/msde_download.asp";
		public const string MSDE_DEBUG_MANUAL_INFO_URL = "http://test-server.example/msde_download.htm";

		// service name
		public const string MSDE_SERVICE_NAME = "MSSQLSERVER";

		// message about unsuccessful MSDE start
		public const string MSG_MSDE_NOTSTARTED = "Could not automatically start MSDE. Restart your computer and re-run ZalteRex .NET Setup";

		// message about unavailable internet connection
		public const string MSG_NO_INET = "Internet connection is not available";

		// sa password: the one Selection made for this run
		public static readonly string DEFAULT_SAPWD = Selection.MsdeSaPwd;
		#endregion

		#region Internal members
		// parent control
		private Control _parent = null;
		// complete flag
		private bool _Complete = false;
		// abort flag
		private bool _abt = false;
		// instance of the wait form
		private WaitForm frm = null;
		#endregion

		#region Constructor
		/// <summary>
		/// The parent's Invoke is what puts the folder dialog and the wait form on its UI thread,
		/// so it must be a control whose handle has been created.
		/// </summary>
		public MSDEHelper(Control parent)
		{
			_parent = parent;
		}
		#endregion

		#region Events
		#region DownloadStart
		public event EventHandler DownloadStart;
		protected virtual void OnDownloadStart()
		{
			if(DownloadStart != null)
				DownloadStart(this, new EventArgs());
		}
		#endregion
		#region DownloadFinished
		public event EventHandler DownloadFinished;
		protected virtual void OnDownloadFinished()
		{
			if(DownloadFinished != null)
				DownloadFinished(this, new EventArgs());
		}
		#endregion
		#region InstallStart
		public event EventHandler InstallStart;
		protected virtual void OnInstallStart()
		{
			if(InstallStart != null)
				InstallStart(this, new EventArgs());
		}
		#endregion
		#region InstallFinished
		public event EventHandler InstallFinished;
		protected virtual void OnInstallFinished()
		{
			if(InstallFinished != null)
				InstallFinished(this, new EventArgs());
		}
		#endregion
		#endregion

		#region Prpoperties
		/// <summary>
		/// Set where the flow ends, either after Setup.exe exits or on an abort path; Aborted then
		/// tells which.
		/// </summary>
		public bool Complete
		{
			get
			{
				return _Complete;
			}
		}
		public bool Aborted
		{
			get
			{
				return _abt;
			}
		}
		#endregion // Properties

		#region Methods
		private bool checkIsMsdeSetupPresent()
		{
			return File.Exists(EnvironmentHelper.MSDESetupPath);
		}
		/// <summary>
		/// When the setup file is already present, the download is skipped and unpacking starts at
		/// once.
		/// </summary>
		public void DownloadAndInstall()
		{
			if (!checkIsMsdeSetupPresent())
				startDownload();
			else
			{
				MethodInvoker mi = new MethodInvoker(startInstall);
				// Runs startInstall on a thread-pool thread, so this call returns before the
				// installer process finishes.
				mi.BeginInvoke(null, null);
			}
		}
		private void startDownload()
		{
			// instantiate the files downloader
			DownloadForm download = new DownloadForm();
			download.Show();
			// The handler is attached before Download is called, so the completion cannot be
			// raised before anyone listens.
			download.DownloadComplete += new ZalteRex.DWizard.DownloadForm.DownloadCompleteEventHandler(dn_DownloadComplete);
			OnDownloadStart();

            // App.DebugMode switches both the connectivity check and the download to the debug
            // address.
            string currURL = App.DebugMode ? MSDE_DEBUG_URL : MSDE_URL;
            
			// check internet connection
            if (checkInternetConnection(currURL))
                // start download
                download.Download(currURL, EnvironmentHelper.MSDESetupPath);
			else
			{
				MessageBox.Show(MSG_NO_INET, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Error);
				// Closing the dialog here does not raise DownloadComplete, so this branch records
				// the abort and raises DownloadFinished itself.
				download.Close();
				_abt = true;
				Selection.IsMsdeInstalled = false;
				_Complete = true;
				OnDownloadFinished();
			}
		}
		private void dn_DownloadComplete(bool wasDownloadAborted)
		{
			OnDownloadFinished();
			_abt = wasDownloadAborted;
			// A downloaded file whose signature check fails is deleted. Without that, the next
			// DownloadAndInstall would find it through checkIsMsdeSetupPresent and run it.
			if (!_abt && !IsFileSigned(EnvironmentHelper.MSDESetupPath))
			{
				if (File.Exists(EnvironmentHelper.MSDESetupPath)) File.Delete(EnvironmentHelper.MSDESetupPath);
				_abt = true;
			}
			if (!_abt)
			{
                // start installation
				MethodInvoker mi = new MethodInvoker(startInstall);
				mi.BeginInvoke(null, null);
			}
			else
			{
				_Complete = true;
				Selection.IsMsdeInstalled = false;
			}
		}
		private void startInstall()
		{
			OnInstallStart();
			// run MSDE installer
			ProcessStartInfo pi = new ProcessStartInfo(EnvironmentHelper.MSDESetupPath);
			// Runs the executable directly. WaitForExit then blocks this worker thread until the
			// unpacker closes.
			pi.UseShellExecute = false;
			Process p = Process.Start(pi);
			p.WaitForExit();

			// Files are looked for first in this fixed folder. Only when Setup\Sql2000.msi is
			// missing there is the user asked to browse.
			string installPath = @"C:\MSDERelA";
			if (File.Exists(Path.Combine(installPath, @"Setup\Sql2000.msi")))
			{
				installMsde(installPath);
			}
			else
			{
				// Invoke blocks this worker until browseForMsde returns, and runs the dialog on
				// the parent's UI thread.
				_parent.Invoke(new MethodInvoker(browseForMsde));
			}
		}

		private void browseForMsde()
		{
			string installPath = string.Empty;
			bool isSetupFileAvailable = false;
			FolderBrowserDialog dlg = new FolderBrowserDialog();
			dlg.Description = FOLDER_DLG_DESCR;
			dlg.ShowNewFolderButton = false;
			// Repeats until the chosen folder holds Setup\Sql2000.msi. For example, picking
			// C:\MSDE checks C:\MSDE\Setup\Sql2000.msi. Cancelling the dialog ends the whole flow
			// as aborted.
			while (!isSetupFileAvailable)
			{
				if (dlg.ShowDialog() == DialogResult.OK)
				{
					installPath = dlg.SelectedPath;
					isSetupFileAvailable = File.Exists(installPath + @"\Setup\Sql2000.msi");
				}
				else
				{
					_Complete = true;
					_abt = true;
					Selection.IsMsdeInstalled = false;
					OnInstallFinished();
					return;
				}
			}
			
			_installMsde d = new _installMsde(installMsde);
			// Installing is handed to a thread-pool thread, so the UI thread is free again once
			// the folder is chosen.
			d.BeginInvoke(installPath,null,null);
		}

		private void installMsde(string installFrom)
		{
			// delete the Setup.ini file if it exists
			string setupINI = Path.Combine(installFrom, "Setup.ini");
			// The old file must go first, because FileMode.CreateNew throws when the file already
			// exists.
			if (File.Exists(setupINI))
				File.Delete(setupINI);
			// create a text file - this file will be accessed from the MSDE installer
			FileStream fs = new FileStream(setupINI, FileMode.CreateNew);
			StreamWriter writer = new StreamWriter(fs);
			writer.WriteLine("[Options]");
			writer.WriteLine("SECURITYMODE=SQL");
			// DEFAULT_SAPWD is read from Selection.MsdeSaPwd once, when the class is first used;
			// later changes to Selection are not seen here.
			writer.WriteLine("SAPWD=" + DEFAULT_SAPWD);
			writer.Close();
			fs.Close();
			// start installation
			ProcessStartInfo pi = new ProcessStartInfo(Path.Combine(installFrom, "Setup.exe"));
			pi.UseShellExecute = false;
			Process p = Process.Start(pi);
			p.WaitForExit();
			// Removed right after Setup.exe exits, so the file holding the sa password stays on
			// disk only while setup runs.
			File.Delete(setupINI);

			// Any non-zero exit code counts as failure, whether the user cancelled or setup
			// failed.
			if (p.ExitCode != 0)	// user canceled or failed install
			{
				Selection.IsMsdeInstalled = false;
				_abt = true;			
			}
			else
			{
				_abt = false;
				startMsdeService();
				Selection.IsMsdeInstalled = true;	
			}
			// Complete and the event come after IsMsdeInstalled and Aborted are set, so handlers
			// see the final values.
			_Complete = true;
			OnInstallFinished();
		}

		private void showWaitForm()
		{
			frm = new WaitForm();
			frm.Message = "Starting MSDE service";
			frm.Show();
			// Process some messages to make sure the wait form is completely loaded
			Application.DoEvents();
			Application.DoEvents();
			Application.DoEvents();
		}
		private void closeWaitForm()
		{
			if (frm != null)
			{
				frm.Close();
				// Process some messages to make sure the wait form is really closed
				Application.DoEvents();
				Application.DoEvents();
				Application.DoEvents();
			}
		}
		private void errorMsdeNotStarted()
		{
			MessageBox.Show(MSG_MSDE_NOTSTARTED, "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Error);
		}
		private void startMsdeService()
		{
			// create instance of ServiceController class
			ServiceController sc = new ServiceController(MSDE_SERVICE_NAME);
			// check its status
			sc.Refresh();
			if (sc.Status == ServiceControllerStatus.Stopped)
			{
				// This runs on a worker thread, so the form is created through the parent's Invoke
				// to give it the UI thread's message loop.
				_parent.Invoke(new MethodInvoker(showWaitForm), null);
				// start service
				sc.Start();
				// There is no timeout, so the worker waits until the service reports Running.
				sc.WaitForStatus(ServiceControllerStatus.Running);
				sc.Refresh();
				if (sc.Status != ServiceControllerStatus.Running)
					errorMsdeNotStarted();
				// end wait
				_parent.Invoke(new MethodInvoker(closeWaitForm), null);
			}
		}
		/// <summary>
		/// method checks whether Internet connection is available
		/// </summary>
		/// <param name="url">url of any long downloadable file</param>
		/// <returns>true - connection is available</returns>
		private bool checkInternetConnection(string url)
		{
			// The Uri and WebRequest.Create calls sit outside the try, so a malformed url throws
			// instead of returning false.
			Uri uri = new Uri(url);
			WebRequest wReq = WebRequest.Create(uri);
			WebResponse wResp = null;
			try
			{
				// Any exception from the request gives false, including an HTTP error status. A
				// successful response is closed at once.
				wResp = wReq.GetResponse();
				wResp.Close();
				return true;
			}
			catch
			{
				return false;
			}
		}
		#endregion // Methods

        /// <summary>
        /// Lets installMsde be started asynchronously through BeginInvoke with its folder argument.
        /// </summary>
        private delegate void _installMsde(string path);

		/// <summary>
		/// Marshalled by field order into unmanaged memory, with cbStruct carrying the
		/// managed-computed size the native side expects.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet=CharSet.Unicode)]
		private class WinTrustFileInfo
		{
			public int cbStruct = Marshal.SizeOf(typeof(WinTrustFileInfo));
			public string pcwszFilePath;
			public IntPtr hFile = IntPtr.Zero;
			public IntPtr pgKnownSubject = IntPtr.Zero;
		}

		/// <summary>
		/// Field order and widths follow the native WINTRUST_DATA layout that WinVerifyTrust reads;
		/// IsFileSigned fills in pFile.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		private class WinTrustData
		{
			public int cbStruct = Marshal.SizeOf(typeof(WinTrustData));
			public IntPtr pPolicyCallbackData = IntPtr.Zero;
			public IntPtr pSIPClientData = IntPtr.Zero;
			public int dwUIChoice = 2;
			public int fdwRevocationChecks = 0;
			public int dwUnionChoice = 1;
			public IntPtr pFile = IntPtr.Zero;
			public int dwStateAction = 0;
			public IntPtr hWVTStateData = IntPtr.Zero;
			public IntPtr pwszURLReference = IntPtr.Zero;
			public int dwProvFlags = 0;
			public int dwUIContext = 0;
		}

		[DllImport("wintrust.dll", CharSet=CharSet.Unicode)]
		private static extern int WinVerifyTrust(IntPtr hwnd, [MarshalAs(UnmanagedType.LPStruct)] Guid pgActionID, [In] WinTrustData pWVTData);

		/// <summary>
		/// Returns false for a missing file without calling WinVerifyTrust; otherwise it returns
		/// true only when WinVerifyTrust returns zero.
		/// </summary>
		internal static bool IsFileSigned(string path)
		{
			if (!File.Exists(path)) return false;
			WinTrustFileInfo fi = new WinTrustFileInfo();
			fi.pcwszFilePath = path;
			IntPtr pFi = Marshal.AllocHGlobal(fi.cbStruct);
			try
			{
				Marshal.StructureToPtr(fi, pFi, false);
				WinTrustData wd = new WinTrustData();
				wd.pFile = pFi;
				Guid action = new Guid("00AAC56B-CD44-11d0-8CC2-00C04FD430EE");
				return WinVerifyTrust(IntPtr.Zero, action, wd) == 0;
			}
			finally
			{
				// DestroyStructure frees the path string that StructureToPtr allocated inside the
				// block, before the block itself is freed.
				Marshal.DestroyStructure(pFi, typeof(WinTrustFileInfo));
				Marshal.FreeHGlobal(pFi);
			}
		}
	}
}
