/*
 * Timing of a sink relative to the intercepted call: before it, after it, or instead of it.
 */
namespace Solvetix.Core.Interception
{
	public enum InterceptionMode
	{  Before,
		After,
		Instead
	}
}
