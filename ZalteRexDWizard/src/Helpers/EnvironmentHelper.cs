/*
 * Static helpers for the installer's environment: the running assembly's version, the
 * machine.config path, the application folder, a temp path for MSDE2000A.exe, the SID of the local
 * ASPNET account, and a one-time move of attachment files. The SID and the temp path are computed
 * once and cached in static fields. SetupNewAttachmentsFolder reads the user's choices from
 * Selection and acts only for an installed product version in a fixed range.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.DirectoryServices;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Reflection;
using ZalteRex.DWizard.Exceptions;
using System.Web;
using RenmeVio.ZalteRex.Service.Enums;

namespace ZalteRex.DWizard.Helpers
{
	public static class EnvironmentHelper
	{

		public static Version InstallerVesion
		{
			get
			{
				Assembly asm = Assembly.GetExecutingAssembly();
				return asm.GetName().Version;
			}
		}

		public static string MachineConfig
		{
			get
			{
				return HttpRuntime.MachineConfigurationDirectory + @"\machine.config";
			}
		}

		static SecurityIdentifier aspNETSID = null;
		public static SecurityIdentifier ASPNETSID
		{
			get
			{
				if (aspNETSID == null)
				{
					// Looks up the local ASPNET account; when it cannot be mapped the Network
					// Service SID is used instead, and either result is cached for later calls.
					NTAccount x = new NTAccount(Environment.MachineName + @"\ASPNET");
					try
					{
						aspNETSID = (SecurityIdentifier)x.Translate(typeof(SecurityIdentifier));
					}
					catch (IdentityNotMappedException)
					{
						aspNETSID = new SecurityIdentifier(WellKnownSidType.NetworkServiceSid, null);
					}
				}
				return aspNETSID;
			}
		}

		public static string ApplicationFolder
		{
			get
			{
				return Path.GetDirectoryName(Application.ExecutablePath);
			}
		}

		public static string MSDESetupPath
		{
			get
			{
				if (_MSDESetupPath == null)
				{
					_MSDESetupPath = Path.Combine(Path.GetTempPath(), "MSDE2000A.exe");
				}
				return _MSDESetupPath;
			}
		}
		private static string _MSDESetupPath;

		public static void SetupNewAttachmentsFolder()
		{
			if (Selection.AttachmentSaveMode != AttachmentSaveModeID.NewTargetFolder)
			{
				return;
			}
			var binFolder = Selection.InstallDir + @"\Bin\";
			var version = Path.Combine(binFolder, "RenmeVio.ZalteRex.Web.Gui.dll");
			if (!File.Exists(version))
			{
				return;
			}
			var fvi = FileVersionInfo.GetVersionInfo(version);
			// Packs major.minor.build into one number: 7.2.5 gives 7205 and 6.1.3 gives 6103; only
			// 5000 through 7204 goes on to move files.
			var vNumber = 1000 * fvi.ProductMajorPart + 100 * fvi.ProductMinorPart + fvi.ProductBuildPart;
			// 7.2.5
			if (vNumber >= 7205 || vNumber < 5000)
			{
				return;
			}
			 
			var directoryStorage = Selection.DirectoryStorage;
			if (!string.IsNullOrEmpty(directoryStorage) && Directory.Exists(directoryStorage))
			{
				var directoryInfo = new DirectoryInfo(directoryStorage);
				// Moves each Project*\Task* folder up to a Task* folder directly under the storage
				// root: files are copied, overwriting same-named ones, before the old folder is
				// deleted with its contents.
				foreach (var projectPathInfo in directoryInfo.GetDirectories("Project*", SearchOption.TopDirectoryOnly))
				{
					foreach (var taskPathInfo in projectPathInfo.GetDirectories("Task*", SearchOption.TopDirectoryOnly))
					{
						var fileSubDirPath = Path.Combine(directoryStorage, taskPathInfo.Name);
						if (!Directory.Exists(fileSubDirPath))
						{
							Directory.CreateDirectory(fileSubDirPath);
						}
						foreach (var fileInfo in taskPathInfo.GetFiles())
						{
							fileInfo.CopyTo(Path.Combine(fileSubDirPath, fileInfo.Name), true);
						}
						taskPathInfo.Delete(true);
					}
				}
				// A second pass removes Project* folders left with no files or subfolders; others
				// stay.
				foreach (var projectPathInfo in directoryInfo.GetDirectories("Project*", SearchOption.TopDirectoryOnly))
				{
					if (projectPathInfo.GetDirectories().Length == 0 && projectPathInfo.GetFiles().Length == 0)
					{
						projectPathInfo.Delete();
					}
				}
			}
		}
	}
}
