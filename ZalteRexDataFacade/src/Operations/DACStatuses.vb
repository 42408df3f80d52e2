' Persists default status definitions held in DD_Statuses, keyed by ID, and answers questions
' about them through stored commands on its own StorageProxy. Insert relies on GetMaxNumber to
' give a new status the next number within its type before the status is written. Update and
' Delete report failure as False instead of raising. Lists come back as the first table of the
' command's DataSet.
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Entities
Imports System.Data

Namespace Operations

    Public Class DACStatuses
        Inherits MapperBase

        Private storage As StorageProxy = StorageProxy.Storage

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.StatusCollection"
            End Get
        End Property
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Status"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "ID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "DD_Statuses"
            End Get
        End Property
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(ZalteRex.BusinessLogic.Entities.Status)
            End Get
        End Property

        Public Function CanRemoveStatus(ByVal statusName As String, ByVal statusType As String) As Boolean

            ' The command's result is turned into a Boolean by late-bound conversion, so whatever
            ' the command yields must convert to True or False.
            Return storage.ExecuteCommand("sp_CanRemoveDDStatus", statusName, statusType)
        End Function

        Public Function GetMaxNumber(ByVal astrType As String) As Integer
            Dim maxNumber As Object = storage.ExecuteCommand("sp_GetMaxStatusNumber", astrType)
            ' A DBNull maximum gives 0, so Insert then numbers the new status 1.
            If maxNumber Is DBNull.Value Then Return 0
            Return CType(maxNumber, Integer)
        End Function


        Public Function Update(ByVal statusName As String, ByVal statusNumber As Integer, ByVal treatAsCompleted As Boolean, ByVal statusID As Integer) As Boolean

            ' Any exception from the command is swallowed and reported as False, so the caller
            ' gets no error detail.
            Try
                storage.ExecuteCommand("sp_UpdateDefStatuses", statusName, statusNumber, treatAsCompleted, statusID)
            Catch
                Return False
            End Try

            Return True
        End Function

        Public Function Insert(ByRef aobjSt As Object) As Boolean
            Dim statusTypeName As String = ""
            ' aobjSt is late bound, so its members are resolved at run time. StatusType codes 0 to
            ' 3 choose the type name that is passed to GetMaxNumber.
            Select Case aobjSt.StatusType
                Case 0
                    statusTypeName = "Task"
                Case 1
                    statusTypeName = "Bug"
                Case 2
                    statusTypeName = "Request"
                Case 3
                    statusTypeName = "Project"
            End Select

            ' Takes the next number after the current highest for the type, e.g. a maximum of 5
            ' gives 6. The number is written back into the caller's object before the add command
            ' runs.
            aobjSt.Number = GetMaxNumber(statusTypeName) + 1
            aobjSt.StatusID = storage.ExecuteCommand("sp_AddDefStatuses", aobjSt.Name, aobjSt.Number, aobjSt.StatusTypeDescriptor, aobjSt.TreatAsCompleted)
            ' The ID returned by the add command is stored on the object, and any value not above
            ' 0 counts as a failed insert.
            Return (aobjSt.StatusID > 0)

        End Function

        ''' <summary>
        ''' Passes the ID, name and type to the delete command. As in Update, any exception becomes
        ''' False.
        ''' </summary>
        Public Function Delete(ByRef aobjSt As Status) As Boolean
            Try
                storage.ExecuteCommand("sp_DelDefStatus", aobjSt.StatusID, aobjSt.Name, aobjSt.StatusType)
            Catch
                Return False
            End Try
            Return True
        End Function

        Public Function GetStatusList() As DataTable

            Dim r As DataSet
            r = storage.ExecuteCommand("sp_GetDefaultStatuses")
            Return r.Tables(0)
        End Function

        Public Function RequestStatusNamesList(ByVal statType As Status.StatusFields) As DataTable
            ' ToString on the enum passes the member's name, not its numeric value, to the
            ' command.
            Dim r As DataSet = storage.ExecuteCommand("sp_GetStatusNamesList", statType.ToString())
            Return r.Tables(0)
        End Function
    End Class

End Namespace
