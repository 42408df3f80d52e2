' Reads, counts and deletes message-board rows in TT_MessageBoard, one SQLDataCommand subclass per
' operation. Each class passes its command name to the base constructor and does its work in an
' OnExecute handler, which unpacks Params as an Object() and hands the provider's result to
' SetOutput. The two list commands build a UNION ALL of up to three SELECTs, one per task type 1,
' 2 and 3. For each type the caller chooses either every message or only messages on tasks tied to
' the user. When no type is chosen, nothing runs.
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

''' <summary>
''' Lists the messages of one parent object: Params(0) binds to ParentID, and ParentType is fixed at
''' 1.
''' </summary>
Public Class sp_ReadObjectBoardMessages

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_ReadObjectBoardMessages")
    End Sub

    Private Sub ReadMsgs() Handles MyBase.OnExecute
        Dim Query As String = "SELECT * FROM TT_MessageBoard WHERE ParentID=? AND ParentType=1"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

'''	<summary>
'''	Retrieves a project messages list
'''	<b>Params:</b>
''' <i>0</i> [Date]: messages posted before this date are ignored.
''' <i>1</i> [Date]: messages posted after this date are ignored.
''' <i>2</i> [Object()]: the array of projects.
''' <i>3</i>, <i>4</i> [Boolean]: all messages of task type 1, or only those of tasks assigned to or created by the user.
''' <i>5</i>, <i>6</i> [Boolean]: the same for task type 2.
''' <i>7</i>, <i>8</i> [Boolean]: the same for task type 3.
''' <i>9</i> [Integer]: current UserID
'''	</summary>
Public Class sp_GetRecentMessages

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetRecentMessages")
    End Sub

    ''' <summary>
    ''' Params(0) and (1) bound PostDate inclusively, (2) holds the project list for the IN clause,
    ''' and (9) is the user. Flags (3)/(4), (5)/(6) and (7)/(8) pick the form of the SELECT for task
    ''' types 1, 2 and 3. In each pair the first flag gives every message of that type, and the
    ''' second gives only messages on tasks the user is assigned to or created.
    ''' </summary>
    Private Sub GetMessages() Handles MyBase.OnExecute
        Dim Query As String = ""
        Dim dt1 As Date
        dt1 = CDate(CType(Params, Object())(0))
        Dim dt2 As Date
        dt2 = CDate(CType(Params, Object())(1))
        Dim prjs As Object()
        prjs = CType(CType(Params, Object())(2), Object())
        Dim onlyProject As Boolean
        onlyProject = CType(CType(Params, Object())(3), Boolean)
        Dim onlyPMProjects As Boolean
        onlyPMProjects = CType(CType(Params, Object())(4), Boolean)
        Dim onlyPMMilestones As Boolean
        onlyPMMilestones = CType(CType(Params, Object())(5), Boolean)
        Dim onlySupMilestones As Boolean
        onlySupMilestones = CType(CType(Params, Object())(6), Boolean)
        Dim onlyM As Boolean
        onlyM = CType(CType(Params, Object())(7), Boolean)
        Dim onlySupTasks As Boolean
        onlySupTasks = CType(CType(Params, Object())(8), Boolean)
        Dim userID As Integer = CInt(CType(Params, Object())(9))

        ' pars starts empty, with UBound -1. Each chosen branch grows it by three and stores dt1,
        ' dt2 and prjs in the order of the three placeholders it adds, so values stay aligned with
        ' the query text.
        Dim pars(-1) As Object
        ' Within a pair the first flag wins: when both are True, only the unrestricted SELECT is
        ' added.
        If onlyProject Then
            Query &= " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
                " INNER JOIN vwTasks_Lite ON vwTasks_Lite.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND vwTasks_Lite.TaskType = 1 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        ElseIf onlyPMProjects Then
            ' The user ID is concatenated into the text instead of bound, so it adds no entry to
            ' pars. The join on both ProjectID and TaskID ties each message to its own task's
            ' assignee rows.
            Query &= " SELECT TT_MessageBoard.* " & _
                " FROM vwTaskAssignee tsa" & _
                " INNER JOIN  TT_MessageBoard ON tsa.ProjectID = TT_MessageBoard.ProjectID AND tsa.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE (tsa.AssignedToId = " & userID & " OR tsa.CreatedBy = " & userID & ")" & _
                " AND TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND tsa.TaskType = 1 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        End If
        ' UNION ALL goes in only when earlier text exists and this group adds a SELECT. This keeps
        ' the query from starting with, or doubling, the keyword.
        If (onlyPMMilestones Or onlySupMilestones) And Query <> "" Then
            Query &= " UNION ALL "
        End If
        If onlyPMMilestones Then
            Query &= " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
                " INNER JOIN vwTasks_Lite ON vwTasks_Lite.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND vwTasks_Lite.TaskType = 2 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        ElseIf onlySupMilestones Then
            Query &= " SELECT TT_MessageBoard.* " & _
                " FROM vwTaskAssignee tsa" & _
                " INNER JOIN  TT_MessageBoard ON tsa.ProjectID = TT_MessageBoard.ProjectID AND tsa.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE (tsa.AssignedToId = " & userID & " OR tsa.CreatedBy = " & userID & ")" & _
                " AND TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND tsa.TaskType = 2 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        End If
        If (onlyM Or onlySupTasks) And Query <> "" Then
            Query &= " UNION ALL "
        End If
        ' Example: with flags (4) and (7) True and the rest False, the query is the
        ' assigned-or-created type 1 SELECT, then UNION ALL, then the unrestricted type 3 SELECT.
        ' pars becomes {dt1, dt2, prjs, dt1, dt2, prjs}.
        If onlyM Then
            Query &= " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
                " INNER JOIN vwTasks_Lite ON vwTasks_Lite.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND vwTasks_Lite.TaskType = 3 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        ElseIf onlySupTasks Then
            Query &= " SELECT TT_MessageBoard.* " & _
                " FROM vwTaskAssignee tsa" & _
                " INNER JOIN  TT_MessageBoard ON tsa.ProjectID = TT_MessageBoard.ProjectID AND tsa.TaskID = TT_MessageBoard.ParentID " & _
                " WHERE (tsa.AssignedToId = " & userID & " OR tsa.CreatedBy = " & userID & ")" & _
                " AND TT_MessageBoard.PostDate >= ? AND TT_MessageBoard.PostDate <= ? AND TT_MessageBoard.ProjectID IN ? AND TT_MessageBoard.ParentType = 1 AND tsa.TaskType = 3 "
            ReDim Preserve pars(UBound(pars) + 3)
            pars(UBound(pars) - 2) = dt1
            pars(UBound(pars) - 1) = dt2
            pars(UBound(pars)) = prjs
        End If
        ' If all six flags are False, Query stays empty, no command runs and SetOutput is never
        ' called. Otherwise ORDER BY applies to the whole union, newest first.
        If Query <> "" Then
            Query &= " ORDER BY TT_MessageBoard.PostDate DESC"
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, pars)))
        End If
    End Sub

End Class

Public Class sp_GetProjectMessages

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetProjectMessages")
    End Sub

    ''' <summary>
    ''' Params(0) is the project ID and (7) the user ID. Pairs (1)/(2), (3)/(4) and (5)/(6) choose,
    ''' for task types 1, 2 and 3, between every message of the project and only messages on tasks
    ''' the user is assigned to. There is no date filter.
    ''' </summary>
    Private Sub GetMessages() Handles MyBase.OnExecute
        Dim prjID As Integer
        Dim onlyProject As Boolean
        Dim userID As Integer
        Dim userJestSupervises, isPMOfProject, isPrjSuper, isPrjManager, isMilestoneSuper As Boolean
        Dim Query As String = ""
        prjID = CType(CType(Params, Object())(0), Integer)
        onlyProject = CType(CType(Params, Object())(1), Boolean)
        userJestSupervises = CType(CType(Params, Object())(2), Boolean)
        isPMOfProject = CType(CType(Params, Object())(3), Boolean)
        userID = CType(CType(Params, Object())(7), Integer)
        isPrjManager = CType(CType(Params, Object())(4), Boolean)
        isPrjSuper = CType(CType(Params, Object())(5), Boolean)
        isMilestoneSuper = CType(CType(Params, Object())(6), Boolean)

        If onlyProject Then
            Query = " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
                "INNER JOIN TT_Tasks ON TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
                "WHERE TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 1 "
        ElseIf userJestSupervises Then
            ' The restricted form matches the user only through TT_TaskAssignee.UserID, not as
            ' creator, unlike the recent-messages command.
            Query = " SELECT TT_MessageBoard.* " & _
                    " FROM TT_Tasks" & _
                    " INNER JOIN  TT_TaskAssignee ON TT_Tasks.TaskID = TT_TaskAssignee.TaskID" & _
                    " INNER JOIN  TT_MessageBoard ON TT_Tasks.ProjectID = TT_MessageBoard.ProjectID AND TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
                    " WHERE TT_TaskAssignee.UserID = " & userID & " AND TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 1 "
        End If
        ' The same joining rule as above: UNION ALL only between two SELECTs.
        If (isPMOfProject Or isPrjManager) And Query <> "" Then
            Query &= " UNION ALL "
        End If
        If isPMOfProject Then
            Query &= " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
            "INNER JOIN TT_Tasks ON TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
            "WHERE TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 2 "
        ElseIf isPrjManager Then
            Query = Query & " SELECT TT_MessageBoard.* " & _
                    " FROM TT_Tasks" & _
                    " INNER JOIN  TT_TaskAssignee ON TT_Tasks.TaskID = TT_TaskAssignee.TaskID" & _
                    " INNER JOIN  TT_MessageBoard ON TT_Tasks.ProjectID = TT_MessageBoard.ProjectID AND TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
                    " WHERE TT_TaskAssignee.UserID = " & userID & " AND TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 2 "
        End If
        If (isPrjSuper Or isMilestoneSuper) And Query <> "" Then
            Query &= " UNION ALL "
        End If
        If isPrjSuper Then
            Query &= " SELECT TT_MessageBoard.* FROM TT_MessageBoard " & _
            "INNER JOIN TT_Tasks ON TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
            "WHERE TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 3 "
        ElseIf isMilestoneSuper Then
            Query = Query & " SELECT TT_MessageBoard.* " & _
                    " FROM TT_Tasks" & _
                    " INNER JOIN  TT_TaskAssignee ON TT_Tasks.TaskID = TT_TaskAssignee.TaskID" & _
                    " INNER JOIN  TT_MessageBoard ON TT_Tasks.ProjectID = TT_MessageBoard.ProjectID AND TT_Tasks.TaskID = TT_MessageBoard.ParentID " & _
                    " WHERE TT_TaskAssignee.UserID = " & userID & " AND TT_MessageBoard.ProjectID = " & prjID & " AND TT_Tasks.TaskType = 3 "
        End If

        ' The project and user IDs are already in the text, so an empty parameter array is passed.
        ' An empty query skips execution and SetOutput.
        If Query.Length > 0 Then
            Query &= " ORDER BY TT_MessageBoard.PostDate DESC"
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, New Object() {})))
        End If
    End Sub

End Class

Public Class sp_GetObjectBoardMessagesCount

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetObjectBoardMessagesCount")
    End Sub

    Private Sub GetMsgCount() Handles MyBase.OnExecute
        ' Params(0) supplies the parent IDs for IN, and the query returns one row per ParentID
        ' with its message count as MsgCnt. A parent with no messages gets no row rather than a
        ' zero. Only Tables(0) is returned, not the dataset.
        Dim Query As String = "SELECT" & vbTab & "ParentID as ID, Count(MessageID) AS MsgCnt FROM TT_MessageBoard WHERE ParentID IN ? AND ParentType=1 GROUP BY ParentID"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))).Tables(0))
    End Sub

End Class

'''	<summary>
'''	Deletes all messages that are addressed to an object or all project messages(when <c>concernedObjectID</c> equals <c>projectID</c> and <c>concernedObjectType</c> equals ObjectTypeEnum.Project).
'''	<b>Params:</b>
''' <i>0</i> [Integer]: the ID of the object, whose messages must be deleted, equals to projectID if the messages addressed to an project.
''' <i>1</i> [ObjectTypeEnum]: the type of the object.
'''	</summary>
Public Class sp_DeleteMessages

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_DeleteMessages")
    End Sub

    Private Sub DelMsg() Handles MyBase.OnExecute
        ' Params(0) binds to ParentID and Params(1) to ParentType. The value from ExecuteNonQuery
        ' becomes the output.
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand("DELETE FROM TT_MessageBoard WHERE ParentID = ? AND ParentType = ?", CType(Params, Object()))))
    End Sub

End Class

#End Region

End Namespace
