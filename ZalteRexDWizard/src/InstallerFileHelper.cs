using System;
using System.IO;
using System.Reflection;
using ICSharpCode.SharpZipLib.Zip;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Unpacks the web application package (ZalteRex.zip beside the installer) into the install
	/// folder; as the installer's Solvetix file helper it resolves files in that folder.
	/// </summary>
	internal class InstallerFileHelper : Solvetix.Core.Interfaces.IFileHelper
	{
		public string GetFilePath(string fileName)
		{
			return Path.Combine(Selection.InstallDir, fileName);
		}

		public static string PackagePath
		{
			get { return Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ZalteRex.zip"); }
		}

		/// <summary>
		/// Every entry passes through installer.OnProcessFile before it is written, which clears
		/// read-only targets and reports progress.
		/// </summary>
		public static void InstallFiles(Installer installer)
		{
			using (ZipFile zip = new ZipFile(PackagePath))
				installer.numOfFiles = (int)zip.Count;
			FastZipEvents events = new FastZipEvents();
			events.ProcessFile = installer.OnProcessFile;
			if (!Directory.Exists(Selection.InstallDir))
				Directory.CreateDirectory(Selection.InstallDir);
			new FastZip(events).ExtractZip(PackagePath, Selection.InstallDir, FastZip.Overwrite.Always, null, null, null, true);
		}

		/// <summary>
		/// True when both paths name the same folder, ignoring case and trailing separators.
		/// </summary>
		public static bool ComparePath(string path1, string path2)
		{
			char[] seps = { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
			return string.Equals(Path.GetFullPath(path1.Trim()).TrimEnd(seps), Path.GetFullPath(path2.Trim()).TrimEnd(seps), StringComparison.OrdinalIgnoreCase);
		}
	}
}
