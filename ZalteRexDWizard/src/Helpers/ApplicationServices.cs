using RenmeVio.ZalteRex.Service.Licensing;
using RenmeVio.ZalteRex.Service.Security;

namespace RenmeVio.Framework.Common
{
	/// <summary>
	/// The services the installer sets before it writes a licence.
	/// </summary>
	public static class ApplicationServices
	{
		public static LicensingServiceProxy LicensingService { get; set; }
		public static SecurityService SecurityService { get; set; }
	}
}
