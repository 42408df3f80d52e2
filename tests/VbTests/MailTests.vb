Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Xml
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.BugByEmail

''' <summary>
''' Notifications out through the SMTP server and bugs in from the POP3 mailbox, against the mail servers of
''' scripts/mail.sh (mailbox folders in the appSettings).
''' </summary>
<Collection("Solvetix.Core.Configuration")>
Public Class MailTests
    Implements IDisposable
    ' The test configuration, read as a file: once System.Web has set up its configuration system, GetConfig and
    ' AppSettings look for a web.config.
    Private Shared ReadOnly Config As New XmlDocument()

    ''' <summary>
    ''' Runs once, before any test of the class touches Config, and loads the configuration file the
    ''' test runner gave the AppDomain; Folders and Settings then query this one XmlDocument.
    ''' </summary>
    Shared Sub New()
        Config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
    End Sub

    Private Shared Function Folders(key As String) As String
        ' The key is pasted into an XPath over the appSettings add elements. A key that no element
        ' carries makes SelectSingleNode return Nothing, so reading .Value throws a
        ' NullReferenceException instead of giving a default.
        Return Config.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']/@value").Value
    End Function

    ' Services clear the web cache of the running request.
    Public Sub New()
        ' xUnit builds a new instance of the class for every test, so this runs before each test.
        DataFixture.Ensure()
        ' A fake request to the local root, with its output going to a StringWriter that nothing
        ' reads. This is only enough to make HttpContext.Current non-null on the test thread; Poll
        ' sets it back to Nothing for the rest of its test.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New StringWriter()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the ambient context, so nothing this test set is left for the next one.
        HttpContext.Current = Nothing
    End Sub

    Private Shared Function Admin() As User
        ' User 1 is used as the acting user everywhere; the "by Administrator" text the mail
        ' assertions look for is taken to be that user's name.
        Return CType(UserService.Mapper.Find(1), User)
    End Function

    ' The messages the SMTP server has written that contain text.
    Private Shared Function Sent(text As String) As List(Of String)
        ' Only the maildir's "new" subfolder is scanned. Every file there is read in full on each
        ' call, so the wait loops re-read all delivered mail every 200 ms.
        Dim found As New List(Of String)
        For Each f In Directory.GetFiles(Path.Combine(Folders("SmtpMaildir"), "new"))
            Dim m = File.ReadAllText(f)
            ' A plain substring test, so a match in the subject, an address or the body all count.
            ' Each test keeps its own messages apart from earlier mail by using a fresh token.
            If m.Contains(text) Then found.Add(m)
        Next
        Return found
    End Function

    Private Shared Function NewProject(name As String, ParamArray members() As User) As Project
        Dim pm As New ProjectMemberCollection
        For Each u In members
            ' Each member joins under the role ID stored on its user, so users created with role 3
            ' become role-3 members.
            pm.Add(New ProjectMember() With {.UserID = u.UserID, .RoleID = u.RoleID})
        Next
        ' Admin() is passed as the acting user but is not added to the member list, so only the
        ' given users are members.
        Return ProjectService.AddNewProject(name, "", "", "", Project.BillingTypeEnum.ProjectHourly, 0D, 1,
            "<autoassign><bugs userID=""0"" /><requests userID=""0"" /></autoassign>", Nothing, pm, Nothing, 0, 0,
            Nothing, Nothing, Admin(), 0, 3, "", "")
    End Function

    <Fact>
    Public Sub TaskAddEditCompleteSendsOneMailPerRuleActionAndRecipient()
        ' The first eight hex digits of a dash-less GUID, for example "3f2a9c1b". The token goes
        ' into every name, address and title, so this test's rows and mails can be told apart from
        ' those of other runs.
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Both users get role 3 and a localhost address. The display name, such as "Ann 3f2a9c1b",
        ' is what the "Dear" greeting in the assertions is matched against.
        Dim a = UserService.AddNewUser("mail-a-" & token, 3, "a-" & token & "@localhost", "Ann " & token, "pw", 0D)
        Dim b = UserService.AddNewUser("mail-b-" & token, 3, "b-" & token & "@localhost", "Bob " & token, "pw", 0D)
        Dim prj = NewProject("Mail project " & token, a, b)
        Dim actions As New ActionCollection
        For Each act As Action In NotificationService.Instance.GetAllActions()
            ' Keeps every Task action except Assign and Delete. Of the kept actions, the steps
            ' below are expected to fire only add, edit and complete, as the asserted total of six
            ' shows.
            If act.Target = "Task" AndAlso act.Operation <> Operation.Assign AndAlso act.Operation <> Operation.Delete Then actions.Add(act)
        Next
        ' The rule names no extra users, so the asserted recipients are just the two project
        ' members a and b.
        NotificationService.Instance.AddNewNotification(prj.ProjectID, True, False, True, "Task mail " & token, actions, New UserCollection)

        Dim cat = CType(prj.Categories(0), Category).CategoryID
        ' The admin adds the task with an empty assignee array and status Available. This fires
        ' the "Task added" action while the task still has its original title.
        Dim t = TaskService.AddNewTask(Admin(), "Details", "Task " & token, "", "", prj.ProjectID, 0, TaskStatus.DefaultStatuses.Available, cat,
            New Integer() {}, Nothing, False, Task.BillingTypeEnum.None, 0D, "", 0, 3)
        ' Two saves in order: the first changes only the title (an edit), and the second keeps the
        ' new title and sets the status to Complete.
        For Each change In {New With {.Title = "Task " & token & " renamed", .Status = TaskStatus.DefaultStatuses.Available},
                            New With {.Title = "Task " & token & " renamed", .Status = TaskStatus.DefaultStatuses.Complete}}
            ' The last argument is Nothing, so no assignee list is sent. No assignee change is
            ' made, which keeps the count at three actions.
            TaskService.UpdateTask(Admin(), t.TaskID, "Details", change.Title, "", "", prj.ProjectID, 0, change.Status, cat, New AttachmentCollection(),
                False, Task.BillingTypeEnum.None, 0D, Date.MinValue, 0, 3, Nothing)
        Next

        ' Sending runs on background threads; 3 actions x 2 recipients (the initiator gets none).
        Dim deadline = Date.Now.AddSeconds(30)
        ' Polls every 200 ms until six matching mails exist or 30 seconds pass. A timeout does not
        ' fail the test here; the count assertion below does.
        While Sent(token).Count < 6 AndAlso Date.Now < deadline
            Threading.Thread.Sleep(200)
        End While
        ' The extra second lets any surplus mail arrive, so a seventh message makes Equal(6) fail
        ' instead of going unnoticed.
        Threading.Thread.Sleep(1000)
        Dim mails = Sent(token)
        Assert.Equal(6, mails.Count)
        ' Ann gets one mail per action, so 3 of the 6 carry her address and greeting; the other 3
        ' must be Bob's.
        Assert.Equal(3, mails.FindAll(Function(m) m.Contains("a-" & token & "@localhost") AndAlso m.Contains("Dear Ann " & token)).Count)
        For Each act In {"Task added", "Task edited", "Task completed"}
            ' Each action's subject appears once per recipient: 3 actions × 2 recipients = 6
            ' mails.
            Assert.Equal(2, mails.FindAll(Function(m) m.Contains(act & " by Administrator")).Count)
        Next
        ' Only the edit and complete mails show the renamed title, because the "added" mail went
        ' out before the rename: 2 actions × 2 recipients = 4.
        Assert.Equal(4, mails.FindAll(Function(m) m.Contains("<b>Task " & token & " renamed</b>")).Count)
    End Sub

    ' A project whose member gets the mails of one rule on the given Task actions, and a task in it without assignees.
    Private Shared Function RuleAndTask(token As String, ByRef a As User, ParamArray ops() As Operation) As Task
        ' Returned through ByRef, because the function's own result is the task; the caller needs
        ' the member to assign it later.
        a = UserService.AddNewUser("mail-r-" & token, 3, "r-" & token & "@localhost", "Rae " & token, "pw", 0D)
        Dim prj = NewProject("Rule project " & token, a)
        Dim actions As New ActionCollection
        For Each act As Action In NotificationService.Instance.GetAllActions()
            ' Array.IndexOf over the ParamArray keeps only the Task actions whose operation was
            ' named. For example, passing only AddComment gives a one-action rule.
            If act.Target = "Task" AndAlso Array.IndexOf(ops, act.Operation) >= 0 Then actions.Add(act)
        Next
        NotificationService.Instance.AddNewNotification(prj.ProjectID, True, False, True, "Rule " & token, actions, New UserCollection)
        ' The task starts with no assignees, so the first Assign call is always a change of
        ' assignees.
        Return TaskService.AddNewTask(Admin(), "Details", "Task " & token, "", "", prj.ProjectID, 0, TaskStatus.DefaultStatuses.Available,
            CType(prj.Categories(0), Category).CategoryID, New Integer() {}, Nothing, False, Task.BillingTypeEnum.None, 0D, "", 0, 3)
    End Function

    ' Saves the task with the given title and status and the member as its only assignee.
    Private Shared Sub Assign(t As Task, member As User, title As String, status As Integer)
        ' The project and category come from the task itself. The assignee list is replaced by the
        ' one member ID, while the title and status passed decide whether the save also counts as
        ' an edit or a completion.
        TaskService.UpdateTask(Admin(), t.TaskID, "Details", title, "", "", t.ProjectID, 0, status, t.CategoryID, New AttachmentCollection(),
            False, Task.BillingTypeEnum.None, 0D, Date.MinValue, 0, 3, New Integer() {member.UserID})
    End Sub

    ' The sent messages that contain text, once count of them are there (or 30 s have passed) and a second more.
    Private Shared Function SentAfter(text As String, count As Integer) As List(Of String)
        Dim deadline = Date.Now.AddSeconds(30)
        ' Stops waiting as soon as count messages match. A count of 0 returns after just the extra
        ' second.
        While Sent(text).Count < count AndAlso Date.Now < deadline
            Threading.Thread.Sleep(200)
        End While
        ' The pause lets any extra mail land, so the caller's exact-count assertion can catch it.
        Threading.Thread.Sleep(1000)
        Return Sent(text)
    End Function

    <Fact>
    Public Sub AssigneeChangeMailsTheRuleOfTheAssigneeAction()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim member As User = Nothing
        ' The rule listens only to AddComment, and the title and status stay unchanged. The
        ' assertions therefore expect the assignee change alone to produce mail, under the
        ' "assignees changed" subject.
        Assign(RuleAndTask(token, member, Operation.AddComment), member, "Task " & token, TaskStatus.DefaultStatuses.Available)
        Dim mails = SentAfter(token, 1)
        Assert.Single(mails)
        Assert.Contains("Task assignees changed by Administrator", mails(0))
        Assert.Contains("r-" & token & "@localhost", mails(0))
    End Sub

    <Fact>
    Public Sub ActionWithoutRuleDoesNotDropTheMailsOfTheOthers()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Renaming, completing and assigning at once gives Complete, AddComment (no rule here) and Edit.
        Dim member As User = Nothing
        ' Appending " done" makes the save an edit, and status Complete makes it a completion;
        ' both happen in the same save as the assignment.
        Assign(RuleAndTask(token, member, Operation.Edit, Operation.Complete), member, "Task " & token & " done", TaskStatus.DefaultStatuses.Complete)
        Dim mails = SentAfter(token, 2)
        ' Two mails, one for each ruled action to the single member; the AddComment mail never
        ' appears.
        Assert.Equal(2, mails.Count)
        Assert.Single(mails.FindAll(Function(m) m.Contains("Task completed by Administrator")))
        Assert.Single(mails.FindAll(Function(m) m.Contains("Task edited by Administrator")))
    End Sub

    <Fact>
    Public Sub MailWithoutServerIsNotSentAndAFailedSendIsLogged()
        ' The mapper registered for UserOptions is cast to DACUserOps to reach SaveSMTPSettings.
        ' The cast throws an InvalidCastException if the registry returns another type.
        Dim ops = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(UserOptions)), ZalteRex.DataFacade.Operations.DACUserOps)
        Dim name = "", address = "", server = "", account = "", pwd = ""
        ' The five locals are filled ByRef with the current SMTP settings, so the Finally block
        ' can put them back.
        ZalteRex.DataFacade.Operations.DACUserOps.PopulateSMTPSettings(name, address, server, account, pwd)
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A fresh temp folder named with the token, so any file in it is this test's log.
        Dim logDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zxlog" & token)).FullName
        ZalteRex.Common.Configuration.NotificationLogPath = logDir
        Try
            ' With an empty server name, the send is expected to be skipped without writing a log,
            ' which the next assertion checks.
            ops.SaveSMTPSettings(name, address, "", account, pwd)
            ZalteRex.Common.Configuration.Emailer.SendEmail("Unsent " & token, "Body " & token, "Ann", "ann@localhost")
            Assert.Empty(Directory.GetFiles(logDir))
            ' Nothing listens on this loopback address (the SMTP server is bound to 127.0.0.1 only).
            ops.SaveSMTPSettings(name, address, "127.0.0.2", account, pwd)
            ' Connecting to an address where nothing listens fails, and this is the only send
            ' expected to write a log entry.
            ZalteRex.Common.Configuration.Emailer.SendEmail("Refused " & token, "Body " & token, "Ann", "ann@localhost")
        Finally
            ' Restores the original settings even when a send or an assertion throws, so later
            ' tests mail through the real server again.
            ops.SaveSMTPSettings(name, address, server, account, pwd)
            ZalteRex.Common.Configuration.NotificationLogPath = ""
        End Try
        ' Neither message reached the SMTP maildir.
        Assert.Empty(Sent(token))
        ' Reads the first log file. If none was written, indexing the empty array throws an
        ' IndexOutOfRangeException and the test fails there.
        Dim log = File.ReadAllText(Directory.GetFiles(logDir)(0))
        Assert.Contains("Message to Ann <ann@localhost> was sent unsuccessfully", log)
        Assert.Contains("Subject: Refused " & token, log)
    End Sub

    ' Puts a message in the POP3 mailbox as a mail server delivers to a Maildir.
    Private Shared Function Deliver(subject As String, body As String) As String
        ' A GUID-based name with a ".test" suffix. It is returned so InMailbox and the cleanup can
        ' find the message.
        Dim name = Guid.NewGuid().ToString("N") & ".test"
        Dim tmp = Path.Combine(Folders("Pop3Maildir"), "tmp", name)
        ' A minimal message: From, Subject, a blank line, then the body, with CRLF line ends.
        File.WriteAllText(tmp, "From: Reporter <reporter@localhost>" & vbCrLf & "Subject: " & subject & vbCrLf & vbCrLf & body & vbCrLf)
        ' Writing into tmp and then moving into new follows the Maildir delivery rule, so a reader
        ' of new never sees a half-written file.
        File.Move(tmp, Path.Combine(Folders("Pop3Maildir"), "new", name))
        Return name
    End Function

    Private Shared Function InMailbox(name As String) As Boolean
        For Each folder In {"new", "cur"}
            For Each f In Directory.GetFiles(Path.Combine(Folders("Pop3Maildir"), folder))
                ' StartsWith rather than equality, because a Maildir reader that moves a message
                ' into cur appends flags to its name, for example "name:2,S".
                If Path.GetFileName(f).StartsWith(name) Then Return True
            Next
        Next
        Return False
    End Function

    ' The module as the web application holds it after Init (which reads web.config), with a fresh log.
    Private Class HostedModule
        Inherits BugByEmailModule
        Public Sub New()
            app = New HttpApplication()
            ' app is set from the base module. Dropping the "bugLogStore" key before each poll
            ' keeps lines from an earlier poll out of the page that Poll reads back.
            app.Application.Remove("bugLogStore")
        End Sub
    End Class

    ' One poll of the module, returning the log page BugByEmail.axd shows.
    Private Shared Function Poll(config As BugByEmailConfiguration) As String
        HttpContext.Current = Nothing ' the module polls on a timer thread, outside any request
        Dim mdl As New HostedModule()
        ' Call New runs the method on an object nobody keeps. The processor reads the mailbox with
        ' the given configuration and reports through mdl.
        Call New MailProcessor(config, mdl).ProcessMail()
        Dim page As New StringWriter()
        ' The handler renders the log into page through a new fake request for BugByEmail.axd.
        ' That context is not made current, so HttpContext.Current stays Nothing after Poll.
        Call New BugByEmailConfig().ProcessRequest(New HttpContext(New HttpRequest("", "http://localhost/BugByEmail.axd", ""), New HttpResponse(page)))
        Return page.ToString()
    End Function

    ' The BugByEmail section of the test configuration through its handler, with one attribute changed if given.
    Private Shared Function Settings(Optional attribute As String = Nothing, Optional value As String = Nothing) As BugByEmailConfiguration
        ' Cloning means the attribute edit changes a copy, not the shared Config that the other
        ' tests read unchanged.
        Dim section = Config.SelectSingleNode("/configuration/BugByEmail").Clone()
        ' attribute is an XPath relative to the section, such as "Connection/@password". A path
        ' that matches nothing makes this line throw a NullReferenceException.
        If attribute IsNot Nothing Then section.SelectSingleNode(attribute).Value = value
        ' Builds the configuration object from the XML node the same way the configuration system
        ' would, without a parent object or context.
        Return CType(New BugByEmailSectionHandler().Create(Nothing, Nothing, section), BugByEmailConfiguration)
    End Function

    Private Shared Function Bugs(text As String) As List(Of Task)
        Dim found As New List(Of Task)
        ' Scans every task in the mapper's list and keeps bugs whose title holds the text.
        For Each t As Task In TaskService.Mapper.GetList()
            If t.TaskType = Task.TaskTypeEnum.Bug AndAlso t.Title.Contains(text) Then found.Add(t)
        Next
        Return found
    End Function

    <Fact>
    Public Sub MailboxMessagesBecomeBugsInTheConfiguredProjectAndLeaveTheMailbox()
        Dim config = Settings()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim member = UserService.AddNewUser("mail-m-" & token, 3, "m-" & token & "@localhost", "Max " & token, "pw", 0D)
        ' The project is named after the section's ProjectName, so the module files the polled
        ' bugs into it.
        Dim prj = NewProject(config.ProjectName, member)
        Dim actions As New ActionCollection
        For Each act As Action In NotificationService.Instance.GetAllActions()
            ' The rule has only the Bug Add action, so each filed bug should mail the member once.
            If act.Target = "Bug" AndAlso act.Operation = Operation.Add Then actions.Add(act)
        Next
        NotificationService.Instance.AddNewNotification(prj.ProjectID, True, False, True, "Bug mail " & token, actions, New UserCollection)
        ' Two messages; the first body has a CRLF between its lines.
        Dim names = {Deliver("Crash " & token, "Line one" & vbCrLf & "line two"), Deliver("Hang " & token, "Other body")}

        ' A single poll is expected to handle both messages.
        Poll(config)

        Dim filed = Bugs(token)
        Assert.Equal(2, filed.Count)
        Dim crash = filed.Find(Function(t) t.Title = "Crash " & token)
        Assert.Equal(prj.ProjectID, crash.ProjectID)
        ' The CRLF in the mail body becomes "<br>" in the description: "Line one" CRLF "line two"
        ' gives "Line one<br>line two".
        Assert.Contains("Line one<br>line two", crash.Description)
        Assert.Contains("Other body", filed.Find(Function(t) t.Title = "Hang " & token).Description)
        ' Neither message is left in new or cur after the poll.
        Assert.False(InMailbox(names(0)) OrElse InMailbox(names(1)))
        ' One mail to the member for each bug filed.
        Assert.Equal(2, SentAfter("m-" & token & "@localhost", 2).Count)
    End Sub

    <Fact>
    Public Sub WrongPop3PasswordIsLoggedAndFilesNothing()
        ' Only the password attribute of the Connection element changes, to "wrong".
        Dim config = Settings("Connection/@password", "wrong")
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim name = Deliver("Lost " & token, "Body")
        Try
            Assert.Contains("Authentication failed", Poll(config))
            Assert.Empty(Bugs(token))
            ' The message is still in the mailbox, since no bug was filed from it.
            Assert.True(InMailbox(name))
        Finally
            ' Removes the test message so a later poll does not file it. File.Delete does nothing
            ' if the file is already gone.
            File.Delete(Path.Combine(Folders("Pop3Maildir"), "new", name))
        End Try
    End Sub
End Class
