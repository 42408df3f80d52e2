/*
 * Drives the admin pages over HTTP against the web server of the AdminWebServer fixture. Each test
 * signs in through the login form, posts ASP.NET forms with Browser, and then checks the resulting
 * page, the redirect location or rows read directly with SQL. Every name a test creates ends with
 * the run suffix, which keeps rows from different tests apart and lets Dispose delete the test's
 * users. Helpers insert projects, tasks and memberships straight into the database where no page
 * is under test.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Net;
using System.Text.RegularExpressions;
using Xunit;

namespace CsTests
{
    // Its own ports, so that it never meets the shutdown of another class's server.
    public class AdminWebServer : WebServer { public AdminWebServer() : base(18083, true) { } }

    // Users, customers, roles, permissions, options, default lists, custom fields and search over HTTP.
    [Collection("Web")]
    public class WebAdminTests : IClassFixture<AdminWebServer>, IDisposable
    {
        /// <summary>
        /// One server is shared by all tests of this class through IClassFixture.
        /// </summary>
        readonly AdminWebServer server;
        /// <summary>
        /// The hex tick count from the seventh character on. xUnit makes a new instance for each
        /// test, so each test gets its own suffix for the names it creates.
        /// </summary>
        readonly string run = DateTime.Now.Ticks.ToString("x").Substring(6);
        public WebAdminTests(AdminWebServer server) { this.server = server; }

        // The trial licence lists 5 users and 5 customers at most, so each test removes the users it added.
        public void Dispose() { Sql("DELETE FROM TT_Users WHERE UserName LIKE @p0", "%" + run); }

        /// <summary>
        /// Fills the page's form with the changes (name then value, in pairs) and posts it back to
        /// the browser's current address.
        /// </summary>
        static string Post(Browser b, string page, params string[] changes) => b.Submit(b.Location.AbsoluteUri, page, Browser.Form(page, changes));
        static string Click(Browser b, string page, string image, params string[] changes)
        {
            // An image button click reaches the server as name.x and name.y fields, so both are
            // added with 1 after the other changes.
            var all = new List<string>(changes) { image + ".x", "1", image + ".y", "1" };
            return Post(b, page, all.ToArray());
        }

        Browser SignIn(string user, string password) => SignIn(server.Url, user, password);

        /// <summary>
        /// Posts the login form from Default.aspx and returns the browser with its cookies.
        /// Location shows where the sign-in landed, for example AccessDenied or ProjectList.
        /// </summary>
        internal static Browser SignIn(string url, string user, string password)
        {
            var b = new Browser();
            string login = b.Get(url + "Default.aspx");
            b.Submit(b.Location.AbsoluteUri, login, "userName", user, "password", password, "External", "Sign in");
            return b;
        }

        Browser Admin()
        {
            Browser b = SignIn("Administrator", "admin");
            // The administrator lands on the user list after signing in; any other location means
            // the sign-in failed.
            Assert.Equal("/UserList.aspx", b.Location.AbsolutePath);
            return b;
        }

        // UserDetail.aspx, new account: the page it lands on after Save and close.
        internal static string AddUser(Browser b, string url, string name, string role, string company = "")
        {
            // Password and ConfirmPassword are both "pw", which later sign-ins rely on. company is
            // empty unless the user is a customer's.
            string page = b.Get(url + "UserDetail.aspx");
            return Click(b, page, "topButtons$SaveNClose", "UserName", name, "DisplayName", name + " D", "Email", name + "@example.com",
                "Password", "pw", "ConfirmPassword", "pw", "Roles", role, "CustList", company);
        }

        internal static object Sql(string sql, params object[] values)
        {
            using (var c = new SqlConnection("server=127.0.0.1,14330;Trusted_Connection=false;database=ZalteRexWebTest;uid=sa;pwd=x;Pooling=false"))
            using (var cmd = new SqlCommand(sql, c))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                c.Open();
                return cmd.ExecuteScalar();
            }
        }

        int NewProject(string name, string taskTitle = null, string taskDescription = null)
        {
            // Each project and task also gets a TT_Workflow row naming its ObjectID; only the
            // ObjectType differs, 1 for the project and 3 for the task.
            int p = Convert.ToInt32(Sql("INSERT INTO TT_Projects (Name, Status, Priority) VALUES (@p0, 1, 1); SELECT @@IDENTITY", name));
            Sql("INSERT INTO TT_Workflow (OwnerID, EntryDate, ObjectID, UserID, ObjectType, Action) VALUES (1, @p0, @p1, 1, 1, 1)", DateTime.Now, p);
            // Returns the project id when no task title is given, and otherwise the new task's id.
            if (taskTitle == null) return p;
            int t = Convert.ToInt32(Sql("INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, Status, Priority, TaskType) VALUES (@p0, 0, @p1, @p2, 1, 1, 1); SELECT @@IDENTITY", p, taskTitle, taskDescription));
            Sql("INSERT INTO TT_Workflow (OwnerID, EntryDate, ObjectID, UserID, ObjectType, Action) VALUES (1, @p0, @p1, 1, 3, 1)", DateTime.Now, t);
            return t;
        }

        /// <summary>
        /// The member's Security is copied from the role. If the user name or role id matches no
        /// row, the INSERT ... SELECT adds nothing and raises no error.
        /// </summary>
        static void AddMember(int project, string userName, int role) =>
            Sql("INSERT INTO TT_ProjectMembers (ProjectID, UserID, RoleID, Security) SELECT @p0, u.UserID, r.RoleID, r.Security FROM TT_Users u, TT_Roles r WHERE u.UserName = @p1 AND r.RoleID = @p2", project, userName, role);

        // Saving one's options empties the application's caches of permissions and lists.
        void ClearCaches(Browser b) => Click(b, b.Get(server.Url + "UserOptions.aspx"), "buttonApply_User");

        [Fact]
        public void AddedUserAndCustomerSignInAndTheCustomerSeesOnlyItsProjects()
        {
            Browser admin = Admin();
            int company = Convert.ToInt32(Sql("INSERT INTO TT_CustomerDetails (Status, CompanyName) VALUES (1, @p0); SELECT @@IDENTITY", "Co" + run));
            int mine = NewProject("Mine" + run), other = NewProject("Other" + run);
            AddUser(admin, server.Url, "u" + run, "3");
            string list = AddUser(admin, server.Url, "c" + run, "4", company.ToString());
            // Compared in lower case because the location after saving is userlist.aspx, whatever
            // its case.
            Assert.Equal("/userlist.aspx", admin.Location.AbsolutePath.ToLowerInvariant());
            Assert.Contains(">c" + run + "</td>", list);
            Assert.Equal(company, Convert.ToInt32(Sql("SELECT CustomerID FROM TT_Users WHERE UserName = @p0", "c" + run)));
            AddMember(mine, "c" + run, 4);
            AddMember(other, "u" + run, 3);

            // The plain user and the customer both land on ProjectList; the customer's list holds
            // only the project it is a member of.
            Assert.Equal("/ProjectList.aspx", SignIn("u" + run, "pw").Location.AbsolutePath);
            Browser customer = SignIn("c" + run, "pw");
            Assert.Equal("/ProjectList.aspx", customer.Location.AbsolutePath);
            string projects = customer.Get(server.Url + "ProjectList.aspx");
            Assert.Contains("Mine" + run, projects);
            Assert.DoesNotContain("Other" + run, projects);

            // Signing in as another user in the same browser takes that user's rights, not the earlier user's.
            string login = admin.Get(server.Url + "Authentication.aspx");
            admin.Submit(admin.Location.AbsoluteUri, login, "userName", "u" + run, "password", "pw", "External", "Sign in");
            admin.Get(server.Url + "UserList.aspx");
            // The same browser, now signed in as the plain user, is denied the user list.
            Assert.Equal("/AccessDenied.aspx", admin.Location.AbsolutePath);
        }

        [Fact]
        public void APermissionRemovedFromARoleIsMissingForItsNewUsers()
        {
            Browser admin = Admin();
            string page = Click(admin, admin.Get(server.Url + "RoleList.aspx"), "buttonNewRole");
            // The first save leaves the description empty, so it must fail without adding a role
            // row.
            page = Click(admin, page, "topButtons$SaveNClose", "roleName", "R" + run, "HourlyRate", "10", "description", "", "ddlCopyPerm", "1");
            Assert.Contains("Description is required.", page);
            Assert.Equal(0, Convert.ToInt32(Sql("SELECT COUNT(*) FROM TT_Roles WHERE Name = @p0", "R" + run)));
            page = Click(admin, page, "topButtons$SaveNClose", "roleName", "R" + run, "HourlyRate", "10", "description", "test role", "ddlCopyPerm", "1");
            // Reads the new role's id from the link whose text is the role name.
            string role = Regex.Match(page, "RoleDetails.aspx\\?id=(\\d+)\">R" + run + "<").Groups[1].Value;
            AddUser(admin, server.Url, "before" + run, role);

            page = admin.Get(server.Url + "EditSecurity.aspx?type=1&UserID=" + role);
            Assert.Matches("name=\"chbUsers\" checked", page);
            // Passing null for chbUsers makes the saved form leave the user-management permission
            // unchecked.
            Click(admin, page, "SaveBtn1", "chbUsers", null);
            AddUser(admin, server.Url, "after" + run, role);

            Browser before = SignIn("before" + run, "pw");
            before.Get(server.Url + "UserList.aspx");
            // The user added before the change keeps the permission, while the user added after it
            // is denied the user list and the role's security page.
            Assert.Equal("/UserList.aspx", before.Location.AbsolutePath);
            Browser after = SignIn("after" + run, "pw");
            after.Get(server.Url + "UserList.aspx");
            Assert.Equal("/AccessDenied.aspx", after.Location.AbsolutePath);
            after.Get(server.Url + "EditSecurity.aspx?type=1&UserID=" + role);
            Assert.Equal("/AccessDenied.aspx", after.Location.AbsolutePath);

            // An observer sees every project but manages neither users nor projects: no member's permissions for it.
            AddUser(admin, server.Url, "o" + run, "8");
            Browser observer = SignIn("o" + run, "pw");
            // Asks for member permissions of a new project as user 1; the observer role, "8", is
            // denied.
            observer.Get(server.Url + "EditSecurity.aspx?type=3&projID=" + NewProject("O" + run) + "&UserID=1");
            Assert.Equal("/AccessDenied.aspx", observer.Location.AbsolutePath);
        }

        [Fact]
        public void ChangedOwnPasswordSignsIn()
        {
            AddUser(Admin(), server.Url, "p" + run, "3");
            Browser user = SignIn("p" + run, "pw");
            string page = Click(user, user.Get(server.Url + "UserOptions.aspx"), "buttonChangePwd",
                "textboxOldPwd", "pw", "textboxNewPwd", "new" + run, "textboxConfirmPwd", "new" + run);
            // labelChange appears on the page after the change; signing in with the old password
            // then stays on Authentication.
            Assert.Contains("id=\"labelChange\"", page);
            Assert.Equal("/Authentication.aspx", SignIn("p" + run, "pw").Location.AbsolutePath);
            Assert.Equal("/ProjectList.aspx", SignIn("p" + run, "new" + run).Location.AbsolutePath);
        }

        /// <summary>
        /// Takes the text from the table's id attribute to the first following &lt;/table&gt;.
        /// Singleline lets '.' span line breaks, and the lazy match stops at this table's end.
        /// </summary>
        static string Grid(string page, string id) => Regex.Match(page, "id=\"" + id + "\".*?</table>", RegexOptions.Singleline).Value;

        // The delete button of the grid row that shows the text.
        static string DeleteButton(string grid, string text) =>
            Regex.Match(grid, "<td>" + text + "</td>.*?name=\"([^\"]*btnDelete)\"", RegexOptions.Singleline).Groups[1].Value;

        [Fact]
        public void DefaultStatusAndPriorityAreAddedAndRemoved()
        {
            Browser admin = Admin();
            // Adds status S<run> with type Bug; the grid then shows the name and type in adjacent
            // cells.
            string page = Click(admin, admin.Get(server.Url + "Administration.aspx"), "btnStatAdd", "tbName", "S" + run, "ddlType", "Bug");
            Assert.Contains("<td>S" + run + "</td><td>Bug</td>", Grid(page, "dgStatus"));
            page = Click(admin, page, "btnPRAdd", "tbPriorityName", "P" + run);
            Assert.Contains("<td>P" + run + "</td>", Grid(page, "dgPriorities"));

            // The delete button name is read from the grid on the current page, since each post
            // returns a new page.
            page = Click(admin, page, DeleteButton(Grid(page, "dgStatus"), "S" + run));
            Assert.DoesNotContain("S" + run, Grid(page, "dgStatus"));
            page = Click(admin, page, DeleteButton(Grid(page, "dgPriorities"), "P" + run));
            Assert.DoesNotContain("P" + run, Grid(page, "dgPriorities"));
            Assert.Equal(0, Convert.ToInt32(Sql("SELECT COUNT(*) FROM DD_Priorities WHERE Name = @p0", "P" + run)));
        }

        [Fact]
        public void DeleteAfterSortingTakesTheRowClicked()
        {
            Browser admin = Admin();
            string page = Click(admin, admin.Get(server.Url + "Administration.aspx"), "btnPRAdd", "tbPriorityName", "AA" + run);
            page = Click(admin, page, "btnPRAdd", "tbPriorityName", "zz" + run);
            // After this sort, zz<run> comes before AA<run>, so deleting by a stale row position
            // would remove the wrong one.
            page = Post(admin, page, "__EVENTTARGET", "dgPriorities$ctl01$ctl00"); // the Priority header: by name, descending
            Click(admin, page, DeleteButton(Grid(page, "dgPriorities"), "zz" + run));
            // With DESC order, zz<run> would come back first if it were still there, so getting
            // AA<run> means only zz<run> was deleted.
            Assert.Equal("AA" + run, Sql("SELECT Name FROM DD_Priorities WHERE Name IN (@p0, @p1) ORDER BY Name DESC", "AA" + run, "zz" + run));
        }

        [Fact]
        public void AddedCustomFieldIsOnTheTaskCard()
        {
            Browser admin = Admin();
            int task = NewProject("CF" + run, "Task" + run, "card");
            AddMember(Convert.ToInt32(Sql("SELECT ProjectID FROM TT_Tasks WHERE TaskID = @p0", task)), "Administrator", 1);
            // Posting ddlEntity as __EVENTTARGET changes the entity type with a postback, as the
            // drop-down would; value 2 is the task fields, since the field is then checked on a
            // task card.
            string page = Post(admin, admin.Get(server.Url + "CustomFieldsSetup.aspx"), "ddlEntity", "2", "__EVENTTARGET", "ddlEntity");
            page = Click(admin, page, "btnFieldAdd", "tbName", "Field" + run, "ddlType", "1");
            Assert.Contains("Field" + run, Grid(page, "dgFields"));
            // Caches are cleared before opening the task, so the card picks up the new field.
            ClearCaches(admin);
            Assert.Contains("Field" + run, admin.Get(server.Url + "TaskDetails.aspx?id=" + task));
        }

        [Fact]
        public void SearchFindsATaskByAWordOfItsDescription()
        {
            Browser admin = Admin();
            // The searched word ends with the run suffix, so only this task can match it.
            int task = NewProject("Search" + run, "Find" + run, "the zeppelin" + run + " gasket leaks");
            AddMember(Convert.ToInt32(Sql("SELECT ProjectID FROM TT_Tasks WHERE TaskID = @p0", task)), "Administrator", 1);
            ClearCaches(admin);
            // Searching from the banner redirects to Search.aspx, which links to the task as
            // "Task: <title>".
            string page = Click(admin, admin.Get(server.Url + "UserList.aspx"), "Banner1$findBtn", "Banner1$lookFor", "zeppelin" + run);
            Assert.Equal("/Search.aspx", admin.Location.AbsolutePath);
            Assert.Contains("<a href='TaskDetails.aspx?id=" + task + "'>Task: Find" + run, page);
            // A nonsense word finds no task links and shows "Nothing found.".
            page = Click(admin, page, "GoBtn", "LookFor", "qxzv" + run);
            Assert.DoesNotContain("TaskDetails.aspx?id=", page);
            Assert.Contains("Nothing found.", page);
        }

        // The name of a button in the grid row that shows the text.
        static string RowButton(string page, string text, string id) =>
            Regex.Match(page, "<td>" + text + "</td>.*?name=\"([^\"]*" + id + ")\"", RegexOptions.Singleline).Groups[1].Value;

        /// <summary>
        /// Adds customers A (with hourly rate 40) and B, renames B to C through the row's edit
        /// button, and adds a customer user for C.
        /// </summary>
        [Fact]
        public void CustomersAreAddedEditedAndDisabledAndTheUserFormOffersTheActiveOnes()
        {
            Browser admin = Admin();
            string page = Click(admin, admin.Get(server.Url + "CustomerList.aspx"), "buttonSave", "CompanyName", "A" + run, "HourlyRate", "40");
            page = Click(admin, page, "buttonSave", "CompanyName", "B" + run);
            page = Click(admin, page, RowButton(page, "B" + run, "btnEdit"));
            Assert.Contains("value=\"B" + run + "\"", page);
            page = Click(admin, page, "buttonSave", "CompanyName", "C" + run);
            Assert.Contains("<td>C" + run + "</td><td>Active</td>", page);
            string c = Convert.ToString(Sql("SELECT CustomerID FROM TT_CustomerDetails WHERE CompanyName = @p0", "C" + run));
            Assert.Contains(">C" + run + "</option>", admin.Get(server.Url + "UserDetail.aspx"));
            AddUser(admin, server.Url, "c" + run, "4", c);

            page = admin.Get(server.Url + "CustomerList.aspx");
            // Posting the row's btnStatus field with value Disable disables the customer, and with
            // it that customer's user.
            page = Post(admin, page, RowButton(page, "C" + run, "btnStatus"), "Disable");
            Assert.Contains("<td>C" + run + "</td><td>Disabled</td>", page);
            Assert.False(Convert.ToBoolean(Sql("SELECT Enabled FROM TT_Users WHERE UserName = @p0", "c" + run)));
            string form = admin.Get(server.Url + "UserDetail.aspx");
            Assert.Contains(">A" + run + "</option>", form);
            // The user form offers A, which is still active, but not the disabled C.
            Assert.DoesNotContain("C" + run, form);
        }

        [Fact]
        public void DuplicateUserNameAndRemovingABuiltInRoleAreRefused()
        {
            Browser admin = Admin();
            // The name Administrator already exists, so the save stays on UserDetail with an error
            // and no user is added.
            string page = AddUser(admin, server.Url, "Administrator", "3");
            Assert.Equal("/UserDetail.aspx", admin.Location.AbsolutePath);
            Assert.Contains("A user with this user name already exists.", page);

            page = admin.Get(server.Url + "RoleDetails.aspx?id=2");
            Assert.Contains("This is a built-in role; it can't be removed.", page);
            Assert.DoesNotContain("name=\"bottomButtons$Delete\"", page);
            // The delete button is posted even though the page does not show it; role 2 still
            // exists afterwards.
            Click(admin, page, "bottomButtons$Delete");
            Assert.Equal(1, Convert.ToInt32(Sql("SELECT COUNT(*) FROM TT_Roles WHERE RoleID = 2")));
        }
    }
}
