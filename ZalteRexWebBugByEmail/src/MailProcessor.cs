/*
 * Polls a POP3 mailbox and turns each message into a bug task. ProcessMail connects, fetches
 * messages one by one and passes sender, trimmed subject and body to ProcessMessage.
 * ProcessMessage files the bug in the first tagged project that accepts it, or else in the
 * configured fallback project. PostProcess then deletes or keeps the message by the leave flags,
 * but only while the Connected and Disconnected handlers report a live connection. Progress and
 * caught errors go to the module's shared log.
 */
using System;
using System.Collections;

namespace ZalteRex.Web.BugByEmail
{
	public class MailProcessor
	{
		protected BugByEmailConfiguration moduleConfig = null;
		protected ActiveUp.Mail.Pop3.Pop3Client pop3 = null;
    protected BugByEmailModule bugModule = null;
		/// <summary>
		/// Set by the client's Connected and Disconnected events; PostProcess deletes nothing while
		/// false.
		/// </summary>
		private bool isConnected = false;

		public MailProcessor(BugByEmailConfiguration config, BugByEmailModule parent)
		{
			moduleConfig = config;
      bugModule = parent;
		}

		protected virtual void Pop3_Connected(object sender, ActiveUp.Mail.Common.ConnectedEventArgs e)
		{
			isConnected = true;
		}

		protected virtual void Pop3_Disconnected(object sender, ActiveUp.Mail.Common.DisconnectedEventArgs e)
		{
			isConnected = false;
		}

		public virtual void ProcessMail()
		{
			try
			{
#region Process messages
				BugByEmailModule.Log.Add("***************** Start mail process");
				pop3 = new ActiveUp.Mail.Pop3.Pop3Client();
        pop3.Connected += new ActiveUp.Mail.Common.ConnectedEventHandler(Pop3_Connected);
        pop3.Disconnected += new ActiveUp.Mail.Common.DisconnectedEventHandler(Pop3_Disconnected);
      	BugByEmailModule.Log.Add(pop3.Connect(moduleConfig.Pop3Server, moduleConfig.Pop3Account, moduleConfig.Pop3Pwd));
				int messageCount = pop3.MessageCount;
				BugByEmailModule.Log.Add(string.Format("{0} messages to process", messageCount));
				ZalteRex.BusinessLogic.Entities.ProjectCollection projectCollection = ZalteRex.BusinessLogic.Operations.ProjectService.Mapper.GetProjects(true);
				for (int i = 1; i <= pop3.MessageCount; i++)
				{
					// A failing message is logged and the remaining ones are still processed.
					try
					{
						// Deleting on retrieval happens only when both leave flags are false;
						// otherwise PostProcess decides per result.
						ActiveUp.Mail.Common.Message message = pop3.RetrieveMessageObject(i, !moduleConfig.LeaveMessagesOnSuccess && !moduleConfig.LeaveMessagesOnUnsuccess);
						string msgBody = message.BodyText.Text;
						if (!ProcessMessage(message.From.Merged, GetSubject(message.Subject), msgBody, projectCollection))
							PostProcess(false, i);
						else
							PostProcess(true, i);
					}
					catch (Exception ex)
					{
						BugByEmailModule.Log.Add("Error during mail processing: " + ex.ToString());
					}
				}
#endregion
			}
			catch (Exception ex)
			{
				BugByEmailModule.Log.Add("Error during mail processing: " + ex.ToString());
			}
			finally
			{
				// Runs after errors too, so the connection closes and the handlers are detached
				// from this run's client.
				pop3.Disconnect();
				BugByEmailModule.Log.Add("***************** End mail process");
        pop3.Connected -= new ActiveUp.Mail.Common.ConnectedEventHandler(Pop3_Connected);
        pop3.Disconnected -= new ActiveUp.Mail.Common.DisconnectedEventHandler(Pop3_Disconnected);
			}
		}

		protected virtual void replyError(string from, string subject, string msg)
		{
			// Unused by now
		}

    private string GetSubject(string msgSubject)
    {
      // Null or empty subjects become DefaultTitle; longer ones are cut, e.g. 150 characters with
      // the default limit of 100 keep the first 100.
      if((msgSubject == null) || (msgSubject == string.Empty))
        return moduleConfig.DefaultTitle;
      else if(msgSubject.Length > moduleConfig.TitleLength)
        return msgSubject.Substring(0, moduleConfig.TitleLength);
      else
        return msgSubject;
    }


		protected virtual bool ProcessMessage(string from, string subject, string body, ZalteRex.BusinessLogic.Entities.ProjectCollection pc)
		{
			BugByEmailModule.Log.Add("Processing message \"" + subject + "\" from " + from);
			try
			{
				body = "From: " + from + Environment.NewLine + body;
				body = body.Replace(Environment.NewLine, "<br>");
				string msg = subject + body;
				// Replacing the <br> markers keeps them from matching as project tags; body itself
				// keeps them.
				msg = msg.Replace("<br>", " ");
				ZalteRex.BusinessLogic.Entities.User user = ZalteRex.BusinessLogic.Operations.UserService.Mapper.GetUserByUserName(moduleConfig.UserName);

				// A disabled submitting user files nothing, so the message falls under the
				// unsuccess rule.
				if (user.Enabled == false)
					return false;

				ArrayList projectNameInList = GetProjectNamesFromMessage(msg);
				// Tags are tried in order of appearance; a tag with no matching project, no
				// AddBugs right or a failed add falls through to the next tag, then to the
				// fallback project.
				for (int i = 0; i < projectNameInList.Count; i++)
				{
					ZalteRex.BusinessLogic.Entities.Project project;
					project = pc.FindProjectByName(projectNameInList[i].ToString());

					if (CheckUserPermissions(user, project))
						if (ZalteRex.BusinessLogic.Operations.TaskService.AddNewTask(ZalteRex.BusinessLogic.Entities.Task.TaskTypeEnum.Bug, project.Name, moduleConfig.UserName, subject, body))
							return true;
				}

				ZalteRex.BusinessLogic.Entities.Project incomming;
				incomming = pc.FindProjectByName(moduleConfig.ProjectName);

				if (CheckUserPermissions(user, incomming))
					return ZalteRex.BusinessLogic.Operations.TaskService.AddNewTask(ZalteRex.BusinessLogic.Entities.Task.TaskTypeEnum.Bug, incomming.Name, moduleConfig.UserName, subject, body);
			}
			catch (Exception ex)
			{
				BugByEmailModule.Log.Add ("Error " + ex.ToString());
				return false;
			}
      return false;
		}

		protected virtual System.Collections.ArrayList GetProjectNamesFromMessage(string text)
		{
			//Example: Task added. developer portal note: <TEST> xxx <!TEST>
			ArrayList projectNameInList = new ArrayList();
			// Matches text between < and > made of word characters, whitespace and some
			// punctuation, e.g. "<TEST> xxx <!TEST>" yields TEST and !TEST; duplicates are
			// dropped.
			System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex("(?<=<)([\\\\\\.!?\"',\\-\\w\\s@\\/_:&]+?)(?=>)");
			System.Text.RegularExpressions.MatchCollection res = r.Matches(text);
			for (int i = 0; i < res.Count; i++)
				if (!projectNameInList.Contains(res[i].Value))
       		projectNameInList.Add(res[i].Value);
			return projectNameInList;
		}

		protected virtual bool CheckUserPermissions(ZalteRex.BusinessLogic.Entities.User user, ZalteRex.BusinessLogic.Entities.Project project)
		{
			// A null project, as from an unknown name, fails without asking the permission
			// service.
			if ((project != null) && (ZalteRex.PermissionSystem.PermissionService.GetUserProjectPermission(user, project.ProjectID, "AddBugs")))
				return true;
			else
				return false;
		}

		protected virtual bool PostProcess(bool success, int mailIndex)
		{
			if (isConnected)
				if (moduleConfig.LeaveMessagesOnSuccess || moduleConfig.LeaveMessagesOnUnsuccess)
					{
						// With the defaults (leave on success false, on unsuccess true), a
						// successful message is deleted and a failed one kept; ProcessMail ignores
						// the return value.
						if (!moduleConfig.LeaveMessagesOnSuccess)
						{
							if (success)
							{
								pop3.DeleteMessage(mailIndex);
								return true;
							}
						}
						if (!moduleConfig.LeaveMessagesOnUnsuccess)
						{
							if (!success)
							{
								pop3.DeleteMessage(mailIndex);
							  return true;
							}
						}
					}
			return false;
		}
	}
}
