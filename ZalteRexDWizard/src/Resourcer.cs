using System.IO;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Files embedded in the installer (database scripts, configuration transform), by file name.
	/// </summary>
	internal static class Resourcer
	{
		public static Stream GetStreamResource(string name)
		{
			Stream s = typeof(Resourcer).Assembly.GetManifestResourceStream(typeof(Resourcer).Namespace + "." + name);
			if (s == null)
				throw new FileNotFoundException("The installer holds no resource " + name, name);
			return s;
		}

		public static string GetStringResource(string name)
		{
			using (StreamReader reader = new StreamReader(GetStreamResource(name)))
				return reader.ReadToEnd();
		}
	}
}
