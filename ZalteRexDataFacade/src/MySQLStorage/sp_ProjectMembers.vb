' Inserts project members into TT_ProjectMembers. Callers fill MemberDescriptorEntry values and
' pass them as the single element of Params; the command issues one parameterised insert per
' entry.
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

'''	<summary>
'''	Adds members to projects.
'''	<b>Params:</b>
'''		<i>0</i> [MemberDescriptorEntry()]: the members to add.
'''	</summary>
Public Class sp_AddProjectMembers

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_AddProjectMembers")
    End Sub

    Private Sub AddMembers() Handles MyBase.OnExecute
        Dim Query As String
        Dim members As MemberDescriptorEntry() = CType(CType(Params, Object())(0), MemberDescriptorEntry())
        Query = "INSERT INTO TT_ProjectMembers(ProjectID, UserID, RoleID, Security) VALUES(?, ?, ?, ?)"
        Dim member As MemberDescriptorEntry
        Dim pars As Object()
        ' Each member runs its own ExecuteNonQuery, so an empty array inserts nothing.
        ' PermissionXML is written to the Security column.
        For Each member In members
            pars = New Object() {member.ProjectID, member.UserID, member.RoleID, member.PermissionXML}
            Provider.ExecuteNonQuery(Provider.GetGenericCommand(Query, pars))
        Next
    End Sub

End Class

#End Region

End Namespace

''' <summary>
''' Carries one member row for sp_AddProjectMembers. The insert binds ProjectID, UserID, RoleID and
''' PermissionXML in that order, not in field order.
''' </summary>
Public Structure MemberDescriptorEntry
    Public UserID As Integer
    Public ProjectID As Integer
    Public RoleID As Integer
    Public PermissionXML As String

    Public Sub New(ByVal aiUserID As Integer, ByVal aiProjectID As Integer, ByVal aiRoleID As Integer, ByVal astrPermXML As String)
        UserID = aiUserID
        ProjectID = aiProjectID
        RoleID = aiRoleID
        PermissionXML = astrPermXML
    End Sub
End Structure
