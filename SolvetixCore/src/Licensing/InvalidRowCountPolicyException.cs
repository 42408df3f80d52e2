namespace Solvetix.Core.Licensing
{
	/// <summary>
	/// A result of the licensed table held more rows than the licence allows.
	/// </summary>
	public class InvalidRowCountPolicyException : SolvetixException
	{
		public InvalidRowCountPolicyException(string tableName, int maxRowCount)
			: base(string.Format("Table {0} may hold at most {1} rows under this licence", tableName, maxRowCount))
		{
		}
	}
}
