Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.StorageProxy
Imports System.Web

Partial Public Class TEDetails
    Inherits ObjectCardPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.entryRec = New ZalteRex.Common.TimeEntrySchema
        CType(Me.entryRec, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'entryRec
        '
        Me.entryRec.DataSetName = "TimeEntrySchema"
        Me.entryRec.Locale = New System.Globalization.CultureInfo("en-US")
        CType(Me.entryRec, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Shows and edits a single time entry, chosen by the "id" request value. Page_Load calls
    ''' Create, which loads the entity that CurrentTimeEntry casts. On the first request, Bind
    ''' renames the base page's tables and merges them into the typed entryRec dataset, which then
    ''' replaces objectCard. ObjectCardCommandCreated supplies the queries for the project, task and
    ''' user lists, each limited to the entry's user. Changing the project refreshes the task rows
    ''' through AfterReferenceUpdate, and the menu buttons save, delete or navigate back.
    ''' </summary>
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ' ****************************************************************************************
    ' ** 
    ' **  PROPERTIES
    ' **
    ' ****************************************************************************************

    Protected ReadOnly Property CurrentTimeEntry() As BusinessLogic.Entities.TimeEntry
        Get
            ' Entity is held by the base page, and this cast assumes Create was given the time
            ' entry mapper, as Page_Load does.
            Return CType(Entity, BusinessLogic.Entities.TimeEntry)
        End Get
    End Property

    ' ****************************************************************************************
    ' **
    ' **  METHODS  
    ' **
    ' ******************************************************************************************
    Private Function fillTimeEntry() As DataSet
        Dim ds As DataSet = Storage.ExecuteCommand("TextCommand", New Object() {"SELECT * FROM TT_Users WHERE EntryLogID = ?", New Object() {Me.objectId}})
        ds.Tables(0).TableName = "EntryLogRecord"

        Dim dt1 As DataTable = ProjectService.RequestList(CurrentTimeEntry.EnteredBy)
        Dim dt2 As DataTable = CType(Storage.ExecuteCommand("TextCommand", _
                      New Object() {"SELECT ts.TaskID, ts.Title FROM TT_Tasks AS ts INNER JOIN TT_TaskAssignee AS ta ON ta.TaskID = ts.TaskID WHERE ts.ProjectID = ? AND ta.UserID = ?", _
                         New Object() {CurrentTimeEntry.ProjectID, CurrentTimeEntry.UserID}}), DataSet).Tables(0)
        dt2.TableName = "TT_Tasks"

        entryRec.Merge(dt1)
        entryRec.Merge(dt2)
        entryRec.Merge(ds.Tables(0), True, MissingSchemaAction.AddWithKey)

        objectCard = entryRec
    End Function


    ' ****************************************************************************************
    ' ** 
    ' **  EVENTS  
    ' **
    ' ******************************************************************************************

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without an id, no entity is created and nothing is bound.
        If Request("id") Is Nothing Then Exit Sub

        ' CInt throws on a non-numeric id. This runs on every request, postbacks included, before
        ' the control event handlers that read CurrentTimeEntry.
        Create(CInt(Me.Request("id")), TimeEntryService.Mapper)

        topButtons.PrevHL.Visible = False
        topButtons.NextHL.Visible = False
        bottomButtons.PrevHL.Visible = False
        bottomButtons.NextHL.Visible = False
        ' Binding only on the first request keeps posted-back selections from being overwritten by
        ' the stored entity values.
        If Not IsPostBack Then
            Bind()
            DataBind()
        End If
    End Sub

    Public Overrides Sub Bind()
        MyBase.Bind()
        ' This assumes the base Bind leaves at least four tables in the order entry, projects,
        ' tasks, users. The names must match the typed schema tables, because Merge pairs tables
        ' by name and would otherwise add new tables.
        objectCard.Tables(0).TableName = "TT_EntryLog"
        objectCard.Tables(1).TableName = "TT_Projects"
        objectCard.Tables(2).TableName = "TT_Tasks"
        objectCard.Tables(3).TableName = "TT_Users"

        ' After this, objectCard and entryRec are the same object, so later reference refreshes
        ' and TT_Tasks lookups work on one dataset.
        entryRec.Merge(objectCard)
        objectCard = entryRec

        If Not IsPostBack Then
            ProjectList.SelectedValue = CurrentTimeEntry.ProjectID
            TaskList.SelectedValue = CurrentTimeEntry.TaskID
            With entryRec
                ' The task query returns only tasks assigned to the entry's user. If the entry's
                ' task is not among them, a row is added so the selected value exists when
                ' DataBind runs after Bind. For example, an entry with TaskID 42 that is no longer
                ' assigned gets a row with its own title and TaskID 42.
                If .TT_Tasks.FindByTaskID(CurrentTimeEntry.TaskID) Is Nothing Then
                    Dim row As TimeEntrySchema.TT_TasksRow = .TT_Tasks.AddTT_TasksRow(entryRec.TT_Projects.FindByProjectID(CurrentTimeEntry.ProjectID), CurrentTimeEntry.Task.Title)
                    ' TaskID is set after the row is added, because the generated add method takes
                    ' only the parent project row and the title.
                    row.TaskID = CurrentTimeEntry.TaskID
                End If
            End With
        End If
    End Sub


    Private Sub ProjectList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProjectList.SelectedIndexChanged
        ' On postback, the TaskID command below reads ProjectList.SelectedValue, so the tasks
        ' follow the newly chosen project.
        RefreshReferenceList("TaskID", "TT_Tasks")
        TaskList.DataBind()
    End Sub

    Private Sub TEDetails_ObjectCardCommandCreated(ByVal sender As Object, ByVal e As Solvetix.Core.Mapping.ObjectCardCommandCreatedEventArgs) Handles Me.ObjectCardCommandCreated
        Select Case e.Source.FieldName
            Case "TaskID"
                ' The parameters fill the ? placeholders in order: project first, then user.
                e.CommandText = "SELECT ts.ProjectID, ts.TaskID, ts.Title FROM TT_Tasks AS ts INNER JOIN TT_TaskAssignee AS ta ON ta.TaskID = ts.TaskID WHERE ts.ProjectID = ? AND ta.UserID = ?"

                ' On postback, the project dropdown may differ from the saved entity, so it takes
                ' precedence.
                If IsPostBack Then
                    e.Parameters = New Object() {ProjectList.SelectedValue, CurrentTimeEntry.UserID}
                Else
                    e.Parameters = New Object() {CurrentTimeEntry.ProjectID, CurrentTimeEntry.UserID}
                End If
            Case "UserID"
                e.CommandText = "SELECT UserID, DisplayName FROM TT_Users WHERE UserID = ?"
                e.Parameters = New Object() {CurrentTimeEntry.UserID}

            Case "ProjectID"
                ' Lists only projects in which at least one task is assigned to the entry's user.
                e.CommandText = "SELECT p.ProjectID, p.Name FROM TT_Projects p WHERE Exists( " & _
                                "SELECT * " & _
                                "FROM vwTaskAssignee_Lite t " & _
                                "WHERE t.ProjectID = p.ProjectID " & _
                                        "AND t.AssignedToId = ?)"
                e.Parameters = New Object() {CurrentTimeEntry.UserID}

        End Select
    End Sub

    Private Sub TEDetails_AfterReferenceUpdate(ByVal sender As Object, ByVal e As ZalteRex.Common.ReferenceUpdateEventArgs) Handles Me.AfterReferenceUpdate
        ' Lowercasing makes the table name match case-insensitive.
        Select Case e.DataTable.TableName.ToLower
            Case "tt_tasks"
                ' Constraints are off while rows are cleared and merged. Turning them back on
                ' revalidates the data and throws if the merged rows break a constraint.
                entryRec.EnforceConstraints = False
                entryRec.TT_Tasks.Clear()
                entryRec.Merge(e.DataTable)
                entryRec.EnforceConstraints = True
        End Select
    End Sub

    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        topButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
        bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False

        ' Clicking Delete runs a browser confirm, and a false return cancels the postback.
        topButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('{REMOVE_TE}');")
        bottomButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('{REMOVE_TE}');")
    End Sub

    Private Sub buttons_ButtonClicked(ByVal sender As Object, ByVal e As ObjectCardMenu.ButtonClickedEventArgs) Handles topButtons.ButtonClicked, bottomButtons.ButtonClicked
        ' The first Select performs the action and the second navigates. SaveAndClose saves and
        ' goes back, Apply saves and stays, and Cancel only goes back.
        Select Case e.Button
            Case ObjectCardMenu.ButtonType.Apply, ObjectCardMenu.ButtonType.SaveAndClose
                SaveObject()
            Case ObjectCardMenu.ButtonType.Delete
                DeleteObject()
        End Select

        Select Case e.Button
            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.Delete, ObjectCardMenu.ButtonType.Cancel
                GoBack()
        End Select
    End Sub

    Protected Overrides Sub SaveObject()
        With CurrentTimeEntry
            .TaskID = CInt(TaskList.SelectedValue)
            .ProjectID = CInt(ProjectList.SelectedValue)
            ' CategoryID is not chosen on the form; it is copied from the entry's Task.
            .CategoryID = .Task.CategoryID
            ' The description is HTML-encoded before it is stored.
            .Description = HttpUtility.HtmlEncode(Me.Description.Text)
            ' Decimal.Parse throws on empty or non-numeric text, so MyBase.SaveObject is not
            ' reached.
            .Duration = [Decimal].Parse(Me.Duration.Text)
            .EntryDate = DateTime.Parse(EntryDate.Date)
        End With
        MyBase.SaveObject()
    End Sub
End Class
