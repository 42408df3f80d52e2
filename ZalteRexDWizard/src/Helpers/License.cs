using System;
using System.IO;
using System.Xml;
using RenmeVio.Framework.Common;

namespace RenmeVio.ZalteRex.Licensing
{
	public enum LicenseType
	{
		Trial,
		Renewable
	}

	/// <summary>
	/// A licence the installer writes to EasyLicense.config; the licensing service signs it, and
	/// nothing is written unless it does.
	/// </summary>
	public class License
	{
		public LicenseType LicenseType { get; set; }
		public DateTime ExpirationDate { get; set; }
		public bool EnterpriseEdition { get; set; }

		public void Save(string path, string keyFile)
		{
			Save(path, File.ReadAllBytes(keyFile));
		}

		public void Save(string path, byte[] snk)
		{
			XmlDocument doc = new XmlDocument();
			XmlElement lic = doc.CreateElement("license");
			lic.SetAttribute("type", LicenseType.ToString());
			lic.SetAttribute("expires", ExpirationDate.ToString("yyyy-MM-dd"));
			lic.SetAttribute("enterprise", EnterpriseEdition ? "true" : "false");
			doc.AppendChild(lic);
			lic.SetAttribute("signature", ApplicationServices.LicensingService.Sign(lic.OuterXml, snk));
			doc.Save(path);
		}
	}
}
