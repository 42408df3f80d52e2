namespace RenmeVio.ZalteRex.Service.Security
{
	/// <summary>
	/// Security service handed to the licensing code; the installer calls none of its members.
	/// </summary>
	public class SecurityService
	{
	}
}
