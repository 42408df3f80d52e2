using System.Collections;

namespace Solvetix.Core
{
	/// <summary>
	/// Commands a provider ran while logging was requested (SqlLogEntry items).
	/// </summary>
	public class SqlCommandLog
	{
		private ArrayList _log = new ArrayList();

		public IList Log
		{
			get { return _log; }
		}
	}
}
