using System;
using Solvetix.Core;

namespace Solvetix.Business
{
	/// <summary>
	/// Exception thrown when an operation requires a specific level of transactional isolation that is not supported
	/// by the underlying platform
	/// </summary>
	public class TransactionNotAvailableException : SolvetixException
	{
		/// <summary>
		/// Standard message
		/// </summary>
		public const string transNotAvail = "Required transaction level could not be acquired";

		/// <summary>
		/// Creates a new exception instance
		/// </summary>
		public TransactionNotAvailableException()
			: base(transNotAvail)
		{
		}
	}
}
