/*
 * States an inner object can be in: new, loading, loaded or saving.
 */
namespace Solvetix.Core.Interfaces
{
	public enum InnerObjectStatusEnum
	{
		New,
		Loading,
		Loaded,
		Saving
	}
}
