' Holds one line of a project time report and loads such lines from storage:
' GetProjectDetailedReport runs a stored procedure for a project and date range, turns each row of
' the first result table into an entry through Details_AssignFieldValuesFromDr, and collects them
' in a ProjectReportEntryCollection. The Project property fetches the full project only when first
' read, which the collection's membership filter relies on.
Imports ZalteRex.DataFacade
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities

Public Class ProjectReportEntry
    Inherits Solvetix.Core.PersistentObjectBase

#Region "Fields"
    Private _proj As Project
    Private _projTitle As String
    Private _userDName As String
    ''' <summary>
    ''' Duration of the line; the collection sorts and totals by it.
    ''' </summary>
    Private _totalDur As Decimal
    Private _userID As Integer
    Private _projectID As Integer
    Private _taskID As Integer
    Private _ttitle As String
    Private _userDisplayName As String
    Private _ttype As Task.TaskTypeEnum
    Private _entryDate As Date
    Private _desc As String
    Private _bill As Boolean

    Public Property Billable() As Boolean
        Get
            Return _bill
        End Get
        Set(ByVal Value As Boolean)
            _bill = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _desc
        End Get
        Set(ByVal Value As String)
            _desc = Value
        End Set
    End Property
    Public Property EntryDate() As Date
        Get
            Return _entryDate
        End Get
        Set(ByVal Value As Date)
            _entryDate = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property
    Public Property TaskType() As Task.TaskTypeEnum
        Get
            Return _ttype
        End Get
        Set(ByVal Value As Task.TaskTypeEnum)
            _ttype = Value
        End Set
    End Property
    Public Property TaskID() As Integer
        Get
            Return _taskID
        End Get
        Set(ByVal Value As Integer)
            _taskID = Value
        End Set
    End Property
    Public Property TaskTitle() As String
        Get
            Return _ttitle
        End Get
        Set(ByVal Value As String)
            _ttitle = Value
        End Set
    End Property
    Public Property UserDisplayName() As String
        Get
            Return _userDisplayName
        End Get
        Set(ByVal Value As String)
            _userDisplayName = Value
        End Set
    End Property
    ''' <summary>
    ''' Found by ID on first read and cached in _proj; setting ProjectID afterwards does not clear
    ''' the cache, so the earlier project is still returned.
    ''' </summary>
    Public ReadOnly Property Project() As Project
        Get
            If _proj Is Nothing Then
                _proj = ProjectService.Mapper.Find(_projectID)
            End If
            Return _proj
        End Get
    End Property
    Public Property ProjectID() As Integer
        Get
            Return _projectID
        End Get
        Set(ByVal Value As Integer)
            _projectID = Value
        End Set
    End Property
    Public Property ProjectTitle() As String
        Get
            Return _projTitle
        End Get
        Set(ByVal Value As String)
            _projTitle = Value
        End Set
    End Property
    Public Property TotalDuration() As Decimal
        Get
            Return _totalDur
        End Get
        Set(ByVal Value As Decimal)
            _totalDur = Value
        End Set
    End Property
#End Region


#Region "Database operating"
    ''' <summary>
    ''' Columns are read by name, so the result set must contain all eight and none may be DBNull,
    ''' since converting DBNull to these types throws. ProjectID and ProjectTitle are not read from
    ''' the row and keep their defaults.
    ''' </summary>
    Private Shared Function Details_AssignFieldValuesFromDr(ByVal r As DataRow) As ProjectReportEntry
        Dim ent As New ProjectReportEntry
        With ent
            .EntryDate = r.Item("EntryDate")
            .TotalDuration = r.Item("Duration")
            .UserDisplayName = r.Item("UserDisplayName")
            .UserID = r.Item("UserID")
            .TaskID = r("TaskID")
            .TaskTitle = r("TaskTitle")
            ' Every detailed row is set to a time entry, whatever the procedure returns.
            .TaskType = Task.TaskTypeEnum.TimeEntry
            .Description = r("Descr")
            .Billable = r("lgBill")
        End With
        Return ent
    End Function


    Public Shared Function GetProjectDetailedReport( _
        ByVal aiProjID As Integer, _
        ByVal adtFrom As Date, ByVal adtTo As Date) As ProjectReportEntryCollection
        Dim coll As New ProjectReportEntryCollection
        With StorageProxy.Storage
            ' Arguments go in the order project ID, start, end; only the first table is read, and
            ' an empty table gives an empty collection.
            Dim ds As DataSet = .ExecuteCommand("sp_ReportProjectDetailed", aiProjID, adtFrom, adtTo)
            Dim ent As ProjectReportEntry
            Dim drow As DataRow
            For Each drow In ds.Tables(0).Rows
                ent = Details_AssignFieldValuesFromDr(drow)
                coll.Add(ent)
            Next
        End With
        Return coll
    End Function

#End Region

End Class
