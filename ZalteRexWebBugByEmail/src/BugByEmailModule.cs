/*
 * Hooks an ASP.NET application so that, when configuration enables it, a timer repeatedly hands
 * mail polling to a MailProcessor. The log lives in application state, shared by every module
 * instance and the status page. The first poll comes after 60 seconds, and each later one comes
 * the configured interval after the previous poll ends.
 */
using System;
using System.Timers;
using System.Web;

namespace ZalteRex.Web.BugByEmail
{
	public class BugByEmailModule : IHttpModule
	{
		protected static HttpApplication app = null;
		protected System.Timers.Timer pop3CheckTimer;
		protected BugByEmailConfiguration moduleConfig = null;
    protected MailProcessor worker = null;
    private static readonly object pollerLock = new object();

    internal class LogEntry
    {
      public DateTime when = DateTime.MinValue;
      public string what = string.Empty;
    }
    internal class LogStore : System.Collections.ArrayList
    {
      public new LogEntry this[int index]
      {
        get
        {
          return (LogEntry)base[index];
        }
      }
      public void Add(string msg)
      {
        LogEntry entry = new LogEntry();
        entry.when = DateTime.Now;
        entry.what = msg;
        
        base.Add(entry);
      }
    }

    internal static LogStore Log
    {
      get
      {
        // Before any Init call there is no application to hold the store, so callers get null.
        if (app != null)
        {
          if (app.Application["bugLogStore"] == null)
            app.Application["bugLogStore"] = new LogStore();
          return (LogStore)app.Application["bugLogStore"];
        }
        else
          return null;
      }
    }

		public BugByEmailModule()
		{
		}
    #region IHttpModule Members

		public void Init(HttpApplication context)
		{
			app = context;

      ActiveUp.Mail.Common.LicenseInfo.License = "YOUR_ACTIVEUP_LICENSE_KEY";

			// A missing BugByEmail section yields null, replaced by defaults whose Enabled is
			// false, so no timer starts.
			moduleConfig = (BugByEmailConfiguration)System.Configuration.ConfigurationSettings.GetConfig("BugByEmail");
			if (moduleConfig == null)
				moduleConfig = new BugByEmailConfiguration();
			if ((moduleConfig.Enabled)&&(worker == null)) {
				worker = new MailProcessor(moduleConfig, this);
				pop3CheckTimer = new System.Timers.Timer( 60000 );
				pop3CheckTimer.Elapsed += new ElapsedEventHandler(timer_Elapsed);
				pop3CheckTimer.Start();
			}
		}

		public void Dispose()
		{
			if (pop3CheckTimer != null && pop3CheckTimer.Enabled)
			{
				pop3CheckTimer.Stop();
				pop3CheckTimer.Elapsed -= new ElapsedEventHandler(timer_Elapsed);
			}
		}

		#endregion

		private void timer_Elapsed( object sender, ElapsedEventArgs e )
		{
			try
			{
				// Disabling first stops further Elapsed events while a poll runs; the static lock
				// also serializes polls started by other module instances.
				pop3CheckTimer.Enabled = false;
				lock(pollerLock)
				{
					worker.ProcessMail();
				}
			}
			finally
			{
				// Runs even if ProcessMail throws, so polling resumes; the interval switches from
				// the initial 60000 ms to the configured value.
				pop3CheckTimer.Interval = moduleConfig.Interval;
				pop3CheckTimer.Enabled = true;
			}
		}
  }
}
