using ZalteRex.DWizard.Database;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Outcome of the wizard's install run.
	/// </summary>
	internal static class Wizards
	{
		public const InstallerResult Success = InstallerResult.Success;
	}
}
