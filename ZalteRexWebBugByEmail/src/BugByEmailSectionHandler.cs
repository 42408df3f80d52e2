/*
 * Turns the BugByEmail configuration section into a read-only settings object; the section handler
 * passes the XML node to the parsing constructor. Settings absent from the XML keep their field
 * defaults, and the title default and length can only come from those defaults.
 */
using System;
using System.Xml;

namespace ZalteRex.Web.BugByEmail
{
	public class BugByEmailSectionHandler : System.Configuration.IConfigurationSectionHandler
	{
		public object Create(object parent, object configContext, XmlNode section)
		{
			return new BugByEmailConfiguration(section);
		}
	}

	/// <summary>
	/// The configuration for the BugByEmail module.
	/// </summary>
	public sealed class BugByEmailConfiguration
	{
		private bool _enabled = false;

		/// <summary>
		/// Milliseconds; parsed values are seconds times 1000.
		/// </summary>
		private int _interval = 1000;

		private string _projectName = "Incoming issues";

		private string _userName = "Administrator";

		private string _pop3Server = string.Empty;

		private string _pop3Account = string.Empty;

		private string _pop3Pwd = string.Empty;

		/// <summary>
		/// By default, successfully processed messages are deleted and unprocessed ones are kept.
		/// </summary>
		private bool _leaveMessagesOnSuccess = false;
		private bool _leaveMessagesOnUnsuccess = true;

    private string defaultTitle = "No title";

    private int titleLength = 100;

    public bool Enabled
    {
      get { return _enabled; }
    }

    public int Interval
    {
      get { return _interval; }
    }

    public string ProjectName
    {
      get
      {
        return _projectName;
      }
    }

    public string UserName
    {
      get
      {
        return _userName;
      }
    }

    public string Pop3Server
    {
      get
      {
        return _pop3Server;
      }
    }

    public string Pop3Account
    {
      get
      {
        return _pop3Account;
      }
    }

    public string Pop3Pwd
    {
      get
      {
        return _pop3Pwd;
      }
    }

    public bool LeaveMessagesOnSuccess
    {
      get
      {
        return _leaveMessagesOnSuccess;
      }
    }

    public bool LeaveMessagesOnUnsuccess
    {
      get
      {
        return _leaveMessagesOnUnsuccess;
      }
    }

    public string DefaultTitle
    {
      get
      {
        return defaultTitle;
      }
    }

    public int TitleLength
    {
      get
      {
        return titleLength;
      }
    }
    
    internal BugByEmailConfiguration(XmlNode srcNode)
		{
			// The enabled attribute must be present and a valid boolean, or parsing throws.
			_enabled = bool.Parse(srcNode.Attributes["enabled"].Value);

			foreach (XmlNode subNode in srcNode.ChildNodes)
			{
				// Child names compare after lowercasing; unknown children are ignored and a
				// repeated child overwrites earlier values.
				switch (subNode.Name.ToLower())
				{
					case "processing":
						// Each attribute read in these cases is required; a missing one throws.
						_leaveMessagesOnSuccess = bool.Parse(subNode.Attributes["success"].Value);
						_leaveMessagesOnUnsuccess = bool.Parse(subNode.Attributes["unsuccess"].Value);
						break;
					case "options":
						_projectName = subNode.Attributes["projectName"].Value;
						_userName = subNode.Attributes["userName"].Value;
						break;
					case "connection":
						_pop3Account = subNode.Attributes["user"].Value;
						_pop3Pwd = subNode.Attributes["password"].Value;
						_pop3Server = subNode.Attributes["server"].Value;
						// Seconds to milliseconds, e.g. interval="300" gives 300000.
						_interval = int.Parse(subNode.Attributes["interval"].Value)*1000;
						break;
				}
			}
		}

		/// <summary>
		/// Used when no section exists: Enabled stays false, so the module starts no polling.
		/// </summary>
		internal BugByEmailConfiguration()
		{
		}

	}


}
