using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Mapping
{
	public class MapEntry
	{
		private IDomainObject _entryObject;
		/// <summary>
		/// key is the object's key when it is added (MapEntryCollection.GetKey); lookups use the
		/// key the object has at that time.
		/// </summary>
		public MapEntry(ref IDomainObject obj, object key)
		{
			_entryObject = obj;
		}

		public IDomainObject EntryObject
		{
			get { return _entryObject; }
		}
	}
}
