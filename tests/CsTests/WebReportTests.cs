using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Text.RegularExpressions;
using Xunit;

namespace CsTests
{
    // Time log and reports over HTTP: one hour entry logged in the week view, then seen by the reports.
    [Collection("Web")]
    public class WebReportTests : IClassFixture<LicensedWebServer>
    {
        readonly LicensedWebServer server;
        readonly string run = DateTime.Now.Ticks.ToString("x").Substring(5);
        static readonly string Today = DateTime.Today.ToString("M/d/yyyy", CultureInfo.InvariantCulture);
        public WebReportTests(LicensedWebServer server) { this.server = server; }

        static object Sql(string sql, params object[] values) => WebAdminTests.Sql(sql, values);

        // The page's form as a browser posts it, changed by name/value pairs, with the image button clicked.
        static string Click(Browser b, string page, string image, params string[] changes) =>
            b.Submit(b.Location.AbsoluteUri, page, Browser.Form(page, new List<string>(changes) { image + ".x", "1", image + ".y", "1" }.ToArray()));

        static string Link(string page, string target) => WebUtility.HtmlDecode(Regex.Match(page, "(?:href|src)=\"(" + target + "[^\"]*)\"").Groups[1].Value);

        // A project with one task assigned to the administrator (its project manager); then 2.5 hours logged on it
        // today (or on date) through the time log's week view, signed in anew or in the given browser's visit. Returns
        // the browser, project name and entry description.
        (Browser b, string project, string entry) LogTime(Browser b = null, string date = null)
        {
            string project = "Rep" + run + (b == null ? "" : "b"), entry = "worked " + project;
            int p = Convert.ToInt32(Sql("INSERT INTO TT_Projects (Name, Status, Priority, PercentCompleted) VALUES (@p0, 1, 1, 0); SELECT @@IDENTITY", project));
            int c = Convert.ToInt32(Sql("INSERT INTO TT_Categories (ProjectID, Name, Abbreviation, EstDuration) VALUES (@p0, 'Development', 'dev', 0); SELECT @@IDENTITY", p));
            int t = Convert.ToInt32(Sql("INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, EstDuration, PercentCompleted, TaskType, Billable) " +
                "VALUES (@p0, 0, @p1, 'd', @p2, 1, 1, 0, 0, 1, 1); SELECT @@IDENTITY", p, "Task " + run, c));
            Sql("INSERT INTO TT_TaskAssignee (TaskID, UserID) VALUES (@p0, 1)", t);
            Sql("INSERT INTO TT_ProjectMembers (ProjectID, UserID, RoleID, Security) SELECT @p0, 1, RoleID, Security FROM TT_Roles WHERE RoleID = 2", p);
            if (b == null) b = WebAdminTests.SignIn(server.Url, "Administrator", "admin");
            Click(b, b.Get(server.Url + "UserOptions.aspx"), "buttonApply_User"); // empties the caches of lists and permissions

            // The page fills the Task list in the browser for the chosen project, so the posted task may be one it
            // never rendered.
            string page = b.Get(server.Url + "TimeEntry.aspx");
            page = Click(b, page, "btnAddEntry", "ProjectList", p.ToString(), "TaskList", t.ToString(), "TaskValue", t.ToString(), "DaysPicker_textBoxDate", date ?? Today,
                "Hours", "2.5", "tbPercent", "10", "Description", entry);
            Assert.Contains(entry, page);
            return (b, project, entry);
        }

        [Fact]
        public void TimeLoggedInTheWeekViewShowsInItsDayViewAndBarChart()
        {
            var (b, _, entry) = LogTime();
            string day = Click(b, b.Get(server.Url + "TimeEntry.aspx"), "btnRefresh", "periodStart_textBoxDate", Today, "periodEnd_textBoxDate", Today);
            Assert.Contains(entry, day);
            string next = DateTime.Today.AddDays(1).ToString("M/d/yyyy", CultureInfo.InvariantCulture);
            Assert.DoesNotContain(entry, Click(b, day, "btnRefresh", "periodStart_textBoxDate", next, "periodEnd_textBoxDate", next));
            Assert.StartsWith("\uFFFDPNG", b.Get(server.Url + Link(day, "TimeEntryBarChart.aspx")));
        }

        [Fact]
        public void TimeIsLoggedOnTwoProjectsInOneVisit() => LogTime(LogTime().b);

        [Fact]
        public void EntryOnTheFirstWeekdayOfAnotherWeekShowsThatWeek()
        {
            DateTime monday = DateTime.Today.AddDays(-14 - ((int)DateTime.Today.DayOfWeek + 6) % 7);
            LogTime(date: monday.ToString("M/d/yyyy", CultureInfo.InvariantCulture));
        }

        // The first of January 2001 shares its two-digit year with the unset date (year 1), and is kept all the same.
        [Fact]
        public void EntryOnTheFirstOfJanuary2001IsKept() => LogTime(date: "1/1/2001");

        [Fact]
        public void SummaryResourcesAndCustomerReportsShowTheHoursAndExportThem()
        {
            var (b, project, _) = LogTime();
            Assert.Matches(project + "</td><td[^>]*>2.50<", b.Get(server.Url + "Reports.aspx"));
            string res = b.Get(server.Url + "ResourcesRep.aspx");
            Assert.Contains(project, res);
            Assert.Contains(project, b.Get(server.Url + Link(res, "ResourcesPrint.aspx[^\"]*export=html")));
            string cust = b.Get(server.Url + "CustomerRep.aspx");
            Assert.Contains(project, cust);
            Assert.Contains(project, b.Get(server.Url + Link(cust, "CustRepPrint.aspx")));
            Assert.Contains(project, b.Get(server.Url + Link(cust, "CustRepPrint.aspx[^\"]*export=html")));
            Sql("UPDATE TT_Tasks SET TaskType = 2 WHERE Title = @p0", "Task " + run);
            string bugs = "BugRepsPrint.aspx?DFrom=" + Today + "&DTo=" + Today + "&ProjName=0&Type=1&UserID=1";
            Assert.Contains(project, b.Get(server.Url + bugs));

            // A developer, with none of these reports, given the same links with the administrator's id in them.
            WebAdminTests.AddUser(b, server.Url, "d" + run, "3");
            try
            {
                var d = WebAdminTests.SignIn(server.Url, "d" + run, "pw");
                foreach (string link in new[] { Link(res, "ResourcesPrint.aspx"), Link(cust, "CustRepPrint.aspx"), bugs })
                {
                    Assert.DoesNotContain(project, d.Get(server.Url + link));
                    Assert.Equal("/" + link.Split('?')[0], d.Location.AbsolutePath);
                }
            }
            finally { Sql("DELETE FROM TT_Users WHERE UserName = @p0", "d" + run); }
        }

        [Fact]
        public void SummaryAndRequestsReportsPrintAndExportTheHours()
        {
            var (b, project, _) = LogTime();
            Sql("UPDATE TT_Tasks SET TaskType = 3 WHERE Title = @p0", "Task " + run);
            string summary = b.Get(server.Url + "Reports.aspx"), reqs = b.Get(server.Url + "ReqsRep.aspx");
            Assert.Matches(project + "</td><td[^>]*>2.50<", b.Get(server.Url + Link(summary, "ReportsPrint.aspx")));
            string export = b.Get(server.Url + Link(summary, "ReportsPrint.aspx[^\"]*export=html"));
            Assert.StartsWith("<span>", export);
            Assert.Matches(project + "</td><td[^>]*>2.50<", export);
            string request = "Task " + run + "</td><td[^>]*>[^<]*</td><td[^>]*>2.50<";
            Assert.Matches(request, b.Get(server.Url + Link(reqs, "ReqRepsPrint.aspx")));
            Assert.Matches(request, b.Get(server.Url + Link(reqs, "ReqRepsPrint.aspx[^\"]*export=html")));
        }

        [Fact]
        public void GanttImageIsAPng()
        {
            var (b, project, _) = LogTime();
            Assert.StartsWith("\uFFFDPNG", b.Get(server.Url + "GanttRepImage.aspx?type=1&dFrom=" + Today + "&dTo=" + Today + "&projID=0"));

            // A task that starts and ends on the range's last day is plotted, so the image isn't the "No data" one.
            object p = Sql("SELECT ProjectID FROM TT_Projects WHERE Name = @p0", project);
            Sql("UPDATE TT_Tasks SET StartDate = @p0, EstCompletionDate = @p0 WHERE ProjectID = @p1", DateTime.Today, p);
            string range = DateTime.Today.AddDays(-1).ToString("M/d/yyyy", CultureInfo.InvariantCulture) + "&dTo=" + Today + "&projID=" + p;
            Assert.NotEqual(b.Get(server.Url + "GanttRepImage.aspx?type=1&dFrom=1/1/2000&dTo=1/2/2000&projID=" + p),
                b.Get(server.Url + "GanttRepImage.aspx?type=1&dFrom=" + range));
        }

        [Fact]
        public void CustomReportIsCreatedRunAndExported()
        {
            var (b, _, entry) = LogTime();
            string page = Click(b, b.Get(server.Url + "CustomReports.aspx"), "buttonCreateNewReport");
            string source = Regex.Match(page, "<option value=\"(\\d+)\">Time Entries<").Groups[1].Value;
            page = Click(b, page, "buttonSelectDataSource", "listBoxDataSource", source);
            page = Click(b, page, "buttonSaveAndRun_1", "textBoxReportTitle", "Hours " + run, "listBoxDataSource", source);
            Assert.StartsWith("/CustomReportRun.aspx", b.Location.AbsolutePath);
            Assert.Contains(entry, page);
            Assert.Contains(entry, b.Get(server.Url + "CustomReportRun.aspx?export=html"));
            Assert.Contains("Hours " + run, b.Get(server.Url + "CustomReports.aspx"));
        }
    }
}
