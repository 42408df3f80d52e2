/*
 * Raised by the custom-field metadata code, carrying only a message.
 */
namespace Solvetix.Core.Metadata
{
	public class MDServiceException : SolvetixException
	{
		public MDServiceException(string message) : base(message)
		{
		}
	}
}
