' Maps rows of the TT_EntryLog table to TimeEntry objects and runs stored procedures through one
' shared StorageProxy for per-user entry lists, hour totals and report data. The overridden
' properties give MapperBase the table, key column and types it works with. The user-and-date
' GetEntries builds TimeEntry objects from rows with CreateObject, and GetUserEntriesForProject
' filters that result in memory. The hour-total and report queries catch storage failures and
' return 0 or Nothing instead. The string-based GetEntries runs up to two queries and merges their
' rows, keeping one row per EntryLogID.
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Mapping
Imports Solvetix.QueryBuilder

Namespace Operations
    Public Class DACTimeEntries : Inherits MapperBase

        ''' <summary>
        ''' Shared by every instance and read from StorageProxy.Storage once, when the type is
        ''' initialized.
        ''' </summary>
        Private Shared storage As StorageProxy = StorageProxy.Storage

#Region " Overrides "

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return GetType(TimeEntryCollection).FullName
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return GetType(TimeEntry).FullName
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "EntryLogID"
            End Get

        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_EntryLog"
            End Get

        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(TimeEntry)
            End Get
        End Property

#End Region


        Public Function GetEntries(ByVal userID As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime) As TimeEntryCollection

            Dim ds As DataSet
            Dim entries As New TimeEntryCollection()

            ' The argument array puts endDate before startDate, and the values are passed by
            ' position, so this order must stay as it is.
            ds = DirectCast(storage.ExecuteCommand("TT_ListTimeEntries", New Object() {userID, endDate, startDate}), DataSet)

            For Each row As DataRow In ds.Tables(0).Rows
                Dim entry As TimeEntry

                entry = DirectCast(CreateObject(row), TimeEntry)

                ' The cast to ArrayList only works if TimeEntryCollection is an ArrayList;
                ' otherwise it throws at run time.
                CType(entries, ArrayList).Add(entry)
            Next
            Return entries
        End Function


        Public Function GetUserEntriesForProject(ByVal aiUserID As Integer, _
                                     ByVal aiProjID As Integer) As TimeEntryCollection
            Dim clnAll As TimeEntryCollection
            Dim clnProject As TimeEntryCollection
            Dim item As Object
            ' The range from 1900 to 9999 fetches all of the user's entries, and the project
            ' filter below then runs in memory. Reading item.ProjectID is late-bound on an Object.
            clnAll = Me.GetEntries(aiUserID, New Date(1900, 1, 1), New Date(9999, 1, 1))

            clnProject = New TimeEntryCollection

            For Each item In clnAll
                If item.ProjectID = aiProjID Then
                    CType(clnProject, ArrayList).Add(item)
                End If
            Next

            Return clnProject
        End Function

        Public Function GetSummHoursForDate(ByVal aiUserID As Integer, ByVal adtDate As Date) As Decimal
            Try
                ' Any exception gives 0, so a failed query looks the same as a day with no hours.
                ' The returned object is converted to Decimal implicitly.
                Return storage.ExecuteCommand("sp_GetSummHoursForDate", New Object() {aiUserID, adtDate})
            Catch
                Return 0
            End Try
        End Function

        Public Function GetTimeEntriesForTasks(ByVal TaskIDS As Object, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal projID As Integer) As DataSet
            Try
                ' Gives Nothing on any failure, so callers must check for it before use.
                Return storage.ExecuteCommand("sp_GetTimeEntriesForTasks", New Object() {TaskIDS, dateFrom, dateTo, projID})
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' No return type is declared, so the result is an Object: a DataSet, or Nothing on
        ''' failure.
        ''' </summary>
        Public Function GetTimeEntriesForUsers(ByVal ids As Object, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal projID As Integer)
            Try
                Return storage.ExecuteCommand("sp_GetTimeEntriesForUsers", New Object() {ids, dateFrom, dateTo, projID})
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        Public Function GetSummHoursForRange(ByVal aiUserID As Integer, ByVal adtDateFrom As Date, ByVal adtDateTo As Date) As Decimal
            Try
                ' The arguments go in the reverse of the signature's order (dateTo, dateFrom,
                ' userID) and must keep that order.
                Return storage.ExecuteCommand("sp_GetSummHoursForRange", New Object() {adtDateTo, adtDateFrom, aiUserID})
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Each non-empty ID string is queried separately. If both are empty, one query runs with
        ''' "0" and ds1 points to the same DataSet as ds.
        ''' </summary>
        Public Function GetEntries(ByVal ids As String, ByVal ids1 As String, ByVal dateStart As Date, ByVal dateEnd As Date, ByVal userID As Integer) As DataTable
            Dim coll As New Collection
            Dim ds As DataSet
            Dim ds1 As DataSet
            Dim newds As New DataSet

            If Not ids = "" Then ds = storage.ExecuteCommand("sp_ListTimeEntriesForIDS", New Object() {userID, dateEnd, dateStart, ids})
            If Not ids1 = "" Then ds1 = storage.ExecuteCommand("sp_ListTimeEntriesForIDS", New Object() {userID, dateEnd, dateStart, ids1})

            If ids = "" And ids1 = "" Then
                ds = storage.ExecuteCommand("sp_ListTimeEntriesForIDS", New Object() {userID, dateEnd, dateStart, "0"})
                ds1 = ds
            End If

            ' When only one ID string was given, its table is returned as it is, with no merging.
            If ds1 Is Nothing And Not ds Is Nothing Then
                Return ds.Tables(0)
            ElseIf ds Is Nothing And Not ds1 Is Nothing Then
                Return ds1.Tables(0)
            ElseIf ds.Tables(0).Rows.Count = 0 And ds1.Tables(0).Rows.Count = 0 Then
                Dim newRow As DataRow = ds1.Tables(0).NewRow()

                'заполняем поля данными
                newRow("ProjectID") = 0
                newRow("ProjectName") = ""
                newRow("TaskID") = 0
                newRow("CategoryName") = ""
                newRow("Duration") = 0
                newRow("Description") = ""
                newRow("Billable") = False
                newRow("TaskTitle") = ""
                newRow("EntryDate") = Convert.ToDateTime(Now)
                ds1.Tables(0).Rows.Add(newRow)

                Return ds1.Tables(0)
            Else
                Dim row As DataRow

                ' Clone copies only the schema, so newds starts empty and only the merged rows are
                ' added.
                newds = ds.Clone()
                For Each row In ds.Tables(0).Rows
                    Try
                        ' Collection.Add throws when its key already exists, and the empty Catch
                        ' then skips the row add. For example, EntryLogID 5 in both results is
                        ' copied only once.
                        coll.Add(row, row("EntryLogID"))
                        newds.Tables(0).Rows.Add(row.ItemArray)
                    Catch ex As Exception
                    End Try
                Next
                ' When both ID strings were empty, ds1 is ds, so every row here is a duplicate and
                ' gets skipped.
                For Each row In ds1.Tables(0).Rows
                    Try
                        coll.Add(row, row("EntryLogID"))
                        newds.Tables(0).Rows.Add(row.ItemArray)
                    Catch ex As Exception
                    End Try
                Next
                Return newds.Tables(0)
            End If
        End Function

    End Class
End Namespace
