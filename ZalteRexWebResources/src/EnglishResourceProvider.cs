/*
 * Resolves strings by ID through one ResourceManager over the configured assembly's "strings"
 * resources.
 */
namespace ZalteRex.Web.Resources
{
    using System.Resources;
    using ZalteRex.Common;
	
	public class EnglishResourceProvider : IResourceProvider
	{
		private ResourceManager _rm;

		public EnglishResourceProvider() => _rm = new ResourceManager("ZalteRex.Web.Resources.strings", Configuration.ResourceAssembly);

		#region IResourceProvider Members

		public string GetResourceString(string resourceStringID)
		{
			// Uses the current UI culture; ResourceManager.GetString returns null for an unknown
			// ID.
			return _rm.GetString(resourceStringID);
		}
		
		#endregion

	}
}
