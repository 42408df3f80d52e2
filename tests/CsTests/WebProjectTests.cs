/*
 * Drives the project pages of a test web server through one Browser session per test, signed in as
 * the administrator, by posting each page's form the way a browser would. Names carry a
 * per-instance run tag, so repeated runs against the same database don't match each other's rows.
 * Form fills a page's form with changed fields, Post submits that form to the current location,
 * and Click adds image-button coordinates. NewProject and NewItem chain these helpers into whole
 * workflows. Uploads go around the Browser with a multipart request that shares its cookies, and
 * InBrowser runs client script in headless Chromium to get the form the page would post.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace CsTests
{
    /// <summary>
    /// As an xUnit class fixture, one instance is created and shared by all tests of
    /// WebProjectTests, so the server starts once for the class.
    /// </summary>
    public class ProjectWebServer : WebServer { public ProjectWebServer() : base(18085, true) { } }

    // Projects, tasks, bugs, requests, messages, attachments, copies and notification rules through the pages.
    [Collection("Web")]
    public class WebProjectTests : IClassFixture<ProjectWebServer>
    {
        readonly ProjectWebServer server;
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own tag and Browser.
        /// The tag is the hex ticks after their first six digits, e.g. "8DC4A1B2C3D4E5F" gives
        /// "B2C3D4E5F".
        /// </summary>
        readonly string run = DateTime.Now.Ticks.ToString("x").Substring(6);
        readonly Browser b = new Browser();
        public WebProjectTests(ProjectWebServer server)
        {
            this.server = server;
            string login = b.Get(server.Url + "Authentication.aspx");
            // The login form is posted to wherever the Browser ended up after the Get, not to the
            // URL that was requested.
            b.Submit(b.Location.AbsoluteUri, login, "userName", "Administrator", "password", "admin", "External", "Sign in");
        }

        static string[] Form(string page, params string[] changes) => Browser.Form(page, changes);

        /// <summary>
        /// The form goes to the Browser's current location, so page must be the result of the
        /// latest Get or Submit.
        /// </summary>
        string Post(string page, params string[] changes) => b.Submit(b.Location.AbsoluteUri, page, Form(page, changes));
        string Click(string page, string image, params string[] changes)
        {
            // An image button posts name.x and name.y instead of a name=value pair, and ASP.NET
            // takes those coordinates as the click. They follow the changes, so they are added to
            // the fields the caller set.
            var all = new List<string>(changes) { image + ".x", "1", image + ".y", "1" };
            return Post(page, all.ToArray());
        }

        int NewProject(string name)
        {
            string page = b.Get(server.Url + "ProjectDetails.aspx");
            page = Click(page, "SaveBtn1", "ProjectName", name);
            Assert.Contains("ProjectDetails.aspx?id=", b.Location.AbsoluteUri);
            // A saved project lands on "?id=N", and Substring(4) skips "?id=", so "?id=42" gives
            // 42. A refused save keeps the bare URL, and the assertion above fails first.
            return int.Parse(b.Location.Query.Substring(4));
        }

        int NewItem(string type, string title, int projectId)
        {
            string page = b.Get(server.Url + "TaskDetails.aspx?pgtype=" + type);
            // Naming projectList as __EVENTTARGET fires its postback, so the page reloads for the
            // chosen project before the save.
            page = Post(page, "projectList", projectId.ToString(), "__EVENTTARGET", "projectList");
            // Ticks the first assignee row (ctl01) so the saved item has an assignee.
            page = Click(page, "topButtons$SaveNClose", "taskTitle", title, "dgAss$ctl01$chkUser", "on");
            // The id is read from the expanded task tree by matching the link whose text is
            // exactly the title, so titles must be unique. With no match the group is empty and
            // int.Parse throws.
            return int.Parse(Regex.Match(b.Get(server.Url + "TaskNav2.aspx?expanded=all"),
                "TaskDetails.aspx\\?id=(\\d+)\">" + Regex.Escape(title) + "<").Groups[1].Value);
        }

        [Fact]
        public void ProjectIsCreatedListedDuplicatedAndDeleted_EmptyAndTakenNamesAreRefused()
        {
            int pid = NewProject("0P" + run);
            string page = b.Get(server.Url + "ProjectList.aspx");
            // The page is cut at this project's link, so the first duplicate button found belongs
            // to its row and not to a project listed earlier.
            string dup = Regex.Match(page.Substring(page.IndexOf(">0P" + run + "</a>")), "name=\"(ProjectsGrid\\$ctl\\d+\\$btnDuplicate)\"").Groups[1].Value;
            // Sends the duplicate flag, the new name and the source project id with the click on
            // that row's button.
            page = Click(page, dup, "doDuplicate", "true", "projName", "0Q" + run, "hProjID", pid.ToString());
            Assert.Contains(">0Q" + run + "</a>", page);
            page = Click(b.Get(server.Url + "ProjectDetails.aspx"), "SaveBtn1", "ProjectName", "");
            Assert.EndsWith("/ProjectDetails.aspx", b.Location.AbsolutePath);
            Assert.Contains("Enter a project name.", page);
            // Reuses the name of the project created above: no id reaches the query, and the
            // ErrorMessage span holds some text.
            page = Click(b.Get(server.Url + "ProjectDetails.aspx"), "SaveBtn1", "ProjectName", "0P" + run);
            Assert.Equal("", b.Location.Query);
            Assert.Matches("<span id=\"ErrorMessage\" class=\"err\">[^<]+</span>", page);
            // A stored category is edited and saved with the duration the grid shows (such as "0.00").
            page = b.Get(server.Url + "ProjectDetails.aspx?id=" + pid);
            page = Post(page, "__EVENTTARGET", CategoryLink(page, "Edit"));
            page = Post(page, "__EVENTTARGET", CategoryLink(page, "Save"));
            Assert.EndsWith("/ProjectDetails.aspx", b.Location.AbsolutePath);
            Assert.Contains(">Edit</a>", page);
            // Deletes the project created at the start, so its link must be gone from the list.
            Click(b.Get(server.Url + "ProjectDetails.aspx?id=" + pid), "DeleteBtn1");
            Assert.DoesNotContain(">0P" + run + "</a>", b.Get(server.Url + "ProjectList.aspx"));
        }

        /// <summary>
        /// Reads the control name out of a __doPostBack link whose text is the given word. The
        /// quotes may be written as &amp;#39; or literally, so both forms match. With no such link
        /// it returns "".
        /// </summary>
        static string CategoryLink(string page, string text) =>
            Regex.Match(page, "__doPostBack\\((?:&#39;|')(CategoriesGrid\\$[^&']+)(?:&#39;|'),[^)]*\\)\">" + text + "<").Groups[1].Value;

        [Fact]
        public void NoCustomerFilterListsAProjectAndABugWithoutCustomer()
        {
            NewItem("bug", "NoCust" + run, NewProject("0N" + run));
            string page = b.Get(server.Url + "ProjectList.aspx");
            // int.MaxValue is the value posted for the filter's no-customer entry, and posting it
            // as __EVENTTARGET re-filters the list.
            Assert.Contains(">0N" + run + "</a>", Post(page, "ddlCustomer", int.MaxValue.ToString(), "__EVENTTARGET", "ddlCustomer"));
            page = b.Get(server.Url + "BugList.aspx");
            Assert.Contains(">NoCust" + run + "</a>", Post(page, "ddlCustomer", int.MaxValue.ToString(), "__EVENTTARGET", "ddlCustomer"));
        }

        [Fact]
        public void TaskSubtaskBugAndRequestAreFiledAndListed()
        {
            int pid = NewProject("T" + run);
            int task = NewItem("task", "Task" + run, pid);
            // Opens a blank subtask form under the task just created, with its id negated in
            // subtaskid.
            string page = b.Get(server.Url + "TaskDetails.aspx?subtaskid=-" + task);
            Click(page, "topButtons$SaveNClose", "taskTitle", "Sub" + run, "dgAss$ctl01$chkUser", "on");
            Assert.Contains(">Sub" + run + "<", b.Get(server.Url + "TaskNav2.aspx?expanded=all"));
            NewItem("bug", "Bug" + run, pid);
            NewItem("request", "Req" + run, pid);
            Assert.Contains(">Bug" + run + "</a>", b.Get(server.Url + "BugList.aspx"));
            Assert.Contains(">Req" + run + "</a>", b.Get(server.Url + "RequestList.aspx"));
            // A new task with an empty title is refused with a message.
            page = Click(b.Get(server.Url + "TaskDetails.aspx?pgtype=task"), "topButtons$SaveNClose", "taskTitle", "");
            Assert.Contains("Enter a title.", page);
        }

        [Fact]
        public void MessageIsPostedAndDeleted()
        {
            int task = NewItem("task", "Msg" + run, NewProject("M" + run));
            string url = server.Url + "MessageBoard.aspx?id=" + task + "&type=1";
            string page = Click(b.Get(url), "MsgBoard$Post", "MsgBoard$NewMessage", "Hello <b>" + run + "</b>");
            Assert.Contains("Hello &ltb&gt" + run, page); // the board's own tag filter
            // Deletes the first message row (ctl01), the only one on this new task's board.
            page = Click(page, "MsgBoard$dgMessages$ctl01$btnDelete");
            // The board belongs to a fresh task, so no "Hello " anywhere means the one message is
            // gone.
            Assert.DoesNotContain("Hello ", b.Get(url));
        }

        [Fact]
        public void DescriptionWithBoldTextIsSaved()
        {
            int task = NewItem("task", "Bold" + run, NewProject("D" + run));
            Click(b.Get(server.Url + "TaskDetails.aspx?id=" + task), "topButtons$SaveNClose", "description", "<p><strong>" + run + "</strong></p>");
            // The reloaded card shows the saved markup HTML-encoded, which shows that the tags
            // were stored and not stripped.
            Assert.Contains("&lt;p&gt;&lt;strong&gt;" + run, b.Get(server.Url + "TaskDetails.aspx?id=" + task));
        }

        [Fact]
        public void AttachmentIsUploadedListedDownloadedAndDeleted_InThePopupAndOnTheTaskCard()
        {
            int pid = NewProject("A" + run);
            // The same Attach steps run on the project's attachment popup (type=2) and then on a
            // new task's card.
            Attach(server.Url + "Attachments.aspx?id=" + pid + "&type=2", "notes" + run + ".txt");
            Attach(server.Url + "TaskDetails.aspx?id=" + NewItem("task", "Att" + run, pid), "card" + run + ".txt");
        }

        void Attach(string url, string file)
        {
            string page = b.Get(url);
            // The upload is sent as multipart, so the page's __VIEWSTATE and __EVENTVALIDATION are
            // added to the clicked form's fields.
            var form = Hidden(page, Form(page, "Uploader$UploadBtn.x", "1", "Uploader$UploadBtn.y", "1"));
            Upload(url, form, "Uploader$fileAttach", file, "attached " + run);
            page = b.Get(url);
            Assert.Contains(">" + file + "</td>", page);
            // Takes the second match, which is a postback into the file grid. Each branch of the
            // pattern allows the quotes to be encoded or literal.
            string download = Regex.Matches(page, "__doPostBack\\(&#39;(Uploader\\$dgFiles[^&]*)&#39;|__doPostBack\\('(Uploader\\$dgFiles[^']*)'")[1].Value;
            // Strips the __doPostBack wrapper from the match, leaving only the control name.
            download = Regex.Match(download, "Uploader\\$dgFiles[^&']*").Value;
            // The download postback answers with the file's contents, so the body must equal the
            // uploaded text.
            Assert.Equal("attached " + run, b.Submit(url, page, Form(page, "__EVENTTARGET", download, "__EVENTARGUMENT", "")));
            page = b.Get(url);
            // Changing the trailing ctl01$ctl01 to ctl01$ctl00 targets the other postback control
            // in the same row. The check that follows shows that it removes the file.
            b.Submit(url, page, Form(page, "__EVENTTARGET", download.Replace("ctl01$ctl01", "ctl01$ctl00"), "__EVENTARGUMENT", ""));
            Assert.DoesNotContain(">" + file + "</td>", b.Get(url));
        }

        [Fact]
        public void TasksAreCopiedThroughTheCopyLoop()
        {
            int pid = NewProject("C" + run);
            int task = NewItem("task", "Copy" + run, pid);
            // ids is a comma-terminated list with one task, and Projects names the target project.
            string page = Click(b.Get(server.Url + "TaskNav2.aspx"), "btnCopy", "ids", task + ",", "Projects", pid.ToString());
            Assert.Contains("TaskDetails.aspx?id=", b.Location.AbsoluteUri);
            // Lands on the details page of a new task, whose id differs from the source's.
            Assert.NotEqual("?id=" + task, b.Location.Query);
            Click(page, "topButtons$SaveNClose", "dgAss$ctl01$chkUser", "on");
            // After the copy is saved, two tasks carry the same title in the tree.
            Assert.Equal(2, Regex.Matches(b.Get(server.Url + "TaskNav2.aspx?expanded=all"), ">Copy" + run + "<").Count);
        }

        [Fact]
        public void NotificationRuleIsAdded()
        {
            int pid = NewProject("N" + run);
            string page = Click(b.Get(server.Url + "NotificationList.aspx?id=" + pid), "buttonCreateNewNotification");
            // id=0 is the blank form for a new rule.
            Assert.Contains("NotificationDetails.aspx?id=0", b.Location.AbsoluteUri);
            Assert.Contains("Enter a title.", Click(page, "buttonSave_1", "textBoxTitle", ""));
            // Reloads the blank form and saves it with a title, the PM radio choice and the
            // AddComment action ticked.
            page = Click(b.Get(b.Location.AbsoluteUri), "buttonSave_1", "textBoxTitle", "Rule" + run, "radio", "PM", "checkBoxAddCommentTask", "on");
            Assert.Contains(">Rule" + run + "</a>", page);
            string id = Regex.Match(page, "NotificationDetails.aspx\\?id=(\\d+)\">Rule" + run + "<").Groups[1].Value;
            // The assignee action (AddComment) has its column.
            Assert.Contains("name=\"checkBoxAddCommentTask\" checked", b.Get(server.Url + "NotificationDetails.aspx?id=" + id));
        }

        // The page as a browser runs it: headless Chromium loads it (scripts from the web root), runs the script and gives
        // back the form as it would post it then, with the given image button clicked.
        string[] InBrowser(string page, string script, string button)
        {
            // A GUID makes the file and profile names unique. The page is saved inside the web
            // root so that its relative scripts load from disk.
            string name = "zxchrome" + Guid.NewGuid().ToString("N"), file = Path.Combine(server.Root, name + ".html"), dir = Path.Combine(Path.GetTempPath(), name);
            // The base tag points relative URLs at the web root. The appended script runs after
            // the page's own scripts and writes the serialized first form into a body attribute
            // that --dump-dom prints.
            File.WriteAllText(file, page.Replace("<head>", "<head><base href=\"file://" + server.Root + "/\">") +
                "<script>" + script + "; document.body.setAttribute('data-form', new URLSearchParams(new FormData(document.forms[0])));</script>");
            var psi = new ProcessStartInfo("/usr/bin/chromium", "--headless --no-sandbox --disable-gpu --disable-background-networking --disable-component-update " +
                "--disable-sync --no-first-run --user-data-dir=" + dir + " --dump-dom file://" + file) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            string dom;
            // stderr is read asynchronously and dropped, so a full error pipe can't stall Chromium
            // while stdout is read to the end.
            using (var p = Process.Start(psi)) { p.ErrorDataReceived += (s, e) => { }; p.BeginErrorReadLine(); dom = p.StandardOutput.ReadToEnd(); p.WaitForExit(); }
            File.Delete(file); Directory.Delete(dir, true);
            var form = new List<string> { button + ".x", "1", button + ".y", "1" };
            // The attribute comes back HTML-encoded. Decoded it is a query string like
            // "a=1&b=x+y", which splits into a, 1, b, "x y" after URL-decoding.
            foreach (string pair in WebUtility.HtmlDecode(Regex.Match(dom, "data-form=\"([^\"]*)\"").Groups[1].Value).Split('&'))
                form.AddRange(Array.ConvertAll(pair.Split('='), WebUtility.UrlDecode));
            return form.ToArray();
        }

        // The messages the SMTP server of scripts/mail.sh has written to the address that contain the text, after a wait.
        static int Mails(string address, string text, int atLeast)
        {
            int n = 0;
            // Polls every 200 ms for at most 150 rounds (about 30 s) and stops once atLeast mails
            // are found, but never before 15 rounds (about 3 s). With atLeast 0, the count is
            // still taken after 3 s, so a late mail is seen.
            for (int i = 0; i < 150 && (n < atLeast || i < 15); i++, System.Threading.Thread.Sleep(200))
                n = Array.FindAll(Directory.GetFiles("/tmp/zalterex-mail/smtp/new"), f => { string m = File.ReadAllText(f); return m.Contains(address) && m.Contains(text); }).Length;
            return n;
        }

        [Fact]
        public void UserAddedToARuleOnThePageGetsItsMailsAndOneRemovedNoLonger()
        {
            int pid = NewProject("R" + run);
            Click(b.Get(server.Url + "UserDetail.aspx"), "topButtons$SaveNClose", "UserName", "m" + run, "DisplayName", "Mail " + run,
                "Email", "m" + run + "@localhost", "Password", "pw", "ConfirmPassword", "pw", "Roles", "3");
            // The user row is removed by SQL even when an assertion fails.
            try
            {
                // Selects the user in one list and clicks a button; a new rule sends its Task Add mails to the users it lists.
                string pick = "var l = byId('{0}'); for (var i = 0; i < l.options.length; i++) l.options[i].selected = l.options[i].text == 'Mail " + run +
                    "'; byId('{1}').click(); document.forms[0].textBoxTitle.value = 'Mails" + run + "'";
                string url = server.Url + "NotificationDetails.aspx?id=0&projectid=" + pid;
                // The form comes wholly from the Chromium run, so Submit gets an empty page.
                // string.Format fills the list and button ids into pick, and the title is set in
                // the same script.
                b.Submit(url, "", InBrowser(b.Get(url), string.Format(pick, "listBoxBrowseUsers", "buttonAddNew"), "buttonSave_1"));
                NewItem("task", "Sent" + run, pid);
                // Exactly one mail shows that the listed user was notified once for the task
                // added.
                Assert.Equal(1, Mails("m" + run + "@localhost", "Sent" + run, 1));
                string page = b.Get(server.Url + "NotificationList.aspx?id=" + pid);
                url = server.Url + "NotificationDetails.aspx?id=" + Regex.Match(page, "NotificationDetails.aspx\\?id=(\\d+)\">Mails" + run + "<").Groups[1].Value;
                // The same script with the other list and the Remove button takes the user off the
                // saved rule.
                b.Submit(url, "", InBrowser(b.Get(url), string.Format(pick, "listBoxAddedUsers", "buttonRemove"), "buttonSave_1"));
                NewItem("task", "Kept" + run, pid);
                // Zero after the minimum wait shows that the removed user no longer gets the
                // rule's mails.
                Assert.Equal(0, Mails("m" + run + "@localhost", "Kept" + run, 0));
            }
            finally { WebAdminTests.Sql("DELETE FROM TT_Users WHERE UserName = @p0", "m" + run); }
        }

        [Fact]
        public void MemberIsAddedAndGetsProjectPermissions()
        {
            int pid = NewProject("U" + run);
            Click(b.Get(server.Url + "UserDetail.aspx"), "topButtons$SaveNClose", "UserName", "u" + run, "DisplayName", "User " + run,
                "Email", "u" + run + "@example.com", "Password", "pw", "ConfirmPassword", "pw", "Roles", "3");
            string page = Click(b.Get(server.Url + "ProjectDetails.aspx?id=" + pid), "MembersListBtn");
            // Finds the grid row prefix, e.g. "dgProjectUsers$ctl05$", whose checkbox is followed
            // by the new user's name cell without crossing into another row.
            string row = Regex.Match(page, "name=\"(dgProjectUsers\\$ctl\\d+\\$)cbCheckUser\"[^>]*/>(?:(?!<tr).)*?</td><td>User " + run + "</td>", RegexOptions.Singleline).Groups[1].Value;
            // Ticks that row's checkbox and sets its role to 3 before saving.
            Click(page, "btnSave", row + "cbCheckUser", "on", row + "ddlUserRole", "3");
            Assert.Contains("<td>User " + run + "</td>", b.Get(server.Url + "ProjectDetails.aspx?id=" + pid));
            // HtmlDecode turns the link's &amp; into &, so the query reaches the server intact.
            string link = Regex.Match(b.Get(server.Url + "ProjectMembers.aspx?id=" + pid), "href=\"(EditSecurity.aspx\\?type=3[^\"]*)\"").Groups[1].Value;
            Assert.Contains("name=\"", b.Get(server.Url + WebUtility.HtmlDecode(link)));
            // Together with the field check, this shows that the security page was served and not
            // redirected away.
            Assert.Contains("/EditSecurity.aspx", b.Location.AbsolutePath);
        }

        [Fact]
        public void CustomFieldOfTheProjectCardIsSaved()
        {
            // Choosing entity 1 posts back, so the field added next belongs to that entity's card.
            string page = Post(b.Get(server.Url + "CustomFieldsSetup.aspx"), "ddlEntity", "1", "__EVENTTARGET", "ddlEntity");
            Click(page, "btnFieldAdd", "tbName", "F" + run, "ddlType", "1");
            string url = server.Url + "ProjectDetails.aspx?id=" + NewProject("F" + run);
            page = b.Get(url);
            // The page is cut at the field's label, so the first textBoxString after it is that
            // field's input.
            string row = Regex.Match(page.Substring(page.IndexOf(">F" + run + "<")), "name=\"(custFields\\$dgFields\\$ctl\\d+\\$textBoxString)\"").Groups[1].Value;
            Click(page, "SaveBtn1", row, "value " + run);
            Assert.Contains("value=\"value " + run + "\"", b.Get(url));
        }

        [Fact]
        public void TasksAreImportedFromCsv()
        {
            int pid = NewProject("I" + run);
            string url = server.Url + "TaskImportCsv.aspx";
            string page = b.Get(url);
            // The CSV uses ";" as separator, and cbSkipFirstLine drops its header row.
            page = Upload(url, Hidden(page, Form(page, "submitCSV.x", "1", "submitCSV.y", "1", "cbSkipFirstLine", "on")), "AttachedCSV", "t.csv", "Name;Description\nCsv" + run + ";From the file\n");
            // Maps column 0 to the first row of the mapping grid and column 1 to the second, and
            // picks the target project.
            Click(page, "acceptCollumns", "ddlProjects", pid.ToString(), "dgCollumns$ctl01$ddlCollumn", "0", "dgCollumns$ctl02$ddlCollumn", "1");
            Assert.Contains("TaskDetails.aspx?id=", b.Location.AbsoluteUri);
            Assert.Contains(">Csv" + run + "<", b.Get(server.Url + "TaskNav2.aspx?expanded=all"));
        }

        [Fact]
        public void ProjectIsImportedFromAProjectFile()
        {
            // A minimal project file: one 16-hour task (ISO 8601 duration) assigned to one
            // resource.
            string xml = "<Project><Title>X" + run + "</Title><Subject>From a file</Subject><Tasks><Task><UID>1</UID><Name>Design" + run +
                "</Name><OutlineNumber>1</OutlineNumber><OutlineLevel>1</OutlineLevel><Duration>PT16H0M0S</Duration></Task></Tasks>" +
                "<Resources><Resource><UID>1</UID><Name>Ann</Name></Resource></Resources><Assignments><Assignment><TaskUID>1</TaskUID><ResourceUID>1</ResourceUID></Assignment></Assignments></Project>";
            string url = server.Url + "ProjectImportFile.aspx";
            string page = b.Get(url);
            page = Upload(url, Hidden(page, Form(page, "submitXML.x", "1", "submitXML.y", "1")), "AttachedXML", "p.xml", xml);
            // The resource from the file is listed for mapping to users.
            Assert.Contains(">Ann</td>", page);
            // An emptied project name is refused.
            Assert.Contains("Enter a project name.", b.Submit(url, page, Form(page, "acceptUsers.x", "1", "acceptUsers.y", "1", "tbProjName", "")));
            // Posts the same page again with the name field as the page filled it.
            b.Submit(url, page, Form(page, "acceptUsers.x", "1", "acceptUsers.y", "1"));
            Assert.Contains("ProjectDetails.aspx?id=", b.Location.AbsoluteUri);
            Assert.Contains(">Design" + run + "<", b.Get(server.Url + "TaskNav2.aspx?expanded=all"));
        }

        static List<string> Hidden(string page, string[] form)
        {
            var list = new List<string>(form);
            // The pattern expects the attributes in the order name, id, value. Values are
            // HTML-decoded because they are sent raw in the multipart body.
            foreach (Match m in Regex.Matches(page, "name=\"(__VIEWSTATE|__EVENTVALIDATION)\" id=\"\\w+\" value=\"([^\"]*)\""))
            { list.Add(m.Groups[1].Value); list.Add(WebUtility.HtmlDecode(m.Groups[2].Value)); }
            return list;
        }

        string Upload(string url, List<string> fields, string fileField, string fileName, string content)
        {
            // Browser keeps its cookies in a private field named cookies. Reflection reads it so
            // that this request carries the signed-in session.
            var cookies = (CookieContainer)typeof(Browser).GetField("cookies", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(b);
            string boundary = "----zx" + run, body = "";
            for (int i = 0; i < fields.Count; i += 2)
                body += "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + fields[i] + "\"\r\n\r\n" + fields[i + 1] + "\r\n";
            // The file part comes last and is sent as text/plain. The boundary followed by "--"
            // closes the body.
            body += "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + fileField + "\"; filename=\"" + fileName + "\"\r\nContent-Type: text/plain\r\n\r\n" + content + "\r\n--" + boundary + "--\r\n";
            var rq = (HttpWebRequest)WebRequest.Create(url);
            rq.CookieContainer = cookies; rq.Method = "POST"; rq.ContentType = "multipart/form-data; boundary=" + boundary;
            byte[] data = Encoding.UTF8.GetBytes(body);
            using (var s = rq.GetRequestStream()) s.Write(data, 0, data.Length);
            // GetResponse throws a WebException on an error status, so a failed upload fails the
            // test.
            using (var r = new StreamReader(rq.GetResponse().GetResponseStream())) return r.ReadToEnd();
        }
    }
}
