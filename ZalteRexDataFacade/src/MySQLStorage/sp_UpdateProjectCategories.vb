' Synchronises the TT_Categories rows of the project in Params(0) with the CategoryDescriptorEntry
' array in Params(1). The current rows are read once. Rows whose CategoryID is missing from the
' array are then deleted. Finally each entry is updated if its CategoryID matches a row in that
' snapshot, or inserted if it does not. Both helpers are linear scans.
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities

Namespace MySQLStorage

Public Class sp_UpdateProjectCategories
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateProjectCategories")
    End Sub

    ''' <summary>
    ''' Returns True when any row of the table has the given CategoryID; here the table is the
    ''' snapshot read before deletion.
    ''' </summary>
    Private Function IsCategoryInDB(ByVal catID As Integer, ByRef table As DataTable) As Boolean
        Dim rw As DataRow
        For Each rw In table.Rows
            If catID = rw("CategoryID") Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when any entry in the array has the given CategoryID.
    ''' </summary>
    Private Function IsCategoryInList(ByVal catID As Integer, ByRef list As CategoryDescriptorEntry()) As Boolean
        Dim entry As CategoryDescriptorEntry
        For Each entry In list
            If catID = entry.CategoryID Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub UpdateCats() Handles MyBase.OnExecute
        Dim rs As DataSet
        Dim sqlInsertQuery As String = "INSERT INTO TT_Categories(ProjectID, Name, Abbreviation, EstDuration) " & _
           "VALUES(?, ?, ?, ?)"
        Dim sqlUpdateQuery As String = "UPDATE TT_Categories SET ProjectID = ?, Name = ?, Abbreviation = ?, EstDuration = ? " & _
        "WHERE CategoryID = ? "
        Dim sqlDeleteQuery As String = "DELETE FROM TT_Categories WHERE ProjectID = {0} AND CategoryID IN ({1})"
        Dim selectQuery As String = "SELECT * FROM TT_Categories WHERE ProjectID = {0}"

        Dim projectid As Integer
        Dim categories() As CategoryDescriptorEntry
        Dim strCategories As String = String.Empty
        projectid = CInt(Params(0))
        categories = CType(Params(1), CategoryDescriptorEntry())

        ' The snapshot is taken before the delete. The deleted IDs are exactly those not in the
        ' array, so they never match an entry in the later existence checks.
        rs = Provider.ExecuteDataset(Provider.GetGenericCommand(String.Format(selectQuery, projectid)))
        Dim rw As DataRow
        ' Collects the IDs to delete as a comma-separated string. For example, existing rows 4, 7
        ' and 9 with only 7 listed give "4,9".
        For Each rw In rs.Tables(0).Rows
            If Not IsCategoryInList(CInt(rw("CategoryID")), categories) Then
                If strCategories = String.Empty Then
                    strCategories &= rw("CategoryID")
                Else
                    strCategories &= "," & rw("CategoryID")
                End If
            End If
        Next
        ' The delete is skipped when every existing row is listed, since the IN list would
        ' otherwise be empty.
        If strCategories <> String.Empty Then
            Provider.ExecuteNonQuery(Provider.GetGenericCommand(String.Format(sqlDeleteQuery, projectid, strCategories)))
        End If

        For Each cat As CategoryDescriptorEntry In categories
            ' An entry matching no existing row of this project is inserted without its
            ' CategoryID, so the database assigns the key. Otherwise the row is updated, and
            ' because its ProjectID is taken from the entry, the update can set a different
            ' project.
            If Not IsCategoryInDB(cat.CategoryID, rs.Tables(0)) Then
                Dim interim() As Object = {cat.ProjectID, cat.Name, cat.Abbr, cat.EstDuration}
                Provider.ExecuteNonQuery(Provider.GetGenericCommand(sqlInsertQuery, interim))
            Else
                Dim interim() As Object = {cat.ProjectID, cat.Name, cat.Abbr, cat.EstDuration, cat.CategoryID}
                Provider.ExecuteNonQuery(Provider.GetGenericCommand(sqlUpdateQuery, interim))
            End If
        Next
    End Sub

End Class

End Namespace
