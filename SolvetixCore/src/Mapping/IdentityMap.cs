namespace Solvetix.Core.Mapping
{
	/// <summary>
	/// Mapped objects already in memory, so one stored row is one instance.
	/// </summary>
	public class IdentityMap
	{
		private static IdentityMap _globalMap = new IdentityMap();
		private MapEntryCollection _items = new MapEntryCollection();

		public static IdentityMap GlobalMap
		{
			get { return _globalMap; }
		}

		public MapEntryCollection Items
		{
			get { return _items; }
		}
	}
}
