' Maps role records in the TT_Roles table, keyed by RoleID, to Role objects through the mapper
' base, and reads role data through one shared StorageProxy. The two GetRoles overloads run the
' same stored command and turn each row into a Role with CreateObject. The other methods return a
' raw table or a scalar count without building any objects.
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Entities
Imports System.Data

Namespace Operations

    Public Class DACRoles
        Inherits MapperBase

        ''' <summary>
        ''' Shared, so every instance and the two Shared count methods use the same proxy taken from
        ''' StorageProxy.Storage.
        ''' </summary>
        Shared storage As StorageProxy = StorageProxy.Storage

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.RoleCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Role"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "RoleID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Roles"

            End Get
        End Property
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Role)
            End Get
        End Property

        ''' <summary>
        ''' Returns every row of the command's first table as a Role, in the order the rows come
        ''' back.
        ''' </summary>
        Public Function GetRoles() As RoleCollection
            Dim r As DataSet
            Dim aobjDR As DataRow
            Dim roles As New RoleCollection
            Dim tmpRole As Role
            r = storage.ExecuteCommand("TT_ListAllRoles")

            For Each aobjDR In r.Tables(0).Rows

                tmpRole = CreateObject(aobjDR)
                roles.Add(tmpRole)

            Next


            Return roles


        End Function

        ''' <summary>
        ''' Runs the same query as GetRoles(). When isViewerAllowed is False, the role whose Name
        ''' equals "Customer - Limited Access" is dropped after mapping, and every other row is kept
        ''' in query order.
        ''' </summary>
        Public Function GetRoles(ByVal isViewerAllowed As Boolean) As RoleCollection
            Dim r As DataSet
            Dim aobjDR As DataRow
            Dim roles As New RoleCollection
            Dim tmpRole As Role
            r = storage.ExecuteCommand("TT_ListAllRoles")

            For Each aobjDR In r.Tables(0).Rows

                tmpRole = CreateObject(aobjDR)
                If Not isViewerAllowed Then
                    If tmpRole.Name <> "Customer - Limited Access" Then
                        roles.Add(tmpRole)
                    End If
                Else
                    roles.Add(tmpRole)
                End If

            Next


            Return roles

        End Function

        ''' <summary>
        ''' Returns only the first table of the DataSet that the command yields, without mapping any
        ''' rows to Role objects.
        ''' </summary>
        Public Function GetRoleList() As DataTable
            Dim r As DataSet
            r = CType(storage.ExecuteCommand("XMLSourceCommand", "GetRoleList"), DataSet)
            Return r.Tables(0)

        End Function
        ''' <summary>
        ''' The scalar the command returns is converted with CInt, so a result that cannot be
        ''' converted raises an exception to the caller.
        ''' </summary>
        Public Shared Function GetUserCountByRole(ByVal roleID As Integer) As Integer
            Return CInt(storage.ExecuteCommand("sp_GetUserCountByRole", roleID))
        End Function
        Public Shared Function GetProjectMembersByRole(ByVal roleID As Integer) As Integer
            Return CInt(storage.ExecuteCommand("sp_GetProjectMembersByRole", roleID))
        End Function

    End Class

End Namespace
