-- Schema and default data of a clean database (version 4.0.16). Run by the installer through
-- SqlHelper.ExecuteBatch: batches end at lines holding only GO, lines end in CR LF.
USE [$(DatabaseName)];
GO
CREATE TABLE TT_Roles (
	RoleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Name nvarchar(100) NOT NULL,
	Description nvarchar(255) NULL,
	Security nvarchar(max) NULL,
	HourlyRate money NULL
);
GO
CREATE TABLE TT_CustomerDetails (
	CustomerID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Status bit NULL,
	CompanyName nvarchar(255) NULL,
	Address1 nvarchar(255) NULL,
	Address2 nvarchar(255) NULL,
	City nvarchar(100) NULL,
	Country nvarchar(100) NULL,
	ZIP nvarchar(50) NULL,
	State nvarchar(100) NULL,
	Phone1 nvarchar(50) NULL,
	Phone2 nvarchar(50) NULL,
	Fax nvarchar(50) NULL,
	HourlyRate money NULL,
	Notes ntext NULL,
	UserID int NULL
);
GO
CREATE TABLE TT_Users (
	UserID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	UserName nvarchar(50) NOT NULL,
	Password nvarchar(255) NULL,
	DisplayName nvarchar(100) NULL,
	Email nvarchar(255) NULL,
	Enabled bit NULL,
	RoleID int NULL,
	HourlyRate money NULL,
	Security nvarchar(max) NULL,
	CustomerID int NULL,
	Name nvarchar(255) NULL
);
GO
CREATE TABLE TT_UserOps (
	OptionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	UserID int NULL,
	ShowCompletePjs bit NULL,
	Tooltips bit NULL,
	ShowCompletedTasks bit NULL,
	ShowWflHistory bit NULL
);
GO
CREATE TABLE TT_Options (
	EmailServer nvarchar(255) NULL,
	EmailAccount nvarchar(255) NULL,
	EmailPassword nvarchar(255) NULL,
	FromName nvarchar(255) NULL,
	FromAddress nvarchar(255) NULL,
	PasswordHashKey nvarchar(255) NULL
);
GO
CREATE TABLE TT_Version (
	Major int NOT NULL,
	Minor int NOT NULL,
	Build int NOT NULL
);
GO
CREATE TABLE DD_Statuses (
	ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	StatusName nvarchar(100) NULL,
	Number int NULL,
	StatusType nvarchar(20) NULL,
	TreatAsCompleted bit NULL,
	ProjectID int NULL
);
GO
CREATE TABLE DD_Priorities (
	ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Number int NULL,
	Name nvarchar(100) NULL
);
GO
CREATE TABLE DD_BugTypes (
	ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Number int NULL,
	Name nvarchar(100) NULL
);
GO
CREATE TABLE DD_TaskTypes (
	ID int NOT NULL PRIMARY KEY,
	TypeName nvarchar(50) NULL
);
GO
CREATE TABLE DD_Categories (
	ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Name nvarchar(100) NULL,
	Abbreviation nvarchar(50) NULL,
	EstDuration decimal(10,2) NULL
);
GO
CREATE TABLE TT_Projects (
	ProjectID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Name nvarchar(255) NULL,
	Description ntext NULL,
	Status int NULL,
	EstCompletionDate datetime NULL,
	EstDuration decimal(10,2) NULL,
	PercentCompleted int NULL,
	Priority int NULL,
	BugCategoryID int NULL,
	ReqCategoryID int NULL,
	CustomerID int NULL,
	BillingType int NULL,
	Amount money NULL,
	IncludeTax bit NULL,
	TaxAmount money NULL,
	AutoAssignConfig ntext NULL
);
GO
CREATE TABLE TT_Categories (
	CategoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	Name nvarchar(100) NULL,
	Abbreviation nvarchar(50) NULL,
	EstDuration decimal(10,2) NULL,
	CONSTRAINT FK_TT_Categories_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_Tasks (
	TaskID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	ParentID int NULL,
	Title nvarchar(255) NULL,
	Description ntext NULL,
	CategoryID int NULL,
	Status int NULL,
	Priority int NULL,
	EstCompletionDate datetime NULL,
	StartDate datetime NULL,
	EstDuration decimal(10,2) NULL,
	PercentCompleted int NULL,
	TaskType int NULL,
	BugType int NULL,
	Billable bit NULL,
	BillType int NULL,
	Amount money NULL,
	AssignedTo int NULL,
	CONSTRAINT FK_TT_Tasks_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_TaskAssignee (
	TaskID int NOT NULL,
	UserID int NOT NULL,
	CONSTRAINT PK_TT_TaskAssignee PRIMARY KEY (TaskID, UserID),
	CONSTRAINT FK_TT_TaskAssignee_TT_Tasks FOREIGN KEY (TaskID) REFERENCES TT_Tasks (TaskID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_ProjectMembers (
	MemberID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	UserID int NULL,
	RoleID int NULL,
	Security nvarchar(max) NULL,
	CONSTRAINT FK_TT_ProjectMembers_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_EntryLog (
	EntryLogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	TaskID int NULL,
	CategoryID int NULL,
	UserID int NULL,
	Description ntext NULL,
	Billable bit NULL,
	Duration decimal(9,2) NULL,
	EntryDate datetime NULL,
	CONSTRAINT FK_TT_EntryLog_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_MessageBoard (
	MessageID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	ParentID int NULL,
	ParentType int NULL,
	PostedBy int NULL,
	PostDate datetime NULL,
	MessageText ntext NULL,
	CONSTRAINT FK_TT_MessageBoard_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_Attach (
	AttachID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	FileName nvarchar(255) NULL,
	Type nvarchar(100) NULL,
	Size bigint NULL,
	ParentID int NULL,
	ParentType int NULL,
	FileContents image NULL
);
GO
CREATE TABLE TT_Expenses (
	ExpID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ExpType int NULL,
	RelID int NULL,
	ProjectID int NULL,
	ExpDate datetime NULL,
	Amount money NULL,
	Description ntext NULL,
	CONSTRAINT FK_TT_Expenses_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_Payments (
	PayID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	PayType int NULL,
	RelID int NULL,
	ProjectID int NULL,
	PayDate datetime NULL,
	Amount money NULL,
	Description ntext NULL,
	CONSTRAINT FK_TT_Payments_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE TT_Workflow (
	WflID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	OwnerID int NULL,
	EntryDate datetime NULL,
	ObjectID int NULL,
	UserID int NULL,
	CustomAction int NULL,
	ObjectType int NULL,
	Action int NULL,
	Description ntext NULL
);
GO
CREATE TABLE NF_Actions (
	ActionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Operation nvarchar(50) NULL,
	Target nvarchar(50) NULL
);
GO
CREATE TABLE NF_Notifications (
	NotificationID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ProjectID int NULL,
	Enabled bit NULL,
	Title nvarchar(255) NULL,
	PM bit NULL,
	AU bit NULL,
	CONSTRAINT FK_NF_Notifications_TT_Projects FOREIGN KEY (ProjectID) REFERENCES TT_Projects (ProjectID) ON DELETE CASCADE
);
GO
CREATE TABLE NF_NotificationDetails (
	NotificationID int NOT NULL,
	ActionID int NOT NULL,
	Subject nvarchar(255) NULL,
	Message nvarchar(max) NULL,
	CONSTRAINT FK_NF_NotificationDetails_NF_Notifications FOREIGN KEY (NotificationID) REFERENCES NF_Notifications (NotificationID) ON DELETE CASCADE
);
GO
CREATE TABLE NF_NotificationUsers (
	NotificationID int NOT NULL,
	UserID int NOT NULL,
	CONSTRAINT FK_NF_NotificationUsers_NF_Notifications FOREIGN KEY (NotificationID) REFERENCES NF_Notifications (NotificationID) ON DELETE CASCADE
);
GO
CREATE TABLE MD_Fields (
	FieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	EntityID int NULL,
	FieldName nvarchar(50) NULL,
	TableName nvarchar(50) NULL,
	DataType int NULL,
	DisplayName nvarchar(100) NULL,
	DefaultValue nvarchar(100) NULL
);
GO
CREATE TABLE RG_DataSource (
	DatasourceID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Name nvarchar(100) NULL,
	InternalID nvarchar(50) NULL,
	QueryText ntext NULL
);
GO
CREATE TABLE RG_DatasourceParam (
	DatasourceParamID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	DatasourceID int NULL,
	Name nvarchar(50) NULL,
	SortOrder int NULL,
	CONSTRAINT FK_RG_DatasourceParam_RG_DataSource FOREIGN KEY (DatasourceID) REFERENCES RG_DataSource (DatasourceID) ON DELETE CASCADE
);
GO
CREATE TABLE RG_DatasourceField (
	DatasourceFieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	DatasourceID int NULL,
	FieldName nvarchar(100) NULL,
	DisplayName nvarchar(100) NULL,
	Datatype int NULL,
	Width int NULL,
	DataFormat nvarchar(50) NULL,
	Aggregation int NULL,
	CONSTRAINT FK_RG_DatasourceField_RG_DataSource FOREIGN KEY (DatasourceID) REFERENCES RG_DataSource (DatasourceID) ON DELETE CASCADE
);
GO
CREATE TABLE RG_Template (
	TemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	Name nvarchar(255) NULL,
	DatasourceID int NULL
);
GO
CREATE TABLE RG_TemplateField (
	TemplateFieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	TemplateID int NULL,
	DatasourceFieldID int NULL,
	FieldName nvarchar(100) NULL,
	DisplayName nvarchar(100) NULL,
	Datatype int NULL,
	Width int NULL,
	FontName nvarchar(50) NULL,
	FontSize int NULL,
	FontBold bit NULL,
	FontItalic bit NULL,
	FontUnderline bit NULL,
	Align int NULL,
	SortOrder int NULL,
	SortDirection int NULL,
	DefaultFilter int NULL,
	CONSTRAINT FK_RG_TemplateField_RG_Template FOREIGN KEY (TemplateID) REFERENCES RG_Template (TemplateID) ON DELETE CASCADE
);
GO
CREATE VIEW TT_Bugs AS
SELECT TaskID AS BugID, ProjectID FROM TT_Tasks WHERE TaskType = 2;
GO
CREATE VIEW TT_Requests AS
SELECT TaskID AS RequestID, ProjectID FROM TT_Tasks WHERE TaskType = 3;
GO
CREATE VIEW vwTasks_Lite AS
SELECT t.TaskID, t.ProjectID, t.ParentID, t.TaskType, t.Title, t.CategoryID, t.Status, t.Priority,
	t.EstCompletionDate, t.EstDuration, st.StatusName, st.TreatAsCompleted
FROM TT_Tasks t
LEFT JOIN DD_Statuses st ON st.Number = t.Status
	AND st.StatusType = CASE t.TaskType WHEN 2 THEN 'Bug' WHEN 3 THEN 'Request' ELSE 'Task' END;
GO
CREATE VIEW vwTasks AS
SELECT t.*, pj.Name AS ProjectTitle, st.StatusName, st.TreatAsCompleted, cat.Name AS CategoryName,
	pr.Name AS PriorityName, tt.TypeName AS TaskTypeName, cw.UserID AS CreatedBy, cw.EntryDate AS CreationDate
FROM TT_Tasks t
INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID
LEFT JOIN DD_Statuses st ON st.Number = t.Status
	AND st.StatusType = CASE t.TaskType WHEN 2 THEN 'Bug' WHEN 3 THEN 'Request' ELSE 'Task' END
LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID
LEFT JOIN DD_Priorities pr ON pr.Number = t.Priority
LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType
LEFT JOIN TT_Workflow cw ON cw.WflID = (SELECT MIN(w.WflID) FROM TT_Workflow w
	WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3 AND w.Action = 1);
GO
CREATE VIEW vwTaskAssignee AS
SELECT t.TaskID, t.ProjectID, t.ParentID, t.Title, t.Description, t.CategoryID, t.Status, t.Priority,
	t.EstCompletionDate, t.StartDate, t.EstDuration, t.PercentCompleted, t.TaskType, t.BugType,
	t.Billable, t.BillType, t.Amount,
	ta.UserID AS AssignedToId, au.DisplayName AS AssignedToName,
	pj.Name AS ProjectTitle, pj.CustomerID, cd.CompanyName,
	st.StatusName, st.TreatAsCompleted, cat.Name AS CategoryName, pr.Name AS PriorityName,
	tt.TypeName AS TaskTypeName, bt.Name AS BugTypeString,
	cw.UserID AS CreatedBy, cu.DisplayName AS CreatedByName, cw.EntryDate AS CreationDate,
	lw.EntryDate AS LastStatusChangeDate,
	CASE WHEN st.TreatAsCompleted = 1 THEN lw.UserID END AS CompletedBy,
	CASE WHEN st.TreatAsCompleted = 1 THEN lu.DisplayName END AS CompletedByName,
	CASE WHEN st.TreatAsCompleted = 1 THEN lw.EntryDate END AS CompletionDate,
	(SELECT COUNT(*) FROM TT_MessageBoard m WHERE m.ParentID = t.TaskID AND m.ParentType = 1) AS MessageCount,
	(SELECT COUNT(*) FROM TT_Attach a WHERE a.ParentID = t.TaskID AND a.ParentType = 1) AS AttachCount
FROM TT_Tasks t
INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID
LEFT JOIN TT_TaskAssignee ta ON ta.TaskID = t.TaskID
LEFT JOIN TT_Users au ON au.UserID = ta.UserID
LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID
LEFT JOIN DD_Statuses st ON st.Number = t.Status
	AND st.StatusType = CASE t.TaskType WHEN 2 THEN 'Bug' WHEN 3 THEN 'Request' ELSE 'Task' END
LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID
LEFT JOIN DD_Priorities pr ON pr.Number = t.Priority
LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType
LEFT JOIN DD_BugTypes bt ON bt.Number = t.BugType
LEFT JOIN TT_Workflow cw ON cw.WflID = (SELECT MIN(w.WflID) FROM TT_Workflow w
	WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3 AND w.Action = 1)
LEFT JOIN TT_Users cu ON cu.UserID = cw.UserID
LEFT JOIN TT_Workflow lw ON lw.WflID = (SELECT MAX(w.WflID) FROM TT_Workflow w
	WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3)
LEFT JOIN TT_Users lu ON lu.UserID = lw.UserID;
GO
CREATE VIEW vwTaskAssignee_Lite AS
SELECT t.TaskID, t.ProjectID, t.Title, t.TaskType, t.CategoryID, t.EstCompletionDate, t.EstDuration, t.StartDate,
	pj.Name AS ProjectTitle, cd.CompanyName, st.StatusName, st.TreatAsCompleted, cat.Name AS CategoryName,
	tt.TypeName AS TaskTypeName, ta.UserID AS AssignedToId, au.DisplayName AS AssignedToName
FROM TT_Tasks t
INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID
LEFT JOIN TT_TaskAssignee ta ON ta.TaskID = t.TaskID
LEFT JOIN TT_Users au ON au.UserID = ta.UserID
LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID
LEFT JOIN DD_Statuses st ON st.Number = t.Status
	AND st.StatusType = CASE t.TaskType WHEN 2 THEN 'Bug' WHEN 3 THEN 'Request' ELSE 'Task' END
LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID
LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType;
GO
CREATE VIEW vwProjects AS
SELECT p.*, st.StatusName, st.TreatAsCompleted, pr.Name AS PriorityName, cd.CompanyName,
	pm.UserID AS ManagerID, COALESCE(mu.DisplayName, '') AS ManagerDisplayName,
	(SELECT MIN(w.EntryDate) FROM TT_Workflow w WHERE w.ObjectID = p.ProjectID AND w.ObjectType = 1 AND w.Action = 1) AS CreationDate,
	(SELECT COUNT(*) FROM TT_Tasks t WHERE t.ProjectID = p.ProjectID AND t.TaskType = 1) AS TaskCount,
	(SELECT COUNT(*) FROM TT_Tasks t WHERE t.ProjectID = p.ProjectID AND t.TaskType = 2) AS BugCount,
	(SELECT COUNT(*) FROM TT_Tasks t WHERE t.ProjectID = p.ProjectID AND t.TaskType = 3) AS RequestCount,
	(SELECT COUNT(*) FROM TT_MessageBoard m WHERE m.ProjectID = p.ProjectID) AS MessageCount,
	(SELECT COUNT(*) FROM TT_Attach a WHERE a.ParentID = p.ProjectID AND a.ParentType = 4) AS AttachCount
FROM TT_Projects p
LEFT JOIN DD_Statuses st ON st.Number = p.Status AND st.StatusType = 'Project'
LEFT JOIN DD_Priorities pr ON pr.Number = p.Priority
LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = p.CustomerID
LEFT JOIN TT_ProjectMembers pm ON pm.ProjectID = p.ProjectID AND pm.RoleID = 2
LEFT JOIN TT_Users mu ON mu.UserID = pm.UserID;
GO
CREATE FUNCTION ep_requestOwnTasks (@UserID int, @TaskType int)
RETURNS TABLE
AS
RETURN (
	SELECT v.TaskID, v.ProjectID, v.ParentID, v.TaskType, v.Title, v.CategoryID, v.Status, v.Priority,
		v.EstCompletionDate, v.EstDuration, v.StatusName, v.TreatAsCompleted
	FROM vwTasks_Lite v
	WHERE v.TaskType = @TaskType
		AND (@UserID = 0
			OR EXISTS (SELECT * FROM TT_TaskAssignee a WHERE a.TaskID = v.TaskID AND a.UserID = @UserID)
			OR EXISTS (SELECT * FROM TT_Workflow w WHERE w.ObjectID = v.TaskID AND w.ObjectType = 3 AND w.Action = 1 AND w.UserID = @UserID))
);
GO
INSERT INTO TT_Version (Major, Minor, Build) VALUES (4, 0, 16);
INSERT INTO TT_Options (EmailServer, EmailAccount, EmailPassword, FromName, FromAddress, PasswordHashKey) VALUES ('127.0.0.1', '', '', 'Administrator', 'admin@localhost', '');
GO
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Administrator', 'Full access to every project and to administration', '<security><right name="ManageUsers" value="on"/><right name="ViewAllProjects" value="on"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="on"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="on"/><right name="EditAllTasks" value="on"/><right name="EditAllBugs" value="on"/><right name="EditAllRequests" value="on"/><right name="EditOwnProjects" value="on"/><right name="EditOwnTasks" value="on"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="on"/><right name="DeleteAllTasks" value="on"/><right name="DeleteAllBugs" value="on"/><right name="DeleteAllRequests" value="on"/><right name="DeleteOwnProjects" value="on"/><right name="DeleteOwnTasks" value="on"/><right name="DeleteOwnBugs" value="on"/><right name="DeleteOwnRequests" value="on"/><right name="AddProjects" value="on"/><right name="AddTasks" value="on"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="on"/><right name="ShowResourceReport" value="on"/><right name="ShowProjectReport" value="on"/><right name="Assign" value="on"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Project Manager', 'Manages projects, their members and their work', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="on"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="on"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="on"/><right name="EditAllTasks" value="on"/><right name="EditAllBugs" value="on"/><right name="EditAllRequests" value="on"/><right name="EditOwnProjects" value="on"/><right name="EditOwnTasks" value="on"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="on"/><right name="DeleteAllTasks" value="on"/><right name="DeleteAllBugs" value="on"/><right name="DeleteAllRequests" value="on"/><right name="DeleteOwnProjects" value="on"/><right name="DeleteOwnTasks" value="on"/><right name="DeleteOwnBugs" value="on"/><right name="DeleteOwnRequests" value="on"/><right name="AddProjects" value="on"/><right name="AddTasks" value="on"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="on"/><right name="ShowResourceReport" value="on"/><right name="ShowProjectReport" value="on"/><right name="Assign" value="on"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Developer', 'Works on the tasks, bugs and requests of own projects', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="off"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="off"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="off"/><right name="EditAllBugs" value="off"/><right name="EditAllRequests" value="off"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="on"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="off"/><right name="DeleteOwnBugs" value="off"/><right name="DeleteOwnRequests" value="off"/><right name="AddProjects" value="off"/><right name="AddTasks" value="on"/><right name="AddBugs" value="on"/><right name="AddRequests" value="off"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="off"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="off"/><right name="ShowRequestReport" value="off"/><right name="ShowResourceReport" value="off"/><right name="ShowProjectReport" value="off"/><right name="Assign" value="off"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Customer - Limited Access', 'Customer who sees and files own bugs and requests', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="off"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="off"/><right name="ViewAllBugs" value="off"/><right name="ViewAllRequests" value="off"/><right name="ViewAllTimeEntries" value="off"/><right name="ViewOwnTasks" value="off"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="off"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="off"/><right name="EditAllBugs" value="off"/><right name="EditAllRequests" value="off"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="off"/><right name="EditOwnBugs" value="off"/><right name="EditOwnRequests" value="off"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="off"/><right name="DeleteOwnBugs" value="off"/><right name="DeleteOwnRequests" value="off"/><right name="AddProjects" value="off"/><right name="AddTasks" value="off"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="off"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="off"/><right name="ShowBugReport" value="off"/><right name="ShowRequestReport" value="off"/><right name="ShowResourceReport" value="off"/><right name="ShowProjectReport" value="off"/><right name="Assign" value="off"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Tester', 'Files and follows bugs in own projects', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="off"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="off"/><right name="ViewAllTimeEntries" value="off"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="off"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="off"/><right name="EditAllBugs" value="off"/><right name="EditAllRequests" value="off"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="off"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="off"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="off"/><right name="DeleteOwnBugs" value="on"/><right name="DeleteOwnRequests" value="off"/><right name="AddProjects" value="off"/><right name="AddTasks" value="off"/><right name="AddBugs" value="on"/><right name="AddRequests" value="off"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="off"/><right name="ShowSummaryReport" value="off"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="off"/><right name="ShowResourceReport" value="off"/><right name="ShowProjectReport" value="off"/><right name="Assign" value="off"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Team Leader', 'Leads the work in own projects', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="off"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="on"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="on"/><right name="EditAllBugs" value="on"/><right name="EditAllRequests" value="on"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="on"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="on"/><right name="DeleteOwnBugs" value="on"/><right name="DeleteOwnRequests" value="on"/><right name="AddProjects" value="off"/><right name="AddTasks" value="on"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="off"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="on"/><right name="ShowResourceReport" value="on"/><right name="ShowProjectReport" value="on"/><right name="Assign" value="on"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Customer', 'Customer who sees all bugs and requests of own projects', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="off"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="off"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="off"/><right name="ViewOwnTasks" value="off"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="off"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="off"/><right name="EditAllBugs" value="off"/><right name="EditAllRequests" value="off"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="off"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="off"/><right name="DeleteOwnBugs" value="off"/><right name="DeleteOwnRequests" value="off"/><right name="AddProjects" value="off"/><right name="AddTasks" value="off"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="off"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="off"/><right name="ShowBugReport" value="off"/><right name="ShowRequestReport" value="off"/><right name="ShowResourceReport" value="off"/><right name="ShowProjectReport" value="off"/><right name="Assign" value="off"/></security>', 0);
INSERT INTO TT_Roles (Name, Description, Security, HourlyRate) VALUES ('Observer', 'Reads projects and reports without changing them', '<security><right name="ManageUsers" value="off"/><right name="ViewAllProjects" value="on"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="on"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="off"/><right name="EditAllTasks" value="off"/><right name="EditAllBugs" value="off"/><right name="EditAllRequests" value="off"/><right name="EditOwnProjects" value="off"/><right name="EditOwnTasks" value="off"/><right name="EditOwnBugs" value="off"/><right name="EditOwnRequests" value="off"/><right name="DeleteAllProjects" value="off"/><right name="DeleteAllTasks" value="off"/><right name="DeleteAllBugs" value="off"/><right name="DeleteAllRequests" value="off"/><right name="DeleteOwnProjects" value="off"/><right name="DeleteOwnTasks" value="off"/><right name="DeleteOwnBugs" value="off"/><right name="DeleteOwnRequests" value="off"/><right name="AddProjects" value="off"/><right name="AddTasks" value="off"/><right name="AddBugs" value="off"/><right name="AddRequests" value="off"/><right name="AddTimeEntries" value="off"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="on"/><right name="ShowResourceReport" value="on"/><right name="ShowProjectReport" value="on"/><right name="Assign" value="off"/></security>', 0);
GO
INSERT INTO TT_Users (UserName, Password, DisplayName, Email, Enabled, RoleID, HourlyRate, Security) VALUES ('Administrator', 'D033E22AE348AEB5660FC2140AEC35850C4DA997', 'Administrator', 'admin@localhost', 1, 1, 0, '<security><right name="ManageUsers" value="on"/><right name="ViewAllProjects" value="on"/><right name="ViewOwnProjects" value="on"/><right name="ViewAllTasks" value="on"/><right name="ViewAllBugs" value="on"/><right name="ViewAllRequests" value="on"/><right name="ViewAllTimeEntries" value="on"/><right name="ViewOwnTasks" value="on"/><right name="ViewOwnBugs" value="on"/><right name="ViewOwnRequests" value="on"/><right name="ViewOwnTimeEntries" value="on"/><right name="EditAllProjects" value="on"/><right name="EditAllTasks" value="on"/><right name="EditAllBugs" value="on"/><right name="EditAllRequests" value="on"/><right name="EditOwnProjects" value="on"/><right name="EditOwnTasks" value="on"/><right name="EditOwnBugs" value="on"/><right name="EditOwnRequests" value="on"/><right name="DeleteAllProjects" value="on"/><right name="DeleteAllTasks" value="on"/><right name="DeleteAllBugs" value="on"/><right name="DeleteAllRequests" value="on"/><right name="DeleteOwnProjects" value="on"/><right name="DeleteOwnTasks" value="on"/><right name="DeleteOwnBugs" value="on"/><right name="DeleteOwnRequests" value="on"/><right name="AddProjects" value="on"/><right name="AddTasks" value="on"/><right name="AddBugs" value="on"/><right name="AddRequests" value="on"/><right name="AddTimeEntries" value="on"/><right name="ShowCustomerReport" value="on"/><right name="ShowSummaryReport" value="on"/><right name="ShowBugReport" value="on"/><right name="ShowRequestReport" value="on"/><right name="ShowResourceReport" value="on"/><right name="ShowProjectReport" value="on"/><right name="Assign" value="on"/></security>');
INSERT INTO TT_UserOps (UserID, ShowCompletePjs, Tooltips, ShowCompletedTasks, ShowWflHistory) SELECT UserID, 1, 1, 0, 0 FROM TT_Users;
GO
INSERT INTO DD_TaskTypes (ID, TypeName) VALUES (1, 'Task');
INSERT INTO DD_TaskTypes (ID, TypeName) VALUES (2, 'Bug');
INSERT INTO DD_TaskTypes (ID, TypeName) VALUES (3, 'Request');
INSERT INTO DD_Priorities (Number, Name) VALUES (1, 'Urgent');
INSERT INTO DD_Priorities (Number, Name) VALUES (2, 'High');
INSERT INTO DD_Priorities (Number, Name) VALUES (3, 'Medium');
INSERT INTO DD_Priorities (Number, Name) VALUES (4, 'Low');
GO
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('On Hold', 1, 'Task', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Development', 2, 'Task', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Testing', 3, 'Task', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Completed', 4, 'Task', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Assigned', 5, 'Task', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Open', 1, 'Bug', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Reviewed', 2, 'Bug', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('On Hold', 3, 'Bug', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Assigned', 4, 'Bug', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Fixed', 5, 'Bug', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Closed', 6, 'Bug', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Verified Closed', 7, 'Bug', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Submitted', 1, 'Request', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Assigned', 2, 'Request', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('On Hold', 3, 'Request', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Completed', 4, 'Request', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Cancelled', 5, 'Request', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Active', 1, 'Project', 0);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('Completed', 2, 'Project', 1);
INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) VALUES ('On Hold', 3, 'Project', 0);
GO
INSERT INTO DD_BugTypes (Number, Name) VALUES (1, 'Functional');
INSERT INTO DD_BugTypes (Number, Name) VALUES (2, 'Crash');
INSERT INTO DD_BugTypes (Number, Name) VALUES (3, 'User Interface');
INSERT INTO DD_BugTypes (Number, Name) VALUES (4, 'Performance');
INSERT INTO DD_BugTypes (Number, Name) VALUES (5, 'Documentation');
INSERT INTO DD_Categories (Name, Abbreviation, EstDuration) VALUES ('Development', 'dev', 0);
INSERT INTO DD_Categories (Name, Abbreviation, EstDuration) VALUES ('Quality Assurance', 'qa', 0);
INSERT INTO DD_Categories (Name, Abbreviation, EstDuration) VALUES ('Troubleshooting', 'trbs', 0);
GO
INSERT INTO NF_Actions (Operation, Target) VALUES ('Add', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Edit', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Assign', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Complete', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Delete', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('AddComment', 'Task');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Add', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Edit', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Assign', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Complete', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Delete', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('AddComment', 'Bug');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Add', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Edit', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Assign', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Complete', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Delete', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('AddComment', 'Request');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Add', 'Attachment');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Edit', 'Attachment');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Assign', 'Attachment');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Complete', 'Attachment');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Delete', 'Attachment');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Add', 'Message');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Edit', 'Message');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Assign', 'Message');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Complete', 'Message');
INSERT INTO NF_Actions (Operation, Target) VALUES ('Delete', 'Message');
GO
INSERT INTO RG_DataSource (Name, InternalID, QueryText) VALUES ('Projects', 'projects', 'SELECT p.*, st.StatusName, pr.Name AS PriorityName, cd.CompanyName AS Customer, (SELECT MIN(w.EntryDate) FROM TT_Workflow w WHERE w.ObjectID = p.ProjectID AND w.ObjectType = 1 AND w.Action = 1) AS CreationDate FROM TT_Projects p LEFT JOIN DD_Statuses st ON st.Number = p.Status AND st.StatusType = ''Project'' LEFT JOIN DD_Priorities pr ON pr.Number = p.Priority LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = p.CustomerID WHERE p.ProjectID IN ?');
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'ProjectIDs', 1 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'ProjectID', 'Project ID', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Name', 'Name', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Description', 'Description', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EstCompletionDate', 'Due Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'CreationDate', 'Created', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EstDuration', 'Estimated Hours', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StatusName', 'Status', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'PriorityName', 'Priority', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Customer', 'Customer', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'projects';
GO
INSERT INTO RG_DataSource (Name, InternalID, QueryText) VALUES ('Tasks', 'tasks', 'SELECT t.*, pj.Name AS ProjectName, st.StatusName, cat.Name AS CategoryName, pr.Name AS PriorityName, tt.TypeName AS TaskTypeName, cd.CompanyName AS Customer FROM TT_Tasks t INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID LEFT JOIN DD_Statuses st ON st.Number = t.Status AND st.StatusType = ''Task'' LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID LEFT JOIN DD_Priorities pr ON pr.Number = t.Priority LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID WHERE t.TaskType = 1 AND (t.ProjectID IN ? OR (t.ProjectID IN ? AND ? IN (SELECT a.UserID FROM TT_TaskAssignee a WHERE a.TaskID = t.TaskID UNION SELECT w.UserID FROM TT_Workflow w WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3 AND w.Action = 1)))');
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'AllItemsProjectIDs', 1 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'OwnItemsProjectIDs', 2 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'QueryUserID', 3 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'TaskID', 'Task ID', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Title', 'Title', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Description', 'Description', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StartDate', 'Start Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EstCompletionDate', 'Due Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EstDuration', 'Estimated Hours', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'ProjectName', 'Project', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StatusName', 'Status', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'CategoryName', 'Category', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'PriorityName', 'Priority', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'TaskTypeName', 'Type', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Customer', 'Customer', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'tasks';
GO
INSERT INTO RG_DataSource (Name, InternalID, QueryText) VALUES ('Bugs', 'bugs', 'SELECT t.*, pj.Name AS ProjectName, st.StatusName, cat.Name AS CategoryName, pr.Name AS PriorityName, tt.TypeName AS TaskTypeName, cd.CompanyName AS Customer, bt.Name AS BugTypeName FROM TT_Tasks t INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID LEFT JOIN DD_Statuses st ON st.Number = t.Status AND st.StatusType = ''Bug'' LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID LEFT JOIN DD_Priorities pr ON pr.Number = t.Priority LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID LEFT JOIN DD_BugTypes bt ON bt.Number = t.BugType WHERE t.TaskType = 2 AND (t.ProjectID IN ? OR (t.ProjectID IN ? AND ? IN (SELECT a.UserID FROM TT_TaskAssignee a WHERE a.TaskID = t.TaskID UNION SELECT w.UserID FROM TT_Workflow w WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3 AND w.Action = 1)))');
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'AllItemsProjectIDs', 1 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'OwnItemsProjectIDs', 2 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'QueryUserID', 3 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'TaskID', 'Bug ID', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Title', 'Summary', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Description', 'Description', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'PriorityName', 'Priority', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StartDate', 'Start Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'ProjectName', 'Project', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'BugTypeName', 'Bug Type', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StatusName', 'Status', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Customer', 'Customer', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'bugs';
GO
INSERT INTO RG_DataSource (Name, InternalID, QueryText) VALUES ('Requests', 'requests', 'SELECT t.*, pj.Name AS ProjectName, st.StatusName, cat.Name AS CategoryName, pr.Name AS PriorityName, tt.TypeName AS TaskTypeName, cd.CompanyName AS Customer FROM TT_Tasks t INNER JOIN TT_Projects pj ON pj.ProjectID = t.ProjectID LEFT JOIN DD_Statuses st ON st.Number = t.Status AND st.StatusType = ''Request'' LEFT JOIN TT_Categories cat ON cat.CategoryID = t.CategoryID LEFT JOIN DD_Priorities pr ON pr.Number = t.Priority LEFT JOIN DD_TaskTypes tt ON tt.ID = t.TaskType LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID WHERE t.TaskType = 3 AND (t.ProjectID IN ? OR (t.ProjectID IN ? AND ? IN (SELECT a.UserID FROM TT_TaskAssignee a WHERE a.TaskID = t.TaskID UNION SELECT w.UserID FROM TT_Workflow w WHERE w.ObjectID = t.TaskID AND w.ObjectType = 3 AND w.Action = 1)))');
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'AllItemsProjectIDs', 1 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'OwnItemsProjectIDs', 2 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'QueryUserID', 3 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'TaskID', 'Request ID', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Title', 'Summary', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Description', 'Description', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StartDate', 'Start Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'ProjectName', 'Project', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'StatusName', 'Status', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Customer', 'Customer', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'requests';
GO
INSERT INTO RG_DataSource (Name, InternalID, QueryText) VALUES ('Time Entries', 'timeentries', 'SELECT e.EntryLogID, e.Description, e.Duration, e.EntryDate, e.Billable, pj.Name AS ProjectName, u.DisplayName AS UserDisplayName, t.Title AS TaskTitle, cat.Name AS CategoryName, cd.CompanyName AS Customer FROM TT_EntryLog e INNER JOIN TT_Projects pj ON pj.ProjectID = e.ProjectID INNER JOIN TT_Users u ON u.UserID = e.UserID LEFT JOIN TT_Tasks t ON t.TaskID = e.TaskID LEFT JOIN TT_Categories cat ON cat.CategoryID = e.CategoryID LEFT JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID WHERE e.ProjectID IN ? OR (e.ProjectID IN ? AND e.UserID = ?)');
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'AllItemsProjectIDs', 1 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'OwnItemsProjectIDs', 2 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceParam (DatasourceID, Name, SortOrder) SELECT DatasourceID, 'QueryUserID', 3 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EntryLogID', 'Entry ID', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'EntryDate', 'Date', 3, 15, '{0:d}', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Duration', 'Hours', 2, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Description', 'Description', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Billable', 'Billable', 0, 10, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'ProjectName', 'Project', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'UserDisplayName', 'User', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'TaskTitle', 'Task', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'CategoryName', 'Category', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
INSERT INTO RG_DatasourceField (DatasourceID, FieldName, DisplayName, Datatype, Width, DataFormat, Aggregation) SELECT DatasourceID, 'Customer', 'Customer', 1, 30, '', 0 FROM RG_DataSource WHERE InternalID = 'timeentries';
GO
