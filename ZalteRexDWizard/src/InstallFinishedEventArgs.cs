/*
 * Event data that hands the virtual directory produced by an installation to finish handlers; the
 * reference is fixed at construction.
 */
using System;
using ZalteRex.DWizard.Helpers;

namespace ZalteRex.DWizard
{
	public class InstallFinishedEventArgs : EventArgs
	{
		private readonly VirtualDirectoryInfo _vdir;

		/// <param name="virtualFolder"></param>
		public InstallFinishedEventArgs(VirtualDirectoryInfo virtualFolder)
		{
			_vdir = virtualFolder;
		}

		public VirtualDirectoryInfo VirtualFolder
		{
			get { return _vdir; }
		}
	}
}
