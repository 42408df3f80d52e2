' Provides named data commands for the default lookup lists (statuses, priorities, categories and
' bug types), dashboard task queries, customer lookups, per-project categories and file
' attachments. Each class passes its own name to the SQLDataCommand base constructor and does its
' work in a handler for the base OnExecute event. The handler builds SQL with positional ?
' placeholders, binds Params entries in placeholder order through Provider.GetGenericCommand, runs
' the command as a non-query, scalar or dataset call, and hands the result to SetOutput. Callers
' must therefore fill Params in exactly the order the placeholders appear. Option Strict Off lets
' the Object results of these calls be compared with 0 or False through late binding.
Option Strict Off
Imports System
Imports System.Data.SqlClient
Imports Solvetix.Core.Data
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Entities
Namespace MySQLStorage
Public Class sp_UpdateDefPriority
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateDefPriority")
    End Sub

    Private Sub updatePrior() Handles MyBase.OnExecute
        Dim sql As String

        sql = "UPDATE DD_Priorities SET Name = ?  WHERE ID = ?"
        ' Params(0) is the new name and Params(1) the row ID, matching the placeholder order.
        SetOutput(Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0), Params(1))))
    End Sub
End Class


Public Class sp_UpdateDefCategories
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateDefCategories")
    End Sub

    ''' <summary>
    ''' Updates the default category first and then every per-project copy in TT_Categories.
    ''' Params(0) to Params(2) are the new name, abbreviation and estimated duration, Params(3) is
    ''' the DD_Categories ID, and Params(4) and Params(5) are the old name and abbreviation.
    ''' </summary>
    Private Sub updateCat() Handles MyBase.OnExecute
        Dim sql As String

        sql = "UPDATE DD_Categories SET Name = ?, Abbreviation = ?, EstDuration = ? WHERE ID = ?"
        ' If the default row update reports False, the copies and the Category mapper are left
        ' alone and the output is False.
        If (Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0), Params(1), Params(2), Params(3))) = False) Then
            SetOutput(False)
            Return
        End If

        ' Copies are found by the old name and abbreviation, not by ID. Renaming ("Bug", "B")
        ' needs Params(4)="Bug" and Params(5)="B", and a copy whose name or abbreviation no longer
        ' matches both is not touched.
        sql = "UPDATE TT_Categories SET Name = ?, Abbreviation = ?, EstDuration = ? WHERE Name = ? AND Abbreviation = ?"
        SetOutput(Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0), Params(1), Params(2), Params(4), Params(5))))

        ' The flush for the Category type runs only after both tables have been written.
        MapperRegistry.FlushObjects(GetType(Category))
    End Sub

End Class


Public Class sp_UpdateDefBugTypes
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateDefBugTypes")
    End Sub

    Private Sub updateBugTypes() Handles MyBase.OnExecute
        Dim sql As String

        sql = "UPDATE DD_BugTypes SET Name = ?  WHERE ID = ?"
        ' Only the default row is renamed; tasks link to bug types through Number (see
        ' sp_CanRemoveDDBugType), and Number is not changed here.
        SetOutput(Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0), Params(1))))
    End Sub
End Class


Public Class sp_GetMaxStatusNumber
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetMaxStatusNumber")
    End Sub

    Private Sub GetMaxNumber() Handles MyBase.OnExecute
        Dim sql As String = "SELECT MAX(Number) AS StatusNumber FROM DD_Statuses WHERE StatusType = ?"
        ' Params holds the single StatusType value. If no status has that type, MAX yields NULL,
        ' and the scalar is passed on as returned.
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class


Public Class sp_GetMaxPRNumber
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetMaxPRNumber")
    End Sub

    Private Sub GetMaxNumber() Handles MyBase.OnExecute
        Dim sql As String = "SELECT MAX(Number) AS PRNumber FROM DD_Priorities"
        Dim returnValue As Integer
        Dim retVal As Object = Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params))
        ' An empty DD_Priorities makes MAX return NULL, which arrives as DBNull.Value, so
        ' returnValue keeps its default of 0. With Numbers 1, 3 and 5 the output is 5.
        If Not retVal Is DBNull.Value Then returnValue = CInt(retVal)
        SetOutput(returnValue)
    End Sub
End Class


Public Class sp_GetMaxBTNumber
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetMaxBTNumber")
    End Sub

    Private Sub GetMaxNumber() Handles MyBase.OnExecute
        Dim sql As String = "SELECT MAX(Number) AS BTNumber FROM DD_BugTypes"
        Dim returnValue As Integer
        Dim retVal As Object = Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params))
        ' NULL is handled the same way as in sp_GetMaxPRNumber: no bug types yields 0, so the
        ' output is an Integer in every case.
        If Not retVal Is DBNull.Value Then returnValue = CInt(retVal)
        SetOutput(returnValue)
    End Sub
End Class

Public Class sp_GetDefaultStatuses
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetDefaultStatuses")
    End Sub

    Private Sub GetDefStatuses() Handles MyBase.OnExecute
        ' Each of these list commands returns a whole DataSet of the default table, sorted by its
        ' name column.
        Dim sql As String = "SELECT * FROM DD_Statuses ORDER BY StatusName"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_GetDefaultPriorities
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetDefaultPriorities")
    End Sub

    Private Sub GetDefPrior() Handles MyBase.OnExecute
        Dim sql As String = "SELECT * FROM DD_Priorities ORDER BY Name"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_GetDefaultCategories
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetDefaultCategories")
    End Sub

    Private Sub GetDefCategories() Handles MyBase.OnExecute
        Dim sql As String = "SELECT * FROM DD_Categories ORDER BY Name"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class


Public Class sp_GetDefaultBugTypes
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetDefaultBugTypes")
    End Sub

    Private Sub GetDefCategories() Handles MyBase.OnExecute
        Dim sql As String = "SELECT * FROM DD_BugTypes ORDER BY Name"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_DelDefStatus
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_DelDefStatus")
    End Sub

    Private Sub Del() Handles MyBase.OnExecute
        Dim sql As String

        sql = "DELETE FROM DD_Statuses WHERE ID= ? "
        ' Params(0) is the status ID. If this delete reports False, the second delete and the
        ' flush are skipped.
        If (Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0))) = False) Then
            SetOutput(False)
            Return
        End If

        ' Also removes rows whose StatusName matches Params(1) by LIKE within StatusType
        ' Params(2). Because LIKE is used, % or _ in Params(1) act as wildcards and can match
        ' several statuses.
        sql = "DELETE FROM DD_Statuses WHERE StatusName LIKE ? AND StatusType = ?"
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params(1), Params(2))))

        ' Flushes the Status mapper only after both deletes have run.
        MapperRegistry.FlushObjects(GetType(Status))
    End Sub
End Class


Public Class sp_DelDefPriority
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_DelDefPriority")
    End Sub

    Private Sub Del() Handles MyBase.OnExecute
        Dim sql As String

        sql = "DELETE FROM DD_Priorities WHERE ID= ? "
        If (Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0))) = False) Then
            SetOutput(False)
            Return
        End If
        ' Only the DD_Priorities row is removed and no mapper is flushed. sp_CanRemoveDDPriority
        ' reports whether projects or tasks still use the priority's Number.
        SetOutput(True)

    End Sub
End Class


Public Class sp_DelDefCategory
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_DelDefCategory")
    End Sub

    Private Sub Del() Handles MyBase.OnExecute
        Dim sql As String

        sql = "DELETE FROM DD_Categories WHERE ID= ? "
        If (Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params(0))) = False) Then
            SetOutput(False)
            Return
        End If

        ' Per-project copies are matched by LIKE on name Params(1) and abbreviation Params(2), the
        ' same way sp_CanRemoveDDCategory counts their tasks.
        sql = "DELETE FROM TT_Categories WHERE Name LIKE ? AND Abbreviation LIKE ?"
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params(1), Params(2))))

        MapperRegistry.FlushObjects(GetType(Category))
    End Sub


End Class

Public Class sp_DelDefBugType
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_DelDefBugType")
    End Sub

    Private Sub Del() Handles MyBase.OnExecute
        Dim sql As String = "DELETE FROM DD_BugTypes WHERE ID= ? "
        ' Deletes only the default row with the ID in Params(0); no mapper flush follows.
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params(0))))
    End Sub

End Class


Public Class sp_CanRemoveDDPriority
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_CanRemoveDDPriority")
    End Sub

    Public Sub Exec() Handles MyBase.OnExecute
        Dim bRes As Boolean
        ' Params must hold only the DD_Priorities ID, because the whole array is bound to each
        ' query. Projects and tasks store the priority Number, so the join reaches them through
        ' pr.Number of the row chosen by ID.
        bRes = (Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Projects p, DD_Priorities pr WHERE p.Priority = pr.Number AND pr.ID = ?", Params)) = 0)
        ' The task count runs only when no project uses the priority. The output is True only if
        ' both counts are 0; for example, 0 projects and 2 tasks gives False.
        If (bRes) Then
            bRes = (Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks t, DD_Priorities pr WHERE t.Priority = pr.Number AND pr.ID = ?", Params)) = 0)
        End If
        SetOutput(bRes)
    End Sub


End Class

Public Class sp_CanRemoveDDCategory
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_CanRemoveDDCategory")
    End Sub

    Private Sub Exec() Handles MyBase.OnExecute
        ' Params holds the name and abbreviation patterns in that order. The output is True when
        ' no task points at any per-project category that matches both.
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks t, TT_Categories c WHERE t.CategoryID = c.CategoryID AND c.Name LIKE ? AND c.Abbreviation LIKE ?", Params)) = 0)
    End Sub

End Class


Public Class sp_CanRemoveDDBugType
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_CanRemoveDDBugType")
    End Sub

    Private Sub Exec() Handles MyBase.OnExecute
        ' TaskType 2 is the value the bug dashboard query selects, so tasks of other types, or
        ' tasks with a NULL BugType, never block removal. Params holds only the bug type name
        ' pattern.
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks b, DD_BugTypes bt WHERE b.TaskType = 2 AND b.BugType IS NOT NULL AND b.BugType = bt.Number AND bt.Name LIKE ?", Params)) = 0)
    End Sub

End Class


Public Class sp_AddDefStatuses
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_AddDefStatuses")
    End Sub

    Private Sub updateStat() Handles MyBase.OnExecute
        Dim sql As String

        sql = "INSERT INTO DD_Statuses (StatusName, Number, StatusType, TreatAsCompleted) " & _
            "VALUES( ?, ?, ?, ?); SELECT @@IDENTITY"
        ' The batch inserts the row and then selects @@IDENTITY, so ExecuteScalar returns the new
        ' ID, which CInt converts. The Params order is name, number, type, then the completed
        ' flag.
        SetOutput(CInt(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params))))
        MapperRegistry.FlushObjects(GetType(Status))
    End Sub


End Class


Public Class sp_AddDefPriority
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_AddDefPriority")
    End Sub

    Private Sub updateStat() Handles MyBase.OnExecute
        Dim sql As String

        sql = "INSERT INTO DD_Priorities (Number, Name) " & _
            "VALUES( ?, ?); SELECT @@IDENTITY"
        ' Uses the same identity pattern as sp_AddDefStatuses, with Params ordered Number then
        ' Name. No mapper flush follows.
        SetOutput(CInt(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params))))
    End Sub
End Class

Public Class sp_AddDefCategory
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_AddDefCategory")
    End Sub

    Private Sub updateStat() Handles MyBase.OnExecute
        Dim sql As String

        sql = "INSERT INTO DD_Categories (Name, Abbreviation, EstDuration) VALUES( ?, ?, ?)"
        ' Params holds the name, abbreviation and estimated duration. The same three values feed
        ' both inserts because each insert has three placeholders in that order.
        If (Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params)) = False) Then
            SetOutput(False)
            Return
        End If
        ' Copies the new category into every existing project as one TT_Categories row per
        ' TT_Projects row. With four projects, four rows are inserted; with none, nothing is
        ' added.
        sql = "INSERT INTO TT_Categories (ProjectID, Name, Abbreviation, EstDuration) SELECT ProjectID, ?, ?, ? FROM TT_Projects"
        SetOutput(Me.Provider.ExecuteNonQuery(Me.Provider.GetGenericCommand(sql, Params)))

        MapperRegistry.FlushObjects(GetType(Category))
    End Sub
End Class


Public Class sp_AddDefBugType
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_AddDefBugType")
    End Sub

    Private Sub addBugType() Handles MyBase.OnExecute
        Dim sql As String

        sql = "INSERT INTO DD_BugTypes (Number, Name) VALUES( ?, ?)"

        ' No identity is selected here, so the output is the non-query result, not a new ID.
        ' Params is Number then Name.
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_GetReqsForDashBoard
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetReqsForDashBoard")
    End Sub

    Private Sub GetProjectRqs() Handles MyBase.OnExecute
        Dim sql As String

        ' Params(0) chooses the mode: 1 returns all requirements in the given projects and tasks,
        ' and any other value also filters by the assignee in Params(2). Params(3) and Params(4)
        ' fill the two IN ? placeholders in whatever form GetGenericCommand expands.
        Select Case CInt(Params(0))
            Case 1
                '1 - sql - all tasks
                sql = "SELECT ts.*, ts.Title Summary, ts.LastStatusChangeDate StatusChangeDate, ts.AssignedToName AssignedTo, ts.CreationDate DateEntered, ts.TaskID ReqID " & _
                    "FROM vwTaskAssignee ts " & _
                    "WHERE ts.ProjectID IN ? AND ts.TaskID IN ? AND TaskType = 3 ORDER BY ts.CreationDate, ts.TaskID "
                ' The aliases repeat view columns under the names Summary, StatusChangeDate,
                ' AssignedTo, DateEntered and ReqID alongside ts.*. Ordering by CreationDate and
                ' then TaskID keeps tasks created at the same time in a fixed order.
                SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params(3), Params(4))))
            Case Else
                ' 0 - sql - spi and open tasks
                sql = "SELECT ts.*, ts.Title Summary, ts.LastStatusChangeDate StatusChangeDate, ts.AssignedToName AssignedTo, ts.CreationDate DateEntered, ts.TaskID ReqID " & _
                    "FROM vwTaskAssignee ts " & _
                    "WHERE ts.AssignedToId = ? AND ts.ProjectID IN ? AND ts.TaskID IN ? AND TaskType = 3 ORDER BY ts.CreationDate, ts.TaskID "
                ' Params(2) is bound first because the assignee placeholder comes before the IN
                ' lists in the WHERE clause.
                SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params(2), Params(3), Params(4))))
        End Select

    End Sub

End Class


Public Class sp_GetBugsForDashBoard
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetBugsForDashBoard")
    End Sub

    Private Sub GetBugForTask() Handles MyBase.OnExecute
        Dim sql As String
        ' 0 - sql - spi and open issues
        ' 1 - sql - all issues

        Select Case CInt(Params(0))
            Case 1
                'all bugs
                sql = "SELECT ts.*, ts.Title Summary, " & _
                    "ts.AssignedToName AssignedToUser, ts.CreationDate DateOpened, " & _
                    "ts.TaskID BugID, ts.BugTypeString TypeName FROM vwTaskAssignee ts " & _
                    "WHERE ts.ProjectID IN ? AND ts.TaskID IN ? AND TaskType = 2 ORDER BY ts.CreationDate, ts.TaskID "
                ' Uses the same layout as sp_GetReqsForDashBoard but for TaskType 2, aliasing
                ' TaskID as BugID and BugTypeString as TypeName. Params(0) = 1 skips the assignee
                ' filter.
                SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params(3), Params(4))))
            Case Else
                'spi and open bugs
                sql = "SELECT ts.*, ts.Title Summary, " & _
                     "ts.AssignedToName AssignedToUser, ts.CreationDate DateOpened, " & _
                     "ts.TaskID BugID, ts.BugTypeString TypeName FROM vwTaskAssignee ts " & _
                     "WHERE ts.AssignedToId = ? AND ts.ProjectID IN ? AND ts.TaskID IN ? AND TaskType = 2 ORDER BY ts.CreationDate, ts.TaskID "

                ' The binding order is assignee Params(2), then the project set Params(3), then
                ' the task set Params(4), matching the placeholders.
                SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params(2), Params(3), Params(4))))

        End Select

    End Sub
End Class
Public Class sp_GetCustomerUsers
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetCustomerUsers")
    End Sub

    Private Sub GetDetails() Handles MyBase.OnExecute
        Dim sql As String
        ' CustomerID > 0 excludes users with no customer, so a Params value of 0 or a negative ID
        ' returns an empty DataSet.
        sql = "SELECT * FROM TT_Users WHERE ( (CustomerID = ?) AND (CustomerID > 0) AND (CustomerID IS NOT NULL))"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_GetCustDetails
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetCustDetails")
    End Sub

    Private Sub GetDetails() Handles MyBase.OnExecute
        Dim sql As String
        sql = "SELECT * FROM TT_CustomerDetails WHERE UserID=?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class TT_ListCategories
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("TT_ListCategories")
    End Sub

    Private Sub ListCats() Handles MyBase.OnExecute
        Dim sql As String

        ' Returns every per-project category row for the single project ID in Params.
        sql = "SELECT * FROM TT_Categories WHERE ProjectID = ?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_GetCategoryNamesList
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetCategoryNamesList")
    End Sub

    Private Sub GetData() Handles MyBase.OnExecute
        Dim sql As String

        ' DISTINCT collapses copies of the same category across projects, so a category present in
        ' three of the given projects appears once.
        sql = "SELECT DISTINCT Abbreviation, Name FROM TT_Categories WHERE ProjectID IN ? ORDER BY Abbreviation, Name"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class


Public Class sp_GetCategoryID
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetCategoryID")
    End Sub

    Private Sub GetID() Handles MyBase.OnExecute
        Dim sql As String

        ' Matches on Name within one project. ExecuteScalar returns the CategoryID of the first
        ' row if several match.
        sql = "SELECT CategoryID FROM TT_Categories WHERE ProjectID = ? AND Name = ?"
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_CanRemoveCategory
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_CanRemoveCategory")
    End Sub

    Private Sub CanRemove() Handles MyBase.OnExecute
        Dim sql As String = "SELECT COUNT(TaskID) AS cnt FROM TT_Tasks WHERE CategoryID=?"
        ' The output is the task count, not a Boolean; zero means no task uses the category ID.
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_UpdateAttachEntry
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateAttachEntry")
    End Sub

    Private Sub UpdateAttachCont() Handles MyBase.OnExecute
        Dim sql As String

        sql = "UPDATE TT_Attach SET FileName= ? ,ParentID= ? ,Type= ? ,Size= ? ,ParentType= ? WHERE AttachID= ? "
        ' The Params order is FileName, ParentID, Type, Size, ParentType, then AttachID for the
        ' WHERE clause. File bodies are written by sp_UpdateAttachContents instead.
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_UpdateAttachContents
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateAttachContents")
    End Sub

    Private Sub UpdateAttachContents() Handles MyBase.OnExecute
        Dim sql As String

        sql = vbTab & "UPDATE TT_Attach SET FileContents= ? WHERE AttachID= ? "
        ' Params is the new contents, then AttachID. The leading tab is whitespace that the SQL
        ' parser ignores.
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params)))
    End Sub

End Class

Public Class sp_ReadObjectAttaches
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_ReadObjectAttaches")
    End Sub

    Private Sub ReadAttaches() Handles MyBase.OnExecute
        Dim sql As String
        'Read
        sql = vbTab & "SELECT AttachID,FileName,Type,Size,ParentID,ParentType FROM TT_Attach WHERE ParentID= ? AND ParentType= ? "
        ' FileContents is left out, so listing attachments does not load file bodies;
        ' sp_GetAttachContents fetches the body for one AttachID.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub

End Class

Public Class sp_GetAttachmentsForObjects
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetAttachmentsForObjects")
    End Sub

    Private Sub GetAttachContents() Handles MyBase.OnExecute
        Dim sql As String
        sql = "SELECT FileName, Type, Size,ParentID, ParentType, AttachID FROM TT_Attach WHERE  ParentID IN ? AND ParentType = ? "
        ' Returns the same metadata as sp_ReadObjectAttaches, but for a set of parents sharing one
        ' ParentType, passed through the IN ? placeholder.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub

End Class

Public Class sp_GetAttachCount
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetAttachCount")
    End Sub

    Private Sub GetAttachCount() Handles MyBase.OnExecute
        Dim sql As String
        ' A parent with no attachments produces no row rather than a zero count. For parents 7, 8
        ' and 9, where only 8 has none, two rows come back.
        sql = "SELECT COUNT(ParentID) AS AttCount, ParentID FROM TT_Attach WHERE ParentID IN ? AND ParentType = ? GROUP BY ParentID"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sql, Params)))
    End Sub

End Class
Public Class sp_GetAttachContents
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetAttachContents")
    End Sub

    Private Sub GetAttachContents() Handles MyBase.OnExecute
        Dim sql As String

        sql = "SELECT FileContents FROM TT_Attach WHERE AttachID= ? "
        ' Returns the FileContents value of the attachment whose ID is in Params.
        SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(sql, Params)))
    End Sub
End Class

Public Class sp_DeleteAttachments
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_DeleteAttachments")
    End Sub

    Private Sub DeleteAttachments() Handles MyBase.OnExecute
        Dim sql As String
        sql = "DELETE FROM TT_Attach WHERE (ParentID = ? ) AND (ParentType =  ? )"
        ' Removes, in one statement, every attachment of the parent given by ParentID Params(0)
        ' and ParentType Params(1).
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sql, Params)))

    End Sub

End Class
End Namespace
