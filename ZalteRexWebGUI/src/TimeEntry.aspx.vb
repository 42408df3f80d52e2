Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SharedControls
Imports System.Math
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.DataFacade
Imports Solvetix.Business
Imports Solvetix.Core
Imports ZalteRex.PermissionSystem

''' <summary>
''' Lets a user log hours against a project task and browse a filtered grid of time entries with a
''' bar chart of summed hours. Page_Load connects the grid to the time-entry service through the
''' base list page and registers the user and date-range filters. On the first request it fills the
''' project and task lists; after that, a project change reloads the task list through a script
''' callback instead of a full postback. Adding an entry saves the user, project and task selections
''' to Storage, checks the hours, writes the entry and rebinds everything. PreRender binds the grid,
''' and the base DataGot event passes the fetched table to DrawTimeGraph, while grid rows get delete
''' and billable controls according to permissions.
''' </summary>
Public Class TimeEntry
    Inherits DataListPage

    ''' <summary>
    ''' Page_Load fills these on postback so the posted project and task choices survive the rebuild
    ''' of ProjectList in bindProjectList.
    ''' </summary>
    Private oldProjSel As String
    Private oldTaskSel As String
    Private Const billableColumnCheckbox As String = "chkBillable"
    ''' <summary>
    ''' processBillableColumn hides the grid column at this index, so it has to match the position
    ''' of the column holding chkBillable in TimeEntryGrid.
    ''' </summary>
    Private Const billableColumnIndex As Integer = 9

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region

    Protected WithEvents btnRefresh As MyImageButton
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ProjectList As DropDownList
    Protected WithEvents TaskList As DropDownList
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents Days As DropDownList
    Protected WithEvents DaysPicker As JSCalendar.JSCalendarControl
    Protected WithEvents Hours As TextBox
    Protected WithEvents tbPercent As TextBox
    Protected WithEvents cvHoursPositive As CustomValidator
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Rangevalidator3 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents Comparevalidator3 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Description As TextBox
    Protected WithEvents btnAddEntry As MyImageButton
    Protected WithEvents TimeEntryGrid As DataGrid
    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents userList As DropDownList
    Protected WithEvents periodStart As JSCalendar.JSCalendarControl
    Protected WithEvents periodEnd As JSCalendar.JSCalendarControl
    Protected WithEvents TimeGraph As System.Web.UI.WebControls.Image

    Protected WithEvents summValue As System.Web.UI.WebControls.Label
    Protected WithEvents summText As System.Web.UI.WebControls.Label
    Protected WithEvents reqTask As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents UpdateBillableBtn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents TaskValue As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' The callback sends the browser's current ProjectList value as the ProjectID parameter;
    ''' Page_Load attaches it to the list's onchange event.
    ''' </summary>
    Protected WithEvents scriptHandler As New DDLScriptCallbackHandler(New ScriptParam() {New ScriptParam("ProjectID", "document.getElementById('ProjectList').value")})

    ''' <summary>
    ''' Runs when the browser calls back after a project change and returns script that rebuilds the
    ''' TaskList options on the client. A ProjectID of zero produces no script.
    ''' </summary>
    Private Sub scriptHandler_ScriptCallBackLoad() Handles scriptHandler.ScriptCallBackLoad
        Dim pID = CType(scriptHandler.Param("ProjectID"), Integer)
        If pID <> 0 Then
            Dim p = CType(ProjectService.Mapper.Find(pID), Project)
            Dim tList = TaskService.Mapper.GetProjectTasksForUser(Me.CurrentUser.UserID, p.ProjectID, True, Me.CurrentUser.UserOptions.ShowCompletedTasks)
            ' Completed tasks are filtered the same way as in bindTaskList, so the callback and a
            ' full bind offer the same tasks.
            If Me.CurrentUser.UserOptions.ShowCompletedTasks = False Then
                Dim filteredTasks As New TaskCollection
                For Each task As Task In tList
                    If Not task.TaskStatus.TreatAsCompleted Then filteredTasks.Add(task)
                Next
                tList = filteredTasks
            End If
            tList.Sort(TaskCollection.TaskFields.TaskID, False)
            If tList.Count > 0 Then
                ' Tasks are packed into one string as "id|title~" records; for example task 7
                ' titled A~B is sent as 7|A{\\tilde\\}B~ and the client regexes restore the tilde.
                Dim tasksText As String = ""
                For Each t As Task In tList
                    Dim taskID As Integer = t.TaskID
                    Dim title As String = t.Title
                    ' Backslashes are doubled first so the backslashes added by the later
                    ' replacements are not doubled again; ~ and | are the record and field
                    ' separators, so titles must not contain them raw.
                    title = title.Replace("\", "\\").Replace("~", "{\\tilde\\}").Replace("|", "{\\pipe\\}")
                    ' The string ends up inside a double-quoted JavaScript literal, where a raw
                    ' quote or line break would end the literal early.
                    title = title.Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
                    ' U+2028 and U+2029 are line terminators in JavaScript string literals, so
                    ' they are escaped as well.
                    title = title.Replace(ChrW(&H2028), "\u2028").Replace(ChrW(&H2029), "\u2029")
                    title = title.Replace("'", "\'")
                    tasksText += taskID & "|" & title & "~"
                Next
                ' This sets the server-side state of TaskList; the browser list is changed by the
                ' script below.
                TaskList.SelectedIndex = 0
                TaskList.Enabled = True
                ' The script splits on ~ and loops only to length-2 because the trailing ~ leaves
                ' an empty last element. It tries add(option, i+1) and falls back to add(option,
                ' null) when that throws, or uses the Option constructor. It disables the list
                ' when one option is left and then calls SetTaskValue, the same function PreRender
                ' attaches to TaskList.
                scriptHandler.ScriptToProcess = "var s = """ & tasksText & """" & vbCrLf & _
                "var result = s.split(""~"")" & vbCrLf & _
                    "var i;" & vbCrLf & _
                    "var j;" & vbCrLf & _
                    "if (document.getElementById('TaskList').disabled='disabled')" & vbCrLf & _
                    "document.getElementById('TaskList').disabled=''" & vbCrLf & _
                "document.getElementById('TaskList').options.length = 0;" & vbCrLf & _
                    "for(i=0;i<=result.length-2;i++)" & vbCrLf & _
                    "{" & vbCrLf & _
                    "var option=null; " & vbCrLf & _
                    "// If the browser supports DOM, use it " & vbCrLf & _
                    "if( document.createElement && document.getElementById('TaskList').add ) { " & vbCrLf & _
                    "  // Create the new OPTION element " & vbCrLf & _
                    " option = document.createElement( 'option' ); " & vbCrLf & _
                    "  if( option ) { " & vbCrLf & _
                    "  // Once the option has been created, set the display text for it " & vbCrLf & _
                    "var res1 = result[i].split(""|"");" & vbCrLf & _
            "var re;" & vbCrLf & _
            "re = /{\\tilde\\}/g;" & vbCrLf & _
            "res1[1] = res1[1].replace(re,""~"");" & vbCrLf & _
            "re = /{\\pipe\\}/g;" & vbCrLf & _
            "res1[1] = res1[1].replace(re,""|"");" & vbCrLf & _
            " option.text = res1[1];" & vbCrLf & _
                    " option.value = res1[0];" & vbCrLf & _
                    " // Attempt to use Microsoft's incorrect method to add the" & vbCrLf & _
                    " // element to the end of the list " & vbCrLf & _
                    "    try { " & vbCrLf & _
                    "    document.getElementById('TaskList').add( option, i+1 ); " & vbCrLf & _
                    "    } catch( e ) { // If it fails, use the correct DOM approach " & vbCrLf & _
                    "      document.getElementById('TaskList').add( option, null ); " & vbCrLf & _
                        "    } " & vbCrLf & _
                        "  // If DOM is not supported, check if the Option constructor is " & vbCrLf & _
                        "  // available" & vbCrLf & _
                        "  } else if( Option && document.getElementById('TaskList').options ) {" & vbCrLf & _
                        "  option = Option( res1[1], res1[0]); " & vbCrLf & _
                        "  // Add the new option to the end of the list " & vbCrLf & _
                        "  if( option ) document.getElementById('TaskList').options[ i+1 ] = option;" & vbCrLf & _
                        "} " & vbCrLf & _
                        "}" & vbCrLf & _
                        "}" & vbCrLf & _
                        "if (document.getElementById('TaskList').options.length == 1){" & vbCrLf & _
                        "  document.getElementById('TaskList').disabled='disabled';" & vbCrLf & _
                        "}" & vbCrLf & _
                        "SetTaskValue();" & vbCrLf & _
                        "try { document.getElementById('TaskList').setActive(); } catch( e ) { }"
            Else
                ' With no selectable tasks, the list is disabled. If the user has tooltips
                ' enabled, the server list shows the placeholder line; the client script empties
                ' the options.
                TaskList.Enabled = False
                If CurrentUser.UserOptions.Tooltips Then showNoTasksLine()
                scriptHandler.ScriptToProcess = "document.getElementById('TaskList').disabled='disabled';document.getElementById('TaskList').options.length = 0;SetTaskValue();"
            End If
        End If
    End Sub

#Region "External Properties"
    ''' <summary>
    ''' Falls back to three days before now when the calendar is empty or its text cannot be
    ''' converted, because conversion errors are swallowed.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Dim result As Date = Now.AddDays(-3)
            Try
                If periodStart.Date <> "" Then
                    result = CType(periodStart.Date, Date)
                End If
            Catch ex As Exception
            End Try
            Return result
        End Get
        Set(ByVal Value As Date)
            ' CStr writes the date in the current culture's format, which the getter reads back
            ' with CType.
            periodStart.Date = CStr(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same fallback rules as StartDate, with a default of four days after now.
    ''' </summary>
    Public Property EndDate() As Date
        Get
            Dim result As Date = Now.AddDays(4)
            Try
                If periodEnd.Date <> "" Then
                    result = CType(periodEnd.Date, Date)
                End If
            Catch ex As Exception
            End Try
            Return result
        End Get
        Set(ByVal Value As Date)
            periodEnd.Date = CStr(Value)
        End Set
    End Property

#End Region

#Region "External Methods"
    ''' <summary>
    ''' Passed to attachObjects as the check that decides whether the user may list time entries.
    ''' </summary>
    Private Function checkMyPermissions(ByVal queryUser As ZalteRex.BusinessLogic.Entities.User) As Boolean
        Return PermissionService.CanList(queryUser, ObjectTypeEnum.TimeEntry)
    End Function
    ''' <summary>
    ''' Gives the base page an empty time-entry filter, which the registered filter controls then
    ''' fill.
    ''' </summary>
    Private Function getMyFilter() As ZalteRex.Common.Filter
        Return New ZalteRex.Common.TimeEntryFilter
    End Function
#End Region

#Region "Initialisation"

    ''' <summary>
    ''' The callback hookup and attachObjects run on every request, before any binding, because
    ''' later steps depend on the base page knowing the grid and its data source.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If the callback cannot be attached, the page fails, because the task list could not
        ' follow project changes.
        If Not scriptHandler.ProcessScript(Me.ProjectList, "TimeEntry.aspx", "onchange", Nothing) Then
            Throw New Exception("Unable to add CallBackScriptHandler to ProjectList")
        End If
        attachObjects(Me.TimeEntryGrid, Me.nodataTable, New Integer() {}, TimeEntryService.Mapper, AddressOf TimeEntryService.RequestList, AddressOf checkMyPermissions, AddressOf getMyFilter)
        bindFilters()
        ' The refresh click first runs client checks: the From date must not exceed the To date in
        ' the calendar's JS date format, and both dates must pass ValidateDate with localized
        ' messages. Returning false cancels the postback. Single quotes in the format are escaped
        ' because it sits inside a JS string literal.
        btnRefresh.Attributes.Add("onclick", "ClearMessage('info_message'); var b=false; var valTo=document.getElementById('" & Me.periodEnd.ClientID & "_textBoxDate').value; " & _
        "var valFrom = document.getElementById('" & Me.periodStart.ClientID & "_textBoxDate').value; if(!CompareDate(valFrom,valTo,'" & Me.periodEnd.JSDateTimeFormat.Replace("'", "\'") & "'))" & _
        "{WriteMessage('info_message','Date \'From\' should be less than Date \'To\'.');b=true;} if(!ValidateDate(valFrom,'" & Me.periodEnd.JSDateTimeFormat.Replace("'", "\'") & "','" & Me.getLocalizedString("{WEEKEND_FROM_ERROR}") & "','info_message')){b=true;} if(!ValidateDate(valTo,'" & Me.periodEnd.JSDateTimeFormat.Replace("'", "\'") & "','" & Me.getLocalizedString("{WEEKEND_TO_ERROR}") & "','info_message')){b=true;} " & _
        "if(b){return false;}else{ClearMessage('info_message');};")
        ' Each time the base page fetches list data, the chart is redrawn from the same table.
        AddHandler DataGot, AddressOf Page_DataGot
        ' On the first request the entry fields are bound and the grid sorts by EntryDate. A fresh
        ' visit sets the day picker to today and snaps the range to the current week; returning to
        ' the page restores the picker from Storage instead.
        If Not IsPostBack Then
            bindEntryFields()
            SortField = "EntryDate"
            If Not IsGoingBack Then
                Me.DaysPicker.Date = Date.Now.Date
                LoadRangeDate()
            Else
                Storage.Load()
                Storage.PopulateControls(Me.DaysPicker)
            End If
        Else
            ' On postback the project list is rebuilt, so the posted selections are saved and then
            ' restored around bindProjectList.
            oldProjSel = Me.ProjectList.SelectedValue
            oldTaskSel = TaskList.SelectedValue
            bindProjectList()
            Me.ProjectList.SelectedValue = oldProjSel
            TaskList.SelectedValue = oldTaskSel
        End If
        If Not IsPostBack AndAlso Not IsGoingBack Then
            ' If the filter list has no item for the current user, an item with an empty label is
            ' added so the selection below has a matching item.
            If userList.Items.FindByValue(CType(Me.CurrentUser.UserID, String)) Is Nothing Then
                userList.Items.Add(New ListItem(String.Empty, CType(Me.CurrentUser.UserID, String)))
            End If
            userList.SelectedValue = CType(Me.CurrentUser.UserID, String)
            OnFilterValueChanged(TimeEntryGrid)
        End If
        If IsPostBack Then
            ' Filters are applied again on every postback so the grid reflects the posted filter
            ' controls.
            OnFilterValueChanged(TimeEntryGrid)
        End If
        If IsPostBack Then
            ' The chosen day is saved on each postback so that returning to the page restores it.
            Storage.AddItem(StorageItem.FromControl(Me.DaysPicker, "", Nothing))
            Storage.Save()
        End If
    End Sub

    ''' <summary>
    ''' When the start lies before now, which the defaults of three days back always do, the range
    ''' becomes Monday through Sunday of the current week. For example, on a Thursday the start
    ''' steps back three days to Monday and the end is that Monday plus 6. The ToShortDateString
    ''' round trip drops the time of day.
    ''' </summary>
    Private Sub LoadRangeDate()
        Dim d_start As Date = Me.StartDate
        Dim d_end As Date = Me.EndDate
        If d_start < Now Then
            d_start = Now
            While d_start.DayOfWeek <> DayOfWeek.Monday
                d_start = d_start.AddDays(-1)
            End While
            d_end = d_start.AddDays(6)
            StartDate = CType(d_start.ToShortDateString(), Date)
            EndDate = CType(d_end.ToShortDateString(), Date)
        End If
    End Sub

    ''' <summary>
    ''' When the picked day falls outside the range, the range becomes the week that contains it,
    ''' bounded by the configured first weekday. With Monday as the first day and a Wednesday
    ''' picked, the start walks back to Monday, and the end starts at Thursday, walks to the next
    ''' Monday and steps back to Sunday.
    ''' </summary>
    Private Sub ScrollToSelectedDay()
        Dim d_start As Date = Me.StartDate
        Dim d_end As Date = Me.EndDate
        Dim d_mid As Date = CType(Me.DaysPicker.Date, Date)
        If d_start > d_mid Or d_end < d_mid Then
            d_start = d_mid
            ' The end search starts one day later, so a picked day that is itself the first
            ' weekday still gets a full week rather than a zero-length range.
            d_end = d_mid.AddDays(1)
            While d_start.DayOfWeek <> ZalteRex.Common.Configuration.FirstWeekDay
                d_start = d_start.AddDays(-1)
            End While
            While d_end.DayOfWeek <> ZalteRex.Common.Configuration.FirstWeekDay
                d_end = d_end.AddDays(1)
            End While
            d_end = d_end.AddDays(-1)
            StartDate = d_start
            EndDate = d_end
        End If
    End Sub

    ''' <summary>
    ''' Swaps the two calendars when the end precedes the start, so later code can assume start
    ''' &lt;= end.
    ''' </summary>
    Private Sub bindDateList()
        Dim d_start As Date = Me.StartDate
        Dim d_end As Date = Me.EndDate
        If d_end.CompareTo(d_start) < 0 Then
            Dim t_date As Date = d_start
            d_start = d_end
            d_end = t_date
            StartDate = d_start
            EndDate = d_end
        End If
    End Sub

    ''' <summary>
    ''' Stored calendar values take priority; the empty fallbacks match the property defaults of -3
    ''' and +4 days.
    ''' </summary>
    Private Sub firstTimeBindPeriod()
        Storage.PopulateControls(Me.periodStart)
        Storage.PopulateControls(Me.periodEnd)
        If periodStart.Date = "" Then
            Me.periodStart.Date = Now.AddDays(-3).ToShortDateString()
        End If
        If periodEnd.Date = "" Then
            Me.periodEnd.Date = Now.AddDays(4).ToShortDateString()
        End If
    End Sub

    ''' <summary>
    ''' Storage.Load must come first so the PopulateControls calls have saved values. The project
    ''' list is bound before the task list because bindTaskList reads ProjectList.SelectedItem, and
    ''' the stored task choice is applied last.
    ''' </summary>
    Private Sub bindEntryFields()
        Storage.Load()
        firstTimeBindPeriod()
        bindDateList()
        Profiler.StartItem("bindProjectList")
        bindProjectList()
        Profiler.StopItem("bindProjectList")
        Profiler.StartItem("bindTaskList")
        bindTaskList()
        Profiler.StopItem("bindTaskList")
        Storage.PopulateControls(TaskList)
    End Sub

    ''' <summary>
    ''' Builds the data source for the user filter, keyed by UserID; SortedList orders by that key,
    ''' and a repeated UserID would make Add throw.
    ''' </summary>
    Private Function getUserListForDisplay() As SortedList
        Dim ulist As UserCollection = TimeEntryService.GetTimeEntryUserListForUser(Me.CurrentUser, False)
        ulist.Sort(UserCollection.UserFields.DisplayName, True)
        Dim result As New SortedList
        For Each u As User In ulist
            result.Add(u.UserID, u.DisplayName)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lists each project that the user may create time entries in and that has at least one
    ''' selectable task from sp_GetTasksForUser. Along the way it collects the IDs and
    ''' percent-completed values of all those tasks into two parallel comma lists that become client
    ''' arrays.
    ''' </summary>
    Private Sub bindProjectList()
        Dim plist As New ProjectCollection
        Dim ts As DataTable = ProjectService.RequestList(Me.CurrentUser)
        Dim p As New Project
        Dim prjCount As Integer = 0
        Dim taskIDsList() As Integer
        Dim draftHash As New Hashtable
        Dim taskIDs, taskPCs As String
        For Each r As DataRow In ts.Rows
            Dim pID As Integer = r("ProjectID")
            Dim prj As Project = CType(ProjectService.Mapper.Find(pID), Project)
            ' Contains skips a project that appears more than once in the request result.
            If Not plist.Contains(prj) And PermissionService.ProjectCanCreateRight(Me.CurrentUser, ObjectTypeEnum.TimeEntry, prj) Then
                Dim dataset As DataSet = StorageProxy.Storage.ExecuteCommand("sp_GetTasksForUser", Me.CurrentUser.UserID, pID)
                Dim tasks As DataTable = dataset.Tables(0)
                If tasks.Rows.Count > 0 Then
                    ReDim Preserve taskIDsList(prjCount)
                    taskIDsList(prjCount) = pID
                    prjCount += 1
                    For Each task As DataRow In tasks.Rows
                        Dim taskID As Integer = CType(task("TaskID"), Integer)
                        If taskIDs Is Nothing Then
                            taskIDs = taskID.ToString
                        Else
                            taskIDs = taskIDs & "," & taskID.ToString
                        End If
                        ' From here on, taskID holds the task's percent-completed value, which the
                        ' completion test below uses.
                        taskID = CType(task("PercentCompleted"), Integer)
                        If taskPCs Is Nothing Then
                            taskPCs = taskID.ToString
                        Else
                            taskPCs = taskPCs & "," & taskID.ToString
                        End If
                        ' draftHash counts the selectable tasks per project; a project is only
                        ' offered when its count is above zero.
                        If draftHash(pID) Is Nothing Then
                            draftHash(pID) = 0
                        End If
                        If CurrentUser.UserOptions.ShowCompletedTasks Then
                            draftHash(pID) += 1
                        Else
                            ' When completed tasks are hidden, a task counts only if it is below
                            ' 100 percent and its status name is not "Completed".
                            If taskID < 100 And Not task("StatusName") = "Completed" Then
                                draftHash(pID) += 1
                            End If
                        End If
                    Next
                    If draftHash(pID) IsNot Nothing AndAlso draftHash(pID) > 0 Then plist.Add(prj)
                End If
            End If
        Next
        If Not taskIDs Is Nothing Then
            Dim ids As String = taskIDs
            ' With a single ID, the declaration would become new Array(n), which JavaScript reads
            ' as a length. Appending -1 keeps both arrays as element lists; for example, "42"
            ' becomes "42,-1".
            If ids.Split(CChar(",")).Length = 1 Then
                taskIDs += ",-1"
                taskPCs += ",-1"
            End If
            RegisterArrayDeclaration("taskIDs", taskIDs)
            RegisterArrayDeclaration("taskPCs", taskPCs)
            TaskList.Attributes.Add("onchange", "SetPercentCompleted();")
        End If
        ProjectList.DataSource = plist
        ProjectList.DataTextField = "Name"
        ProjectList.DataValueField = "ProjectID"
        ProjectList.DataBind()

        ' All entry controls and the add button are disabled when no project qualifies, so an
        ' entry cannot be posted without a project.
        Dim avProjs As Boolean = (ProjectList.Items.Count <> 0)
        btnAddEntry.Enabled = avProjs
        ProjectList.Enabled = avProjs
        TaskList.Enabled = avProjs
        DaysPicker.Enabled = avProjs
        Description.Enabled = avProjs
        tbPercent.Enabled = avProjs
        Hours.Enabled = avProjs

        ' The stored project choice is applied after DataBind, because binding replaces the items
        ' and the selection.
        Storage.PopulateControls(ProjectList)
    End Sub

    ''' <summary>
    ''' Replaces all task items with one placeholder item whose text is a resource token.
    ''' </summary>
    Private Sub showNoTasksLine()
        TaskList.Items.Clear()
        TaskList.Items.Add("{NOTASKS}")
    End Sub

    ''' <summary>
    ''' Rebuilds the tasks for the selected project and keeps the previous selection if it still
    ''' exists. Otherwise it falls back to the task held in the hidden TaskValue field and saves
    ''' that choice to Storage.
    ''' </summary>
    Private Sub bindTaskList()
        Dim selTaskValue As String = TaskList.SelectedValue
        TaskList.Items.Clear()
        If Not Me.ProjectList.SelectedItem Is Nothing Then
            Dim p As Project = CType(ProjectService.Mapper.Find(ProjectList.SelectedItem.Value), Project)
            Dim ts As TaskCollection = TaskService.Mapper.GetProjectTasksForUser(Me.CurrentUser.UserID, p.ProjectID, True, Me.CurrentUser.UserOptions.ShowCompletedTasks)
            If Me.CurrentUser.UserOptions.ShowCompletedTasks = False Then
                Dim filteredTasks As New TaskCollection
                For Each task As Task In ts
                    If Not task.TaskStatus.TreatAsCompleted Then filteredTasks.Add(task)
                Next
                ts = filteredTasks
            End If
            ts.Sort(TaskCollection.TaskFields.TaskID, False)
            If ts.Count > 0 Then
                ' The list is filled only when tasks remain; with no selected project or no tasks
                ' it stays empty.
                Tools.PopulateTaskList(ts, TaskList.Items, False, "", Nothing, False, CurrentUser.UserOptions.ShowCompletedTasks)
                TaskList.Enabled = True
            End If
        End If
        If TaskList.Items.FindByValue(selTaskValue) IsNot Nothing Then
            TaskList.SelectedValue = selTaskValue
        Else
            If TaskList.Items.FindByValue(TaskValue.Value) IsNot Nothing Then
                TaskList.SelectedValue = TaskValue.Value
                Dim si As StorageItem = StorageItem.FromControl(TaskList, "", Nothing)
                Storage.AddItem(si)
                Storage.Save()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers the user list, with getUserListForDisplay as its data source, and both calendars
    ''' with the base FilterList, which turns them into filter values.
    ''' </summary>
    Private Sub bindFilters()
        With Me.FilterList
            .AddFilter(Me.userList, 0, AddressOf getUserListForDisplay)
            .AddFilter(Me.periodStart, 1)
            .AddFilter(Me.periodEnd, 2)
        End With
    End Sub

    Private Sub userList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles userList.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Applies the server-side validation of both calendars; when they are valid, bindDateList puts
    ''' the range in order. Any exception is ignored, which leaves the range as entered.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRefresh.Click
        periodStart.Validate()
        periodEnd.Validate()
        If Not periodStart.IsValid Or Not periodEnd.IsValid Then
        Else
            Try
                Dim d_start As Date = Me.StartDate
                Dim d_end As Date = Me.EndDate
                bindDateList()
            Catch
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The grid is bound at PreRender, so it reflects changes made by click handlers such as add,
    ''' delete and billable updates, which run after Load.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        TaskList.Attributes.Add("onchange", "SetTaskValue();")
        TaskList.Attributes.Add("onactivate", "SetTaskValue();")
        pageBody.Attributes.Add("onload", "SetTaskValue();")
        Profiler.StartItem("Bind")
        Me.Bind(Me.TimeEntryGrid)
        Profiler.StopItem("Bind")
    End Sub

    ''' <summary>
    ''' Forces the user filter to the current user so the new entry appears in the grid. The user,
    ''' project and task choices are saved before any validation exit, so they are kept either way.
    ''' </summary>
    Private Sub btnAddEntry_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddEntry.Click
        Me.userList.SelectedValue = Me.CurrentUser.UserID

        'saving states
        Dim si As StorageItem
        si = StorageItem.FromControl(userList, "", Nothing)
        Storage.AddItem(si)
        si = StorageItem.FromControl(ProjectList, "", Nothing)
        Storage.AddItem(si)
        si = StorageItem.FromControl(TaskList, "", Nothing)
        Storage.AddItem(si)

        Storage.Save()

        Dim flag As Boolean = False
        Try
            Dim num As Double = Convert.ToDouble(Hours.Text)
            If num > 0 Then flag = True
        Catch ex As Exception
            ' data entered. not numeric
            CompareValidator1.IsValid = False
            Exit Sub
        End Try

        If Not flag Then
            RangeValidator1.IsValid = False
            Exit Sub
        End If

        ' On an invalid page the entry fields are rebound so the lists are refilled before the
        ' page is returned.
        If Not IsValid Then
            bindEntryFields()
            Exit Sub
        End If
        Dim ctrl As Control = FindControl("TaskCompleted")
        ' IsRefreshed keeps a browser refresh of the add postback from writing the same entry a
        ' second time. The description is HTML-encoded before saving, and the task comes from the
        ' hidden TaskValue field.
        If Not Me.IsRefreshed Then
            TimeEntryService.AddTimeEntry(Me.CurrentUser.UserID, CType(Me.ProjectList.SelectedItem.Value, Integer), CType(TaskValue.Value, Integer), HttpUtility.HtmlEncode(Description.Text), CType(DaysPicker.Date, Date), CType(Hours.Text, Decimal), CInt(tbPercent.Text.Trim))

            ' The entered percentage is also set on the task object that the mapper returns.
            CType(TaskService.Mapper.Find(TaskValue.Value), Task).PercentCompleted = CInt(tbPercent.Text.Trim)
        End If
        ' After adding, the form is cleared and rebound, the range is put in order and moved to
        ' the entry's day, and the filters are applied again so the grid shows the new entry.
        clearEntryFields()
        bindEntryFields()
        btnRefresh_Click(Me, e)
        ScrollToSelectedDay()
        OnFilterValueChanged(TimeEntryGrid)

    End Sub

    Private Sub clearEntryFields()
        Description.Text = String.Empty
        Hours.Text = String.Empty
        tbPercent.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter date literal in month/day/year order, which filter expressions
    ''' expect whatever the culture; for example, the fifth of March becomes #3/5/yyyy# with the
    ''' four-digit year.
    ''' </summary>
    Private Function formatDate(ByVal d As Date) As String
        Return "#" & d.Month.ToString() & "/" & d.Day.ToString() & "/" & d.Year.ToString() & "#"
    End Function

    ''' <summary>
    ''' Strategy that groups a table's rows into time buckets with summed durations; DrawTimeGraph
    ''' picks one by the length of the range.
    ''' </summary>
    Public Interface IDataComposer
        Function ComposeData(ByVal srcTable As DataTable) As SortedList
    End Interface

    Public MustInherit Class DataComposerBase
        Implements IDataComposer
        ''' <summary>
        ''' Iterates DefaultView, so the sort and row filter that the caller set apply. It adds each
        ''' row's Duration to its bucket; for example, two rows on one day with 1.5 and 2 give 3.5.
        ''' SortedList keeps the keys in string order, which the zero-padded year-first keys make
        ''' chronological within a century.
        ''' </summary>
        Public Function ComposeData(ByVal srcTable As DataTable) As SortedList Implements IDataComposer.ComposeData
            Dim result As New SortedList
            For Each dr As DataRowView In srcTable.DefaultView
                If Not result.ContainsKey(getKey(dr)) Then result.Add(getKey(dr), Decimal.Zero)
                With result
                    .Item(getKey(dr)) += Convert.ToDecimal(dr("Duration"))
                End With
            Next
            Return result
        End Function
        Protected MustOverride Function getKey(ByVal dr As DataRowView) As String
    End Class

    Public Class DailyComposer
        Inherits DataComposerBase
        Protected Overrides Function getKey(ByVal dr As DataRowView) As String
            ' The / in a custom format string is the culture's date separator, so the key's
            ' separator depends on the culture.
            Return Convert.ToDateTime(dr("EntryDate")).ToString("yy/MM/dd")
        End Function
    End Class

    Public Class WeeklyComposer
        Inherits DataComposerBase
        Protected Overrides Function getKey(ByVal dr As DataRowView) As String
            Dim entryDate As Date = CType(dr("EntryDate"), Date)
            Dim cur As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Dim cal As System.Globalization.Calendar = cur.Calendar
            ' The week number follows the current culture's week rule and first weekday. January
            ' dates that fall in week 51 or later belong to the previous year's last week, so the
            ' year is decreased; for example, the first of January in week 52 is keyed to the year
            ' before.
            Dim week As Integer = cal.GetWeekOfYear(entryDate, cur.DateTimeFormat.CalendarWeekRule, cur.DateTimeFormat.FirstDayOfWeek)
            Dim year As Integer = entryDate.Year
            If entryDate.Month = 1 AndAlso week > 50 Then year -= 1
            Return (year Mod 100).ToString("00") & "/" & week.ToString("00")
        End Function
    End Class

    Public Class MonthlyComposer
        Inherits DataComposerBase
        Protected Overrides Function getKey(ByVal dr As DataRowView) As String
            ' Groups by two-digit year and month.
            Return Convert.ToDateTime(dr("EntryDate")).ToString("yy/MM")
        End Function
    End Class

    ''' <summary>
    ''' Builds the bar-chart URL and the total hours for the selected range and user from the list
    ''' data. It restores the table's sort and filter afterwards so the grid's view is unaffected.
    ''' </summary>
    Private Sub DrawTimeGraph(ByVal chartData As DataTable)
        Dim sbX As New System.Text.StringBuilder
        Dim sbY As New System.Text.StringBuilder
        ' Makes sure both calendars hold a value, from Storage or the defaults, before the range
        ' is read.
        firstTimeBindPeriod()
        Dim StartDate As Date = Me.StartDate
        Dim EndDate As Date = Me.EndDate
        Dim ts As TimeSpan = EndDate.Subtract(StartDate)
        Dim orig_sort As String
        Dim orig_filter As String
        orig_sort = chartData.DefaultView.Sort
        chartData.DefaultView.Sort = "EntryDate ASC"
        orig_filter = chartData.DefaultView.RowFilter
        ' The range is inclusive at both ends.
        chartData.DefaultView.RowFilter = "EntryDate >= " + formatDate(StartDate) + " AND EntryDate <= " + formatDate(EndDate)
        ' Any user value other than "0" adds an EnteredBy clause to the filter.
        If userList.SelectedValue <> "0" Then
            chartData.DefaultView.RowFilter += " AND EnteredBy=" + userList.SelectedValue
        End If
        ' The absolute day span picks the bucket size: up to 7 days is daily, 8 to 31 is weekly,
        ' and anything longer is monthly. A Monday-to-Sunday range spans 6 days, so it is daily;
        ' 14 days is weekly.
        Dim totalDays As Integer = Abs(ts.Days())
        Dim composer As IDataComposer
        If totalDays <= 7 Then
            composer = New DailyComposer()
            summText.Text = "{HOURLY}&nbsp;{SUMM}"
        ElseIf totalDays > 7 And totalDays <= 31 Then
            composer = New WeeklyComposer()
            summText.Text = "{WEEKLY}&nbsp;{SUMM}"
        ElseIf totalDays > 31 And totalDays < 365 Then
            composer = New MonthlyComposer()
            summText.Text = "{MONTHLY}&nbsp;{SUMM}"
        Else
            composer = New MonthlyComposer()
            summText.Text = "{MONTHLY}&nbsp;{SUMM}"
        End If
        Dim tmpData As SortedList = composer.ComposeData(chartData)
        Dim total As Decimal
        Dim key, value As String
        Dim tmpValue As Decimal
        ' Builds pipe-joined x labels and y values in key order and keeps a running total for the
        ' summary label.
        For Each entry As DictionaryEntry In tmpData
            key = CType(entry.Key, String)
            tmpValue = CDec(entry.Value)
            value = tmpValue.ToString()
            total += Convert.ToDecimal(value)
            sbX.Append(key)
            sbY.Append(value)
            sbX.Append("|")
            sbY.Append("|")
        Next
        ' The summary shows the total with two decimals, for example 3.5 hours as 3.50.
        summValue.Text = total.ToString("F2")
        Dim img_x, img_y As String
        img_x = sbX.ToString()
        img_y = sbY.ToString()
        ' Each value was followed by a pipe, so the trailing pipe is removed.
        If img_x.Length > 0 Then
            img_x = img_x.Substring(0, img_x.Length - 1)
        End If
        If img_y.Length > 0 Then
            img_y = img_y.Substring(0, img_y.Length - 1)
        End If
        ' With no rows in the range, the chart gets a single zero point and the summary shows 0.
        If sbX.Length <> 0 And sbY.Length <> 0 Then
            TimeGraph.Enabled = True
            TimeGraph.Visible = True
            Trace.Write("barchart", String.Format("x-values({0}): {1}", img_x.Split(CChar("|")).Length - 1, img_x))
            Trace.Write("barchart", String.Format("y-values({0}): {1}", img_y.Split(CChar("|")).Length - 1, img_y))
            TimeGraph.ImageUrl = "TimeEntryBarChart.aspx?xValues=" + img_x + "&yValues=" + img_y
        Else
            TimeGraph.ImageUrl = "TimeEntryBarChart.aspx?xValues=0&yValues=0"
            summValue.Text = "0"
        End If
        chartData.DefaultView.Sort = orig_sort
        chartData.DefaultView.RowFilter = orig_filter
    End Sub

    ''' <summary>
    ''' Draws the chart from the table that the base page fetched for the grid.
    ''' </summary>
    Private Sub Page_DataGot(ByVal sender As Object, ByVal e As DataGotEventArgs)
        DrawTimeGraph(e.DataTable)
    End Sub

    ''' <summary>
    ''' Deletion is allowed when the user filter shows the current user's own entries or when the
    ''' user has delete rights; otherwise the command does nothing. An entry that no longer exists
    ''' is ignored.
    ''' </summary>
    Private Sub TimeEntryGrid_OnDelete(ByVal sender As Object, ByVal e As DataGridCommandEventArgs) Handles TimeEntryGrid.DeleteCommand
        Dim id As Integer = Convert.ToInt32(TimeEntryGrid.DataKeys(e.Item.ItemIndex))
        Dim ownEntries As Boolean = Not userList.SelectedItem Is Nothing AndAlso Me.CurrentUser.UserID = userList.SelectedItem.Value
        If Not ownEntries AndAlso Not PermissionService.CanDeleteRight(Me.CurrentUser, ObjectTypeEnum.TimeEntry) Then
            Exit Sub
        End If
        Try
            TimeEntryService.RemoveTimeEntry(id)
        Catch ex As ObjectNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Without the right to create projects, the whole billable column is hidden and every row
    ''' returns False. Otherwise a row's checkbox is shown only when the user's right on that
    ''' entry's project is Edit.
    ''' </summary>
    Private Function processBillableColumn(ByVal entry As ZalteRex.BusinessLogic.Entities.TimeEntry) As Boolean
        If Not PermissionService.CanCreateRight(Me.CurrentUser, ObjectTypeEnum.Project) Then
            TimeEntryGrid.Columns(billableColumnIndex).Visible = False
            Return False
        End If
        Return PermissionService.DemandObjectRight(Me.CurrentUser, ObjectTypeEnum.Project, entry.Project) = SecurityDemandObjectResultEnum.Edit
    End Function


    Private Sub Page_Dispose(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' TaskValue is filled on the client by SetTaskValue, so an empty or whitespace value means no
    ''' task was chosen.
    ''' </summary>
    Private Sub reqTask_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles reqTask.ServerValidate
        If TaskValue Is Nothing Then
            args.IsValid = False
            Return
        End If
        If TaskValue.Value.Trim = "" Then args.IsValid = False
    End Sub

    ''' <summary>
    ''' For each data row, the delete link in the cell at index 8 either gets a confirm prompt or is
    ''' disabled with its click cancelled, using the same ownership and delete-right test as
    ''' TimeEntryGrid_OnDelete. The entry is then loaded to set and show its billable checkbox.
    ''' </summary>
    Private Sub TimeEntryGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles TimeEntryGrid.ItemDataBound
        Dim dgi As DataGridItem = e.Item
        With dgi
            If .ItemType = ListItemType.Item Or .ItemType = ListItemType.AlternatingItem Then

                Dim lb As LinkButton = CType(e.Item.Cells(8).Controls(0), LinkButton)
                If Me.CurrentUser.UserID = userList.SelectedItem.Value Or PermissionService.CanDeleteRight(Me.CurrentUser, ObjectTypeEnum.TimeEntry) Then
                    lb.Attributes.Add("onclick", "return confirm('" + RM.GetResourceString("mes12") + "');")
                Else
                    lb.Enabled = False
                    lb.Attributes.Add("onclick", "return false;")
                End If

                'SET THE BILLABLE CHECKBOX
                Dim eid As Int32 = CType(CType(e.Item.DataItem, System.Data.DataRowView).Item("EntryLogID"), Int32)
                Dim entry As ZalteRex.BusinessLogic.Entities.TimeEntry = CType(TimeEntryService.Mapper.Find(eid), ZalteRex.BusinessLogic.Entities.TimeEntry)
                'if user can modify project for entry , enable checkbox with property billable state
                CType(dgi.FindControl(billableColumnCheckbox), CheckBox).Checked = entry.Billable
                CType(dgi.FindControl(billableColumnCheckbox), CheckBox).Visible = processBillableColumn(entry)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes every data row's checkbox state back, changed or not, saving the other fields from
    ''' the loaded entity unchanged.
    ''' </summary>
    Private Sub UpdateBillableBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateBillableBtn.Click

        For Each dgi As DataGridItem In TimeEntryGrid.Items
            If dgi.ItemType = ListItemType.Item Or dgi.ItemType = ListItemType.AlternatingItem Then
                Dim cb As CheckBox = CType(dgi.FindControl(billableColumnCheckbox), CheckBox)
                Dim entryKey As Integer = Convert.ToInt32(TimeEntryGrid.DataKeys(dgi.ItemIndex))
                Dim entity As ZalteRex.BusinessLogic.Entities.TimeEntry = CType(TimeEntryService.Mapper.Find(entryKey), ZalteRex.BusinessLogic.Entities.TimeEntry)
                entity.Billable = cb.Checked
                TimeEntryService.UpdateTimeEntry(entity.EntryLogID, entity.ProjectID, entity.TaskID, entity.Description, entity.EntryDate, entity.Duration, entity.Billable)
            End If
        Next
    End Sub

End Class
