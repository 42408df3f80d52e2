using System;
using System.Collections;

namespace Solvetix.Core.Interfaces
{
	/// <summary>
	/// An object that the mappers load, save and keep in the identity map.
	/// </summary>
	public interface IDomainObject
	{
		object ID { get; set; }
		IDomainObjectList GetHolder();
		bool HasChildrenOfType( Type objectType );
		InnerObjectStatusEnum ObjectStatus { get; set; }
		IDomainObject Parent { get; set; }
		Type ParentType { get; }
		IList SupportedChildrenTypes { get; }
		/// <summary>
		/// Metadata entity of the custom fields; 0 when the object has none.
		/// </summary>
		int MDEntityID { get; }
		object GetMDProperty( string fieldName );
		void SetMDProperty( string fieldName, object propertyValue );
	}
}
