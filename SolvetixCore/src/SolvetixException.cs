/*
 * Base exception of the Solvetix core, carrying only a message.
 */
using System;

namespace Solvetix.Core
{
	public class SolvetixException : Exception
	{
		public SolvetixException(string message) : base(message)
		{
		}
	}
}
