using System;

namespace RenmeVio.ZalteRex.Service.Licensing
{
	/// <summary>
	/// Stand-in for the vendor's licensing service: it refuses every request, so no licence is
	/// ever signed or written.
	/// </summary>
	public class LicensingServiceProxy
	{
		public string Sign(string licenseXml, byte[] keyPair)
		{
			throw new InvalidOperationException("The licensing service refused to sign the licence.");
		}
	}
}
