/*
 * Writes an HTML page listing each entry of the module's shared log as time and HTML-encoded text
 * between begin and end lines.
 */
using System.Web;

namespace ZalteRex.Web.BugByEmail
{
	public class BugByEmailConfig : IHttpHandler
	{
		public BugByEmailConfig()
		{
		}

		#region IHttpHandler Members

		public void ProcessRequest(HttpContext context)
		{
			context.Response.Write("BugByEmail v.1.0<br>");
			context.Response.Write("Begin log dump<br>");
			// Log stays null until the module has initialized.
			if (BugByEmailModule.Log!=null) {
				foreach (BugByEmailModule.LogEntry entry in BugByEmailModule.Log)
					context.Response.Write(string.Format("{0}: {1}<br>", entry.when, HttpUtility.HtmlEncode(entry.what)));
			}
			context.Response.Write("End log dump<br>");
		}

		public bool IsReusable
		{
			get { return true; }
		}

		#endregion
	}
}
