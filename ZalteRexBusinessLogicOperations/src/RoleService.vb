' Creates, updates, looks up, lists and removes roles through the mapper registered for Role. It
' also defines the exception thrown when a save or delete does not give the expected result.
' CheckRoleRemovalAbility is the guard to call before RemoveRole, which deletes without checking
' builtin status or usage.
Imports ZalteRex.DataFacade
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities

Imports Solvetix.Core
Imports Solvetix.Core.Interfaces


#If (COMPACTFX = 0) Then

Public Class RoleServiceException
    Inherits ServiceException

    Public Sub New()
        MyBase.New("Error performing RoleService operation")
    End Sub

End Class

Public Class RoleService

    ''' <summary>
    ''' The mapper is looked up in the registry on every access and cast to DACRoles, so a different
    ''' mapper type registered for Role would fail the cast.
    ''' </summary>
    Public Shared ReadOnly Property Mapper() As DataFacade.Operations.DACRoles
        Get
            Return DirectCast(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Role)), DataFacade.Operations.DACRoles)
        End Get
    End Property

    ''' <summary>
    ''' Only ObjectNotFoundException becomes Nothing; other errors from the lookup propagate.
    ''' </summary>
    Public Shared Function SafeGetRoleByName(ByVal roleName As String) As Role
        Try
            Return CType(Mapper.Find(GetType(Role), New PropertyDescriptionEntry("Name", roleName)), Role)
        Catch ex As ObjectNotFoundException
            Return Nothing
        End Try
    End Function

    Public Shared Function AddRole(ByVal roleName As String, ByVal descr As String, ByVal permXML As String, ByVal hourlyRate As Decimal) As Role
        Dim rl As New Role
        With rl
            .Name = roleName
            .Description = descr
            .PermissionXML = permXML
            .HourlyRate = hourlyRate
        End With

' Any save result other than Insert throws RoleServiceException.
If Mapper.Save(rl) = Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Insert Then
Return rl
End If

        Throw New RoleServiceException
    End Function

    Public Shared Function UpdateRole(ByVal roleID As Integer, ByVal roleName As String, ByVal descr As String, ByVal permXML As String, ByVal hourlyRate As Decimal) As Role
        Dim rl As Role = CType(Mapper.Find(roleID), Role)
        With rl
            .Name = roleName
            .Description = descr
            .PermissionXML = permXML
            .HourlyRate = hourlyRate
        End With

' Only an Update save result returns the role; anything else throws.
If Mapper.Save(rl) = Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Update Then
Return rl
End If

        Throw New RoleServiceException
    End Function

    Public Enum RoleRemovalAbilityEnum
        RemovalAllowed
        RoleIsBuiltin
        RoleHasUsers
    End Enum

    Public Shared Function CheckRoleRemovalAbility(ByVal roleID As Integer) As RoleRemovalAbilityEnum
        ' Role IDs 1 through 8 are reported as builtin without querying usage.
        If (roleID >= 1 And roleID <= 8) Then
            Return RoleRemovalAbilityEnum.RoleIsBuiltin
        End If

        Dim usersCount As Integer = DataFacade.Operations.DACRoles.GetUserCountByRole(roleID)
        Dim pMembersCount As Integer = DataFacade.Operations.DACRoles.GetProjectMembersByRole(roleID)
        ' Users holding the role and project members with it are both counted, and either being
        ' non-zero blocks removal.
        If usersCount > 0 Or pMembersCount > 0 Then
            Return RoleRemovalAbilityEnum.RoleHasUsers
        End If

        Return RoleRemovalAbilityEnum.RemovalAllowed
    End Function

    Public Shared Sub RemoveRole(ByVal roleID As Integer)
        ' Throws when the mapper's Delete returns False.
        If Mapper.Delete(Mapper.Find(roleID)) Then
        Else
            Throw New RoleServiceException()
        End If
    End Sub

    Public Shared Function RequestList() As DataTable
        Return Mapper.GetRoleList()
    End Function

    Public Shared Function RequestList(ByVal queryUser As User) As DataTable
        Return Mapper.GetRoleList()
    End Function

End Class
#End If
