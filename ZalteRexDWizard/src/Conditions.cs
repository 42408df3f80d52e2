using System;
using System.Threading;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Start-up checks of App.Main.
	/// </summary>
	internal static class Conditions
	{
		private static Mutex _instanceMutex;

		/// <summary>
		/// Windows XP SP2 (NT 5.1) or any later Windows NT.
		/// </summary>
		public static bool IsOSVersionSupported()
		{
			OperatingSystem os = Environment.OSVersion;
			if (os.Platform != PlatformID.Win32NT)
				return false;
			if (os.Version.Major != 5 || os.Version.Minor > 1)
				return os.Version.Major >= 5;
			return os.Version.Minor == 1 && os.ServicePack.CompareTo("Service Pack 2") >= 0;
		}

		/// <summary>
		/// True for the first installer process of the session; the mutex is held until exit.
		/// </summary>
		public static bool CheckOneInstance()
		{
			bool createdNew;
			_instanceMutex = new Mutex(true, "ZalteRexDWizardInstance", out createdNew);
			return createdNew;
		}

		public static bool IsVista()
		{
			return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
		}
	}
}
