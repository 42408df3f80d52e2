-- Demo data of a demo install (version 4.0.16): one customer, four users of different roles, two projects with
-- their members, tasks, a bug, a request, time entries and a message. Run by the installer's PerformDemo after
-- CreateDB.sql through SqlHelper.ExecuteBatch (batches end at lines holding only GO, lines end in CR LF).
-- The data stands once, in ep_RestoreDefData, which this script creates and calls; a web application in demo mode
-- (ZalteRexConfig DemoMode value="yes") calls it again when a session ends, to put the demo data back.
USE [$(DatabaseName)];
GO
CREATE PROCEDURE ep_RestoreDefData
AS
SET NOCOUNT ON;
-- What the pages added or changed goes first: a project takes its categories, tasks (with their assignees),
-- members, time entries, messages, expenses, payments and notification rules with it. The administrator (UserID 1)
-- and the default data of CreateDB.sql stay.
DELETE FROM TT_Attach;
DELETE FROM TT_Workflow;
DELETE FROM TT_Projects;
DELETE FROM TT_UserOps WHERE UserID <> 1;
DELETE FROM TT_Users WHERE UserID <> 1;
DELETE FROM TT_CustomerDetails;
INSERT INTO TT_CustomerDetails (Status, CompanyName, Address1, City, Country, ZIP, State, Phone1, HourlyRate, Notes) VALUES (1, 'Northwind Traders', '12 Harbour Road', 'Seattle', 'USA', '98101', 'WA', '555-0100', 60, 'Customer of the website project');
-- Demo users sign in with the password the installer gives every user: the administrator's.
INSERT INTO TT_Users (UserName, Password, DisplayName, Email, Enabled, RoleID, HourlyRate, Security, CustomerID) SELECT 'pmiller', a.Password, 'Paul Miller', 'pmiller@localhost', 1, r.RoleID, 50, r.Security, 0 FROM TT_Users a, TT_Roles r WHERE a.UserID = 1 AND r.Name = 'Project Manager';
INSERT INTO TT_Users (UserName, Password, DisplayName, Email, Enabled, RoleID, HourlyRate, Security, CustomerID) SELECT 'dlee', a.Password, 'Dana Lee', 'dlee@localhost', 1, r.RoleID, 40, r.Security, 0 FROM TT_Users a, TT_Roles r WHERE a.UserID = 1 AND r.Name = 'Developer';
INSERT INTO TT_Users (UserName, Password, DisplayName, Email, Enabled, RoleID, HourlyRate, Security, CustomerID) SELECT 'tkim', a.Password, 'Tom Kim', 'tkim@localhost', 1, r.RoleID, 35, r.Security, 0 FROM TT_Users a, TT_Roles r WHERE a.UserID = 1 AND r.Name = 'Tester';
INSERT INTO TT_Users (UserName, Password, DisplayName, Email, Enabled, RoleID, HourlyRate, Security, CustomerID) SELECT 'cgreen', a.Password, 'Carol Green', 'cgreen@localhost', 1, r.RoleID, 0, r.Security, c.CustomerID FROM TT_Users a, TT_Roles r, TT_CustomerDetails c WHERE a.UserID = 1 AND r.Name = 'Customer - Limited Access' AND c.CompanyName = 'Northwind Traders';
INSERT INTO TT_UserOps (UserID, ShowCompletePjs, Tooltips, ShowCompletedTasks, ShowWflHistory) SELECT UserID, 1, 1, 0, 0 FROM TT_Users WHERE UserID <> 1;
INSERT INTO TT_Projects (Name, Description, Status, EstDuration, PercentCompleted, Priority, CustomerID, BillingType, Amount, IncludeTax, TaxAmount, AutoAssignConfig) SELECT 'Website Redesign', 'New layout and texts for the Northwind Traders website', 1, 120, 30, 2, c.CustomerID, 1, 0, 0, 0, '<autoassign><bugs userID="0" /><requests userID="0" /></autoassign>' FROM TT_CustomerDetails c WHERE c.CompanyName = 'Northwind Traders';
INSERT INTO TT_Projects (Name, Description, Status, EstDuration, PercentCompleted, Priority, CustomerID, BillingType, Amount, IncludeTax, TaxAmount, AutoAssignConfig) VALUES ('Mobile App', 'A phone app for the order desk', 1, 80, 10, 3, 0, 1, 0, 0, 0, '<autoassign><bugs userID="0" /><requests userID="0" /></autoassign>');
INSERT INTO TT_Categories (ProjectID, Name, Abbreviation, EstDuration) SELECT p.ProjectID, d.Name, d.Abbreviation, d.EstDuration FROM TT_Projects p, DD_Categories d;
UPDATE TT_Projects SET BugCategoryID = (SELECT c.CategoryID FROM TT_Categories c WHERE c.ProjectID = TT_Projects.ProjectID AND c.Name = 'Troubleshooting'), ReqCategoryID = (SELECT c.CategoryID FROM TT_Categories c WHERE c.ProjectID = TT_Projects.ProjectID AND c.Name = 'Development');
INSERT INTO TT_ProjectMembers (ProjectID, UserID, RoleID, Security) SELECT p.ProjectID, u.UserID, u.RoleID, u.Security FROM TT_Projects p, TT_Users u WHERE p.Name = 'Website Redesign' AND u.UserName IN ('pmiller', 'dlee', 'tkim', 'cgreen');
INSERT INTO TT_ProjectMembers (ProjectID, UserID, RoleID, Security) SELECT p.ProjectID, u.UserID, u.RoleID, u.Security FROM TT_Projects p, TT_Users u WHERE p.Name = 'Mobile App' AND u.UserName IN ('pmiller', 'dlee');
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Design the home page', 'Layout, colours and navigation of the new home page', c.CategoryID, 2, 2, GETDATE(), 24, 50, 1, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Website Redesign' AND c.ProjectID = p.ProjectID AND c.Name = 'Development';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Write the page texts', 'Texts of the home, products and contact pages', c.CategoryID, 5, 3, GETDATE(), 16, 0, 1, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Website Redesign' AND c.ProjectID = p.ProjectID AND c.Name = 'Development';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Test the new pages', 'Check every page in the common browsers', c.CategoryID, 1, 3, GETDATE(), 8, 0, 1, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Website Redesign' AND c.ProjectID = p.ProjectID AND c.Name = 'Quality Assurance';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Menu overlaps the logo', 'On narrow windows the menu covers the logo', c.CategoryID, 1, 2, GETDATE(), 2, 0, 2, 3, 0, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Website Redesign' AND c.ProjectID = p.ProjectID AND c.Name = 'Troubleshooting';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Add a contact form', 'Visitors should be able to write to the order desk', c.CategoryID, 1, 3, GETDATE(), 6, 0, 3, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Website Redesign' AND c.ProjectID = p.ProjectID AND c.Name = 'Development';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Sign-in screen', 'Sign-in with the order desk account', c.CategoryID, 4, 2, GETDATE(), 12, 100, 1, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Mobile App' AND c.ProjectID = p.ProjectID AND c.Name = 'Development';
INSERT INTO TT_Tasks (ProjectID, ParentID, Title, Description, CategoryID, Status, Priority, StartDate, EstDuration, PercentCompleted, TaskType, BugType, Billable, BillType, Amount) SELECT p.ProjectID, 0, 'Order list', 'List of the open orders with their state', c.CategoryID, 2, 2, GETDATE(), 20, 20, 1, -1, 1, 1, 0 FROM TT_Projects p, TT_Categories c WHERE p.Name = 'Mobile App' AND c.ProjectID = p.ProjectID AND c.Name = 'Development';
INSERT INTO TT_TaskAssignee (TaskID, UserID) SELECT t.TaskID, u.UserID FROM TT_Tasks t, TT_Users u WHERE t.Title IN ('Design the home page', 'Menu overlaps the logo', 'Sign-in screen', 'Order list') AND u.UserName = 'dlee';
INSERT INTO TT_TaskAssignee (TaskID, UserID) SELECT t.TaskID, u.UserID FROM TT_Tasks t, TT_Users u WHERE t.Title IN ('Write the page texts', 'Add a contact form') AND u.UserName = 'pmiller';
INSERT INTO TT_TaskAssignee (TaskID, UserID) SELECT t.TaskID, u.UserID FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Test the new pages' AND u.UserName = 'tkim';
INSERT INTO TT_Workflow (OwnerID, EntryDate, ObjectID, UserID, CustomAction, ObjectType, Action, Description) SELECT u.UserID, GETDATE(), p.ProjectID, u.UserID, 0, 1, 1, 'Project created' FROM TT_Projects p, TT_Users u WHERE u.UserName = 'pmiller';
INSERT INTO TT_Workflow (OwnerID, EntryDate, ObjectID, UserID, CustomAction, ObjectType, Action, Description) SELECT u.UserID, GETDATE(), t.TaskID, u.UserID, 0, 3, 1, 'Task created' FROM TT_Tasks t, TT_Users u WHERE t.TaskType <> 3 AND u.UserName = 'pmiller';
INSERT INTO TT_Workflow (OwnerID, EntryDate, ObjectID, UserID, CustomAction, ObjectType, Action, Description) SELECT u.UserID, GETDATE(), t.TaskID, u.UserID, 0, 3, 1, 'Task created' FROM TT_Tasks t, TT_Users u WHERE t.TaskType = 3 AND u.UserName = 'cgreen';
INSERT INTO TT_EntryLog (ProjectID, TaskID, CategoryID, UserID, Description, Billable, Duration, EntryDate) SELECT t.ProjectID, t.TaskID, t.CategoryID, u.UserID, 'Layout drafts', 1, 6, GETDATE() FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Design the home page' AND u.UserName = 'dlee';
INSERT INTO TT_EntryLog (ProjectID, TaskID, CategoryID, UserID, Description, Billable, Duration, EntryDate) SELECT t.ProjectID, t.TaskID, t.CategoryID, u.UserID, 'Sign-in screen and its tests', 1, 12, GETDATE() FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Sign-in screen' AND u.UserName = 'dlee';
INSERT INTO TT_EntryLog (ProjectID, TaskID, CategoryID, UserID, Description, Billable, Duration, EntryDate) SELECT t.ProjectID, t.TaskID, t.CategoryID, u.UserID, 'First page texts', 1, 3.5, GETDATE() FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Write the page texts' AND u.UserName = 'pmiller';
INSERT INTO TT_EntryLog (ProjectID, TaskID, CategoryID, UserID, Description, Billable, Duration, EntryDate) SELECT t.ProjectID, t.TaskID, t.CategoryID, u.UserID, 'Test plan', 0, 2, GETDATE() FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Test the new pages' AND u.UserName = 'tkim';
INSERT INTO TT_MessageBoard (ProjectID, ParentID, ParentType, PostedBy, PostDate, MessageText) SELECT t.ProjectID, t.TaskID, 1, u.UserID, GETDATE(), 'The first layout draft is ready for review.' FROM TT_Tasks t, TT_Users u WHERE t.Title = 'Design the home page' AND u.UserName = 'dlee';
GO
EXEC ep_RestoreDefData;
GO
