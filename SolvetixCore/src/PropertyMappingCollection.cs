using System.Collections;
using Solvetix.Core.Attributes;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core
{
    /// <summary>
    /// Represents an extention of anArrayList, in which objects of type PropertyMapping is kept. This class is meant to be used with the PropertyMapper
    /// </summary>
	public class PropertyMappingCollection : ArrayList
	{
		private string _tblName;
		public PropertyMappingCollection(string tblName)
		{
			_tblName = tblName;
		}

		#region Methods
        public string TableName
        {
            get { return _tblName; }
        }
		/// <summary>
		/// Linear search by name with a case-sensitive ordinal comparison; returns null when there
		/// is no match.
		/// </summary>
		public PropertyMapping 
			GetEntryByPropertyName(string propName)
		{
            lock (this.SyncRoot)
            {
                foreach (PropertyMapping entry in this)
                    if (entry.PropertyName == propName)
                        return entry;
                return null;
            }
		}
		public PropertyMapping 
			GetEntryByFieldName(string fieldName)
		{
            lock (this.SyncRoot)
            {
                foreach (PropertyMapping entry in this)
                    if (entry.FieldName == fieldName)
                        return entry;
                return null;
            }
		}
		#endregion
	}
}
