using System;

namespace Solvetix.Business.Attributes
{
	/// <summary>
	/// Specifies the semantics of which transactional context is to be used when a method invocation requires a 
	/// transaction
	/// </summary>
	public enum TransactionOption
	{
		/// <summary>
		/// Transaction required. If a transaction exists, use that transaction. If not, create new transaction.
		/// </summary>
		Required,

		/// <summary>
		/// Requires a new transaction. Causes a new transaction being created, even if an existing tran is available.
		/// </summary>
		RequiresNew,

		/// <summary>
		/// Requires an existing transaction. If an existing transaction exists, use that transaction. If not, a
		/// <see cref="TransactionNotAvailableException"/> is thrown.
		/// </summary>
		Supported
	}

	/// <summary>
	/// Annotates a method and instructs transaction proxy what kind of transaction is required
	/// </summary>
	[AttributeUsage(AttributeTargets.Method)]
	public class TransactionModeAttribute : Attribute
	{
		/// <summary>
		/// Set only by the constructor, so the mode of a method cannot change after the attribute
		/// is applied.
		/// </summary>
		private TransactionOption _Mode;
		/// <summary>
		/// Returns the transaction option
		/// </summary>
		public TransactionOption Mode
		{
			get { return _Mode; }
		}

		/// <summary>
		/// Creates new instance
		/// </summary>
		/// <param name="mode">Transaction mode</param>
		public TransactionModeAttribute(TransactionOption mode)
		{
			_Mode = mode;
		}
	}
}
