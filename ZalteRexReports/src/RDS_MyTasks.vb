' Report data sources for a personal task dashboard. RDS_MyTasks builds on the project task source
' with a StatusName not-equals parameter, reshapes its columns, and filters out rows flagged
' TreatAsCompleted. The due, delayed and overbudget variants build on RDS_MyTasks: each calls the
' base FillFieldDescriptions and GetDataInt first, then adds or hides columns and adjusts the
' rows. The open bug and open request sources stand alone on ReportDataSourceCommand, naming a
' stored procedure and their own parameter list. Each row filter here is set on the table's
' DefaultView, so it shapes what is read through that view, not the Rows collection.
Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Entities

Public Class RDS_MyTasks
  Inherits RDS_ProjectTasks

  ''' <summary>
  ''' Keeps the inherited parameters and adds StatusName with the NotEquals operation; its value is
  ''' assigned in FillFieldDescriptions.
  ''' </summary>
  Protected Overrides Sub FillParameters()
    MyBase.FillParameters()
    Me.AddParam("StatusName", RDSParameter.OperationType.NotEquals)
  End Sub

  Protected Overrides Sub FillFieldDescriptions()
    MyBase.FillFieldDescriptions()

    ' TreatAsCompleted is the column that every row filter in this file tests.
    AddField("AssignedTo", -1)
    AddField("TreatAsCompleted", -1)

    FieldDescs("CategoryName").Width = -1
    FieldDescs("TaskID").Width = -1
    FieldDescs("CategoryName").Width = -1
    FieldDescs("TaskType").Width = -1
    FieldDescs("EstDuration").Width = -1
    FieldDescs("EstCompletionDate").Width = -1
    With FieldDescs("TimeOnTask")
      .Width = -1
      .GroupFormatted = False
    End With
    FieldDescs("TaskTitle").DisplayName = "Summary"
    FieldDescs("StatusName").Width = 5
    ' Gives the StatusName parameter, registered with NotEquals in FillParameters, the value
    ' Completed.
    Me("StatusName") = "Completed"

    ' Make the task title clickable
    FieldDescs("TaskTitle") = New HyperLinkColumnDescription("TaskTitle", "Summary")
    FieldDescs("TaskTitle").GroupFormatted = True
    ' The hyperlink description replaces the plain TaskTitle description, so the DisplayName
    ' assigned above is superseded by the one passed to the constructor. TaskID fills the {0}
    ' placeholder in the URL, so TaskID 42 gives TaskDetails.aspx?id=42, while TaskTitle supplies
    ' the link text.
    With CType(FieldDescs("TaskTitle"), HyperLinkColumnDescription)
      .Width = 20
      .NavigateURLField = "TaskID"
      .NavigateURLFormat = "TaskDetails.aspx?id={0}"
      .TextField = "TaskTitle"
      .GroupFormatted = True
    End With
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    With MyBase.GetDataInt()
      ' Rows with TreatAsCompleted equal to 1 drop out of the DefaultView. The returned table is
      ' that view's underlying table, so its Rows still holds every row, and subclasses that loop
      ' over Rows also visit the excluded ones.
      .DefaultView.RowFilter = "(TreatAsCompleted <> 1)"
      Return .DefaultView.Table
    End With
  End Function
End Class

''' <summary>
''' Adds a DaysLeft column headed Due On and hides the raw completion date and task type.
''' </summary>
Public Class RDS_MyTasks_TasksDue
  Inherits RDS_MyTasks

  Protected Overrides Sub FillFieldDescriptions()
    MyBase.FillFieldDescriptions()

    AddField("DaysLeft", 0)
    With FieldDescs("DaysLeft")
      .GroupFormatted = True
      .Width = 8
    End With
    FieldDescs("DaysLeft").DisplayName = "Due On"

    FieldDescs("EstCompletionDate").Visible = False
    FieldDescs("TaskType").Visible = False

    NoDataMessage = "There are no tasks for this week"
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    With MyBase.GetDataInt()

      .Columns.Add("DaysLeft")
      Dim r As DataRow
      Dim d As DateTime
      ' Visits every row, including those hidden by the base row filter. The CType to DateTime
      ' requires EstCompletionDate to be a date in each row; DBNull there would throw.
      For Each r In .Rows
        d = CType(r("EstCompletionDate"), DateTime)
        ' Stores the DayOfWeek of the estimated completion date, not a count of days, which
        ' matches the Due On heading.
        r("DaysLeft") = d.DayOfWeek
      Next
      Return .DefaultView.Table
    End With
  End Function
End Class

Public Class RDS_MyTasks_Delayed
  Inherits RDS_MyTasks

  Protected Overrides Sub FillFieldDescriptions()
    MyBase.FillFieldDescriptions()

    AddField("DaysLeft", 0)
    With FieldDescs("DaysLeft")
      .GroupFormatted = True
      .Width = 8
    End With
    FieldDescs("DaysLeft").DisplayName = "Delayed For"

    ' DueDate is set to today and a Status parameter with NotEquals is registered during the field
    ' description step; the Status value is assigned at the start of GetDataInt.
    Me("DueDate") = Date.Today
    AddParam("Status", RDSParameter.OperationType.NotEquals)

    FieldDescs("EstCompletionDate").Visible = False
    FieldDescs("TaskType").Visible = False

    NoDataMessage = "No tasks are delayed"
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    ' Assigned before MyBase.GetDataInt so that the value is in place when the base call fetches
    ' the data.
    Me("Status") = Task.TaskStatusEnum.Late

    With MyBase.GetDataInt()
      .Columns.Add("DaysLeft")
      Dim r As DataRow

      Dim d As DateTime
      Dim days As Integer
      Dim ts As TimeSpan
      For Each r In .Rows
        d = CType(r("EstCompletionDate"), DateTime)
        ' Time elapsed from the estimated completion date to now; ts.Days keeps only whole days
        ' and truncates toward zero. For example, a task due 3 days 20 hours ago shows "3 day(s)",
        ' and one due 1.5 days ahead shows "-1 day(s)".
        ts = Now.Subtract(d)
        days = ts.Days
        r("DaysLeft") = days.ToString & " day(s)"
      Next
      Return .DefaultView.Table
    End With
  End Function
End Class

Public Class RDS_MyTasks_Overbudget
  Inherits RDS_MyTasks

  Protected Overrides Sub FillFieldDescriptions()
    MyBase.FillFieldDescriptions()

    FieldDescs("EstDuration").Width = 10
    FieldDescs("TimeOnTask").Width = 10
    ' Unlike the Delayed source, which uses today, this source passes the largest possible date as
    ' DueDate.
    Me("DueDate") = Date.MaxValue
    FieldDescs("TaskType").Visible = False
    NoDataMessage = "No tasks have overgrown their budget"
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    ' ProjectID may hold an array of IDs. Only a single nonzero ID sets the ProjectTitle width to
    ' -1, and the IsArray test also keeps the comparison with 0 from running on an array.
    If Not Me("ProjectID").GetType.IsArray Then
      If Me("ProjectID") <> 0 Then
        FieldDescByName("ProjectTitle").Width = -1
      End If
    End If
    With MyBase.GetDataInt()
      ' Replaces the inherited filter, which is why TreatAsCompleted is tested again. For example,
      ' an estimate of 8 with 10 spent is kept, 8 with 8 spent is not, and an estimate of 0 with 5
      ' spent is dropped by EstDuration > 0.
      .DefaultView.RowFilter = "TimeOnTask > EstDuration AND TreatAsCompleted <> 1 AND EstDuration > 0"
      Return .DefaultView.Table
    End With
  End Function
End Class

''' <summary>
''' Reads open bugs through the sp_GetBugsForDashBoard command instead of the task source, and links
''' each summary to the task details page.
''' </summary>
Public Class RDS_MyTasks_OpenBugs
  Inherits ReportDataSourceCommand

  Protected Overrides Sub FillFieldDescriptions()
    ' project, bug id, description, date, type, priority, status
    AddField("ProjectTitle", 10).GroupFormatted = True
    AddField("TaskID", 5).GroupFormatted = True
    AddField("Summary", 35).GroupFormatted = True
    With AddField("DateOpened", 12)
      .FormatString = "{0:d}"
      .GroupFormatted = True
    End With

    AddField("TypeName", 10).GroupFormatted = True
    AddField("PriorityName", 13).GroupFormatted = True
    AddField("StatusName", 5).GroupFormatted = True
    AddField("AssignedToUser", 10)
    AddField("TreatAsCompleted", -1)


    ' TaskID stays as a field because the Summary link reads it, but it is hidden, along with type
    ' and priority.
    FieldDescByName("TaskID").Visible = False
    FieldDescByName("TypeName").Visible = False
    FieldDescByName("PriorityName").Visible = False



    ' Make the Summary column clickable
    FieldDescs("Summary") = New HyperLinkColumnDescription("Summary", "Summary", RDSFieldDescription.AggregationTypeEnum.None, RDSFieldDescription.FieldTypeEnum.Data, Nothing, 35)
    ' Replaces the Summary description added above; the URL takes TaskID, so TaskID 7 gives
    ' TaskDetails.aspx?id=7.
    With CType(FieldDescs("Summary"), HyperLinkColumnDescription)
      .NavigateURLField = "TaskID"
      .NavigateURLFormat = "TaskDetails.aspx?id={0}"
      .TextField = "Summary"
      .GroupFormatted = True
    End With

    NoDataMessage = "There are no open bugs"
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    With MyBase.GetDataInt()
      .DefaultView.RowFilter = "(TreatAsCompleted <> 1)"
      Return .DefaultView.Table
    End With
  End Function

  ''' <summary>
  ''' The base is not called, so these five named parameters are the whole parameter list for the
  ''' command.
  ''' </summary>
  Protected Overrides Sub FillParameters()
    _params.Add(New RDSParameter("RepType"))
    _params.Add(New RDSParameter("ProjID"))
    _params.Add(New RDSParameter("UserID"))
    _params.Add(New RDSParameter("projects"))
    _params.Add(New RDSParameter("bugsIDS"))
  End Sub

  Protected Overrides Function GetCommandName() As String
    Return "sp_GetBugsForDashBoard"
  End Function
End Class

''' <summary>
''' Built like the open bugs source, but reads sp_GetReqsForDashBoard, shows entry and status change
''' dates, and takes reqIDS instead of bugsIDS.
''' </summary>
Public Class RDS_MyTasks_OpenRequests
  Inherits ReportDataSourceCommand

  Protected Overrides Sub FillFieldDescriptions()
    AddField("TreatAsCompleted", -1)
    AddField("ProjectTitle", 10).GroupFormatted = True
    AddField("TaskID", 5).GroupFormatted = True
    AddField("Summary", 35).GroupFormatted = True
    With AddField("DateEntered", 12)
      .FormatString = "{0:d}"
      .GroupFormatted = True
    End With
    With AddField("StatusChangeDate", 15)
      .FormatString = "{0:d}"
      .GroupFormatted = True
    End With
    AddField("StatusName", 5).GroupFormatted = True
    AddField("AssignedTo", 10)
    FieldDescByName("TaskID").Visible = False
    ' StatusChangeDate is formatted but hidden; TaskID is hidden but kept for the Summary link.
    FieldDescByName("StatusChangeDate").Visible = False

    ' Make the Summary column clickable
    FieldDescs("Summary") = New HyperLinkColumnDescription("Summary", "Summary", RDSFieldDescription.AggregationTypeEnum.None, RDSFieldDescription.FieldTypeEnum.Data, Nothing, 35)
    With CType(FieldDescs("Summary"), HyperLinkColumnDescription)
      .NavigateURLField = "TaskID"
      .NavigateURLFormat = "TaskDetails.aspx?id={0}"
      .TextField = "Summary"
      .GroupFormatted = True
    End With

    NoDataMessage = "There are no open requests"
  End Sub

  Protected Overrides Function GetDataInt() As System.Data.DataTable
    With MyBase.GetDataInt()
      .DefaultView.RowFilter = "(TreatAsCompleted <> 1)"
      Return .DefaultView.Table
    End With
  End Function

  Protected Overrides Sub FillParameters()
    _params.Add(New RDSParameter("RepType"))
    _params.Add(New RDSParameter("ProjID"))
    _params.Add(New RDSParameter("UserID"))
    _params.Add(New RDSParameter("projects"))
    _params.Add(New RDSParameter("reqIDS"))
  End Sub

  Protected Overrides Function GetCommandName() As String
    Return "sp_GetReqsForDashBoard"
  End Function
End Class
