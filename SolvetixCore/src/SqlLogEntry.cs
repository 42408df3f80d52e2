namespace Solvetix.Core
{
	/// <summary>
	/// One logged command; ApproxTime is in milliseconds.
	/// </summary>
	public class SqlLogEntry
	{
		public string Category;
		public string CommandText;
		public long ApproxTime;
		public string ParameterValues;

		public override string ToString()
		{
			return string.Format("{0} ({1} ms): {2}\n{3}", Category, ApproxTime, CommandText, ParameterValues);
		}
	}
}
