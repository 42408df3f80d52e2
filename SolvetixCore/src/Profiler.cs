using System;
using System.Collections;
using System.Text;

namespace Solvetix.Core
{
	/// <summary>
	/// Times named items of the current thread's run between Start and StopAndDump.
	/// </summary>
	public class Profiler
	{
		[ThreadStatic] private static string _title;
		[ThreadStatic] private static int _started;
		[ThreadStatic] private static Hashtable _running;
		[ThreadStatic] private static ArrayList _done;

		public static void Start(string category, string name)
		{
			_title = category + ": " + name;
			_started = Environment.TickCount;
			_running = new Hashtable();
			_done = new ArrayList();
		}

		public static void StartItem(string name)
		{
			if (_running == null) Start(string.Empty, string.Empty);
			_running[name] = Environment.TickCount;
		}

		public static void StopItem(string name)
		{
			if (_running == null || !_running.Contains(name)) return;
			_done.Add(string.Format("{0}: {1} ms", name, Environment.TickCount - (int)_running[name]));
			_running.Remove(name);
		}

		/// <summary>
		/// Returns the timings of the items stopped since Start and the total, and clears them.
		/// </summary>
		public static string StopAndDump()
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendFormat("{0}: {1} ms\n", _title, Environment.TickCount - _started);
			if (_done != null)
				foreach (string line in _done)
					sb.Append(line).Append('\n');
			_running = null;
			_done = null;
			return sb.ToString();
		}
	}
}
