/*
 * Writes .lnk shortcut files. It creates the shell's ShellLink COM object, sets the target,
 * description and icon through IShellLinkW, and saves through the same object's IPersistFile
 * interface. The object is released after the save.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Writes Windows shell shortcuts (.lnk) through the shell's ShellLink COM object.
	/// </summary>
	internal static class ShellLinkHelper
	{
		[ComImport, Guid("00021401-0000-0000-C000-000000000046")]
		private class ShellLink { }

		/// <summary>
		/// Methods must stay in exactly this order. COM calls go by vtable slot, so reordering or
		/// dropping one would call a different native method.
		/// </summary>
		[ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214F9-0000-0000-C000-000000000046")]
		private interface IShellLinkW
		{
			void GetPath([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszFile, int cch, IntPtr pfd, int fFlags);
			void GetIDList(out IntPtr ppidl);
			void SetIDList(IntPtr pidl);
			void GetDescription([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszName, int cch);
			void SetDescription([MarshalAs(UnmanagedType.LPWStr)] string pszName);
			void GetWorkingDirectory([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszDir, int cch);
			void SetWorkingDirectory([MarshalAs(UnmanagedType.LPWStr)] string pszDir);
			void GetArguments([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszArgs, int cch);
			void SetArguments([MarshalAs(UnmanagedType.LPWStr)] string pszArgs);
			void GetHotkey(out short pwHotkey);
			void SetHotkey(short wHotkey);
			void GetShowCmd(out int piShowCmd);
			void SetShowCmd(int iShowCmd);
			void GetIconLocation([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszIconPath, int cch, out int piIcon);
			void SetIconLocation([MarshalAs(UnmanagedType.LPWStr)] string pszIconPath, int iIcon);
			void SetRelativePath([MarshalAs(UnmanagedType.LPWStr)] string pszPathRel, int dwReserved);
			void Resolve(IntPtr hwnd, int fFlags);
			void SetPath([MarshalAs(UnmanagedType.LPWStr)] string pszFile);
		}

		/// <summary>
		/// Creates folder\name.lnk pointing at target; icon is "path" or "path,index". An existing
		/// shortcut is kept unless overwrite is set.
		/// </summary>
		public static void Update(string folder, string target, string name, string icon, bool overwrite)
		{
			string lnk = Path.Combine(folder, name + ".lnk");
			// An existing shortcut returns here untouched unless overwrite is true.
			if (File.Exists(lnk) && !overwrite)
				return;
			IShellLinkW link = (IShellLinkW)new ShellLink();
			link.SetPath(target);
			link.SetDescription(name);
			int comma = icon.LastIndexOf(',');
			int index;
			// "%SystemRoot%\shell32.dll,13" splits into an expanded path and index 13. "app.ico",
			// a text with nothing numeric after its last comma, or one starting with a comma is
			// passed whole with index 0. Only the indexed form has its environment variables
			// expanded.
			if (comma > 0 && int.TryParse(icon.Substring(comma + 1), out index))
				link.SetIconLocation(Environment.ExpandEnvironmentVariables(icon.Substring(0, comma)), index);
			else
				link.SetIconLocation(icon, 0);
			((IPersistFile)link).Save(lnk, true);
			// Releases the COM object now instead of waiting for garbage collection.
			Marshal.ReleaseComObject(link);
		}
	}
}
