/*
 * Declares how a described reference on a persistent object is loaded into a domain object list,
 * with the object passed by ref.
 */
namespace Solvetix.Core.Interfaces
{
	using Solvetix.Core.Mapping;

	public interface ILoaderStrategy
	{
		IDomainObjectList LoadReference( ref PersistentObjectBase thisObject, ReferenceDescription descriptor );
	}
}
