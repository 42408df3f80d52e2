' Synchronises the TT_ProjectMembers rows of the project in Params(0) with the
' MemberDescriptorEntry array in Params(1). Memberships whose UserID is absent from the array are
' deleted first. The remaining rows are then read back, and each listed user not yet present is
' inserted. Memberships that already exist are not updated, so their RoleID and Security stay as
' stored.
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities

Namespace MySQLStorage

Public Class sp_UpdateProjectMembers
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateProjectMembers")
    End Sub

    ''' <summary>
    ''' Returns True when any row of the table has the given UserID.
    ''' </summary>
    Private Function IsMemberIncluded(ByVal userID As Integer, ByVal table As DataTable) As Boolean
        Dim rw As DataRow
        For Each rw In table.Rows
            If userID = rw("UserID") Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub UpdateMembers() Handles MyBase.OnExecute
        Dim rs As DataSet
        Dim sqlInsertQuery As String = "INSERT INTO TT_ProjectMembers(ProjectID, UserID, RoleID, Security) VALUES(?, ?, ?, ?)"
        Dim sqlDeleteQuery As String = "DELETE FROM TT_ProjectMembers WHERE ProjectID = {0} AND UserID NOT IN ({1})"
        Dim selectQuery As String = "SELECT * FROM TT_ProjectMembers WHERE ProjectID = {0}"

        Dim members() As MemberDescriptorEntry
        Dim projectID As Integer

        projectID = CInt(Params(0))
        members = CType(Params(1), MemberDescriptorEntry())

        Dim strMembers As String = String.Empty
        Dim member As MemberDescriptorEntry
        For Each member In members
            strMembers &= member.UserID.ToString() & ","
        Next
        ' Removes the trailing comma; for example, users 3 and 8 give "3,8".
        strMembers = Left(strMembers, strMembers.Length - 1)

        Provider.ExecuteNonQuery(Provider.GetGenericCommand(String.Format(sqlDeleteQuery, projectID, strMembers)))
        ' This read happens after the delete, so the table holds only members that are in the
        ' array, and a listed user is inserted only if absent from it.
        rs = Provider.ExecuteDataset(Provider.GetGenericCommand(String.Format(selectQuery, projectID)))
        For Each member In members
            If Not IsMemberIncluded(member.UserID, rs.Tables(0)) Then
                ' The entry's PermissionXML is written into the Security column.
                Dim interims() As Object = {member.ProjectID, member.UserID, member.RoleID, member.PermissionXML}
                Provider.ExecuteNonQuery(Provider.GetGenericCommand(sqlInsertQuery, interims))
            End If
        Next

    End Sub
End Class

End Namespace
