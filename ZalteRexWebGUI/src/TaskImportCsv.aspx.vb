' Imports tasks from an uploaded semicolon-separated text file into a project the user picks, in
' two postbacks. Page_Load fills the project list on the first request and shows either the file
' step or the mapping step. submitCSV_Click stores every uploaded line in session under "fLines",
' builds column choices from the first line and lists the fixed task fields to map.
' acceptCollumns_Click reads the chosen column for each field, parses the stored lines with
' CsvParser and has AddTasks create the task tree under the project found in the session "prjlist"
' table, which BindProjects filled earlier.
Imports System.Collections
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities
Imports SharedControls

Imports System.IO
Imports System.Text

Public Class TaskImportCsv
    Inherits LocalizedPage

    Protected statusOpenID As Integer = 1
    ''' <summary>
    ''' Replaced in acceptCollumns_Click by the selected project's first category, which every
    ''' imported task then gets.
    ''' </summary>
    Protected defaultCategoryID As Integer = 1
    Protected selectedMembers As Hashtable
    ''' <summary>
    ''' AddTasks passes this value as Me.priority, because its own local named priority is set to 0
    ''' and would otherwise hide it.
    ''' </summary>
    Protected priority As Integer = 3

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private ProjectID As Integer
    Private caughtEx As Exception
    Dim parser As New ZalteRex.BusinessLogic.Operations.CsvParser
    Private fLines As Hashtable
    Protected csvCollumns As ArrayList
    ''' <summary>
    ''' Pairs a display text with a zero-based position; the entry with index -1 and empty text
    ''' stands for "no column".
    ''' </summary>
    Protected Class cDataItem
        Public _value As String
        Public _index As Integer
        Public ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property
        Public ReadOnly Property Index() As Integer
            Get
                Return _index
            End Get
        End Property
    End Class
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        csvCollumns = New ArrayList
        ' Month letters end up as exactly two lowercase letters, e.g. "M/d/yyyy" becomes
        ' "m/d/yyyy", stays, then "mm/d/yyyy"; "MM/dd/yyyy" goes "mm/dd/yyyy", "m/dd/yyyy", then
        ' "mm/dd/yyyy".
        lblDateTimeFormat.Text = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Replace("M", "m").Replace("mm", "m").Replace("m", "mm")
        BindProjects()


        ' BindProjects adds items only on the first request, so this sends away users who may
        ' create tasks in no project.
        If ddlProjects.Items.Count < 1 Then

            Response.Redirect("AccessDenied.aspx")
        End If


        ' The mapping step is shown only on a postback that carries a named file; otherwise the
        ' file picker and skip option are shown.
        If IsPostBack = True And _
           IsNothing(AttachedCSV.PostedFile) = False AndAlso AttachedCSV.PostedFile.FileName <> "" Then
            userMappingTable.Visible = True
            ddlProjects.Visible = True
            lProj.Visible = True
            dgCollumns.Visible = True
            acceptCollumns.Visible = True
            fileSelectTable.Visible = False
            cbSkipFirstLine.Visible = False
        Else
            userMappingTable.Visible = False
            ddlProjects.Visible = False
            lProj.Visible = False
            userMappingTable.Visible = False
            fileSelectTable.Visible = True
            cbSkipFirstLine.Visible = True


        End If

    End Sub

    Private Sub submitCSV_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles submitCSV.Click

        ErrorFile.Text = ""
        If AttachedCSV.PostedFile.FileName = "" Then
            ErrorFile.Text = "Please select file.<BR>"
        Else
            ' Each line is stored under its zero-based line number, so key 0 is always the first
            ' line.
            Dim tmpSR As StreamReader = New StreamReader(AttachedCSV.PostedFile.InputStream)
            Dim i As Integer
            Dim buffer As String
            Dim item As cDataItem
            buffer = tmpSR.ReadLine
            i = 0
            fLines = New Hashtable
            While Not buffer Is Nothing
                fLines.Item(i) = buffer
                i = i + 1
                buffer = tmpSR.ReadLine
            End While
            ' acceptCollumns_Click reads the lines back from here on the next postback.
            Session("fLines") = fLines
            item = New cDataItem
            ' Leading empty choice with index -1, so a field can be left unmapped.
            item._index = -1
            item._value = ""
            csvCollumns.Add(item)
            If i > 0 Then
                Dim s As String
                Dim firstLine() As String
                ' The first line always supplies the column choices, even when it is then dropped
                ' as a header; e.g. "Name;Start;End" gives choices 0 "Name", 1 "Start", 2 "End".
                firstLine = parser.Split(fLines.Item(0), ";")
                If cbSkipFirstLine.Checked = True Then
                    fLines.Remove(0)
                End If
                i = 0
                For Each s In firstLine
                    item = New cDataItem
                    item._index = i
                    item._value = s
                    csvCollumns.Add(item)
                    i += 1
                Next

                i = 0
                Dim collumnName() As String
                Dim tmpinl As New ArrayList
                ' One grid row per task field, numbered 0 to 7; acceptCollumns_Click keys the
                ' mapping by the text in each row's first cell.
                collumnName = New String() {"Name", "Description", "Id", "ParentId", "Duration", "Created", "Start on", "End on"}
                For Each s In collumnName
                    item = New cDataItem
                    item._value = s
                    item._index = i
                    tmpinl.Add(item)
                    i += 1
                Next
                dgCollumns.DataSource = tmpinl
                dgCollumns.DataBind()
                submitCSV.Visible = False
                AttachedCSV.Visible = False
                lSelFile.Visible = False
                ErrorFile.Text = ""
            Else
                ' Reached when the stream gave no line at all, so i stayed 0.
                ErrorFile.Text = "Empty file, please select another file"
            End If
        End If
    End Sub

    Private Sub BindProjects()


        If Not IsPostBack Then

            Dim ProjectsCol As ProjectCollection
            Dim firstProj As New Project

            ' Only users whose list right is All get any projects; everyone else gets an empty
            ' list and is redirected by Page_Load.
            If (PermissionService.DemandListRight(CurrentUser, ObjectTypeEnum.Project) = SecurityDemandListResultEnum.All) Then

                ProjectsCol = ProjectService.Mapper.GetProjects(CurrentUser.UserOptions.ShowCompletedPjs)
            Else
                ProjectsCol = New ProjectCollection
            End If

            ddlProjects.Items.Clear()
            If (CurrentUser.UserOptions.ShowCompletedPjs = False) Then
                ProjectsCol = ProjectsCol.ExcludeCompleted
            End If

            Dim ListOfProj As New Hashtable

            For Each firstProj In ProjectsCol
                If (PermissionService.ProjectCanCreateRight(CurrentUser, ObjectTypeEnum.Task, firstProj) = True) Then
                    ddlProjects.Items.Add(New ListItem(firstProj.Name, CStr(firstProj.ProjectID)))
                    ' Keyed by the ID as text so acceptCollumns_Click can look the project up by
                    ' the dropdown's SelectedValue.
                    ListOfProj(firstProj.ProjectID.ToString) = firstProj
                End If
            Next

            Session("prjlist") = ListOfProj
        End If

    End Sub

    Private Sub acceptCollumns_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles acceptCollumns.Click

        Dim ActualCollumns As New Hashtable
        Dim item As DataGridItem
        For Each item In dgCollumns.Items
            ' Maps each task field name to the value chosen in that row's column dropdown.
            ActualCollumns(item.Cells(0).Text) = CType(item.FindControl("ddlCollumn"), DropDownList).SelectedValue
        Next

        fLines = CType(Session("fLines"), Hashtable)
        Dim importedProject As ImportProject = parser.ParseFile(fLines.Values, ActualCollumns)

        Dim TasksList As New ArrayList

        Dim ListOfProj As Hashtable = CType(Session("prjlist"), Hashtable)

        Dim proj As Project = ListOfProj.Item(ddlProjects.SelectedValue)

        ProjectID = proj.ProjectID
        defaultCategoryID = proj.Categories.Item(0).CategoryID
        ' Parent ID 0 makes the top-level imported tasks root tasks of the project.
        AddTasks(importedProject.Tasks, 0, TasksList)

        If TasksList.Count > 0 Then
            ' With more than one task, all created IDs are handed on in session under
            ' "TaskIDStoCopy"; a single task needs no helper.
            If TasksList.Count > 1 Then
                Dim copyHelper As New CopyTasksHelper
                copyHelper.TaskIDS.AddRange(TasksList)
                copyHelper.NeedToRedirect = False
                Session("TaskIDStoCopy") = copyHelper
            End If

            ' The first ID in the list is the first top-level task created.
            Response.Redirect("TaskDetails.aspx?id=" + TasksList.Item(0))
        End If

    End Sub

    ''' <summary>
    ''' Depth-first: each task's ID is added before its subtasks are created, so a parent always
    ''' comes before its children in IdList. Every task is assigned to the current user with
    ''' progress 1; when AddNewTask returns Nothing, that task's subtasks are skipped.
    ''' </summary>
    Private Sub AddTasks(ByRef NewTasks As Hashtable, ByVal ParentID As Integer, ByRef IdList As ArrayList)
        Dim mTask As Task
        Dim priority As Integer
        Dim item As ImportTask
        For Each item In NewTasks.Values
            Dim assignedUsers(0) As Integer
            assignedUsers(0) = CurrentUser.UserID
            priority = 0
            Dim _pctgress As Integer = 1
            Dim attachments As New AttachmentCollection
            Dim name, Description As String
            Description = item.Description
            name = ToSafeWebString(item.name)
            ' Titles are measured after escaping; a longer one keeps its full escaped text at the
            ' start of the description.
            If name.Length > 100 Then
                Description = "Original task title: &lt;" + ToSafeWebString(item.name) + "&gt;" + Description
                If name.Length > 100 Then
                    ' Searches back from index 99; an "&" past index 94 may begin an entity of up
                    ' to five characters, so the cut falls before it. E.g. with "&amp;" at index
                    ' 97 the title keeps 97 characters; with no "&" after index 94 it keeps 100.
                    Dim andIndex As Integer = name.LastIndexOf("&", 99)
                    If andIndex > 94 Then
                        name = name.Substring(0, andIndex)
                    Else
                        name = name.Substring(0, 100)
                    End If
                End If
            End If
            ' A task without a description uses its title, after any shortening.
            If Description = "" Then
                Description = name
            End If
            mTask = TaskService.AddNewTask(CurrentUser, Description, name, item.EndDate, item.Duration, ProjectID, ParentID, _pctgress, defaultCategoryID, assignedUsers, attachments, False, Task.BillingTypeEnum.None, 0, item.StartDate, 0, Me.priority, False, caughtEx, Task.TaskTypeEnum.Task)
            If Not mTask Is Nothing Then
                IdList.Add(mTask.TaskID.ToString)
                AddTasks(item.Tasks, mTask.TaskID, IdList)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Only "&amp;", "&lt;" and "&gt;" are escaped; quotes pass through unchanged.
    ''' </summary>
    Public Function ToSafeWebString(ByVal UnSafeStr As String) As String
        Dim mStrB As New StringBuilder
        mStrB.Append(UnSafeStr)
        ' "&" must be replaced first, or the "&" in the "&lt;" and "&gt;" added later would
        ' turn into "&amp;lt;". For example, "<a>" becomes "&lt;a&gt;".
        mStrB.Replace("&", "&amp;")
        mStrB.Replace("<", "&lt;")
        mStrB.Replace(">", "&gt;")
        Return mStrB.ToString
    End Function

End Class
