' Maps default priorities in DD_Priorities and wraps stored procedures that list them, check
' whether one can be removed, and change them. Insert numbers a new priority one past the current
' maximum. Update and Delete report failure as False instead of throwing.
Imports System.Activator
Imports ZalteRex.BusinessLogic.Entities

Namespace Operations
Public Class DACPriorities
	Inherits Solvetix.Core.Mapping.MapperBase
    ''' <summary>
    ''' Unlike the other mappers, this proxy field belongs to each instance and is read when each
    ''' DACPriorities is created.
    ''' </summary>
    Private storage  As StorageProxy = StorageProxy.Storage

#Region " Generated code "
    Public Overrides ReadOnly Property PersistentCollectionType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.PriorityCollection"
        End Get
    End Property

    Public Overrides ReadOnly Property PersistentType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.Priority"
        End Get
    End Property

    Public Overrides ReadOnly Property PKName() As String
        Get
            Return "ID"
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "DD_Priorities"
        End Get
    End Property
    Public Overrides ReadOnly Property DomainObjectType() As System.Type
        Get
            Return GetType(Priority)
        End Get
    End Property

#End Region

	Public Function GetPrioritiesList() As DataTable
        Dim ds As DataSet = DirectCast(storage.ExecuteCommand("sp_GetDefaultPriorities"), DataSet)
        Return ds.Tables(0)
	End Function

    Public Function CanRemovePriority(ByVal priorityID As Integer) As Boolean
        Dim ret As Boolean = CBool(storage.ExecuteCommand("sp_CanRemoveDDPriority", priorityID))
        Return ret
    End Function

    Public Function GetMaxNumber() As Integer
        Return CInt(storage.ExecuteCommand("sp_GetMaxPRNumber"))
    End Function

	''' <summary>
	''' Any exception from the procedure is swallowed and reported as False. True only means the
	''' call returned without throwing.
	''' </summary>
	Public Function Update(ByVal priorityName As String, ByVal priorityID As Integer) As Boolean
		Try
            storage.ExecuteCommand("sp_UpdateDefPriority", priorityName, priorityID)
		Catch
			Return False
		End Try
		Return True
	End Function
	
	''' <summary>
	''' The argument is late-bound, so Number, Name and PriorityID are resolved at run time.
	''' Example: a current maximum of 4 gives Number 5. Success means the procedure returned an ID
	''' above zero.
	''' </summary>
	Public Function Insert(ByRef aobjPr As Object) As Boolean
        aobjPr.Number = GetMaxNumber() + 1
        aobjPr.PriorityID = storage.ExecuteCommand("sp_AddDefPriority", aobjPr.Number, aobjPr.Name)
        Return aobjPr.PriorityID > 0
	End Function

	Public Function Delete(ByRef aobjPr As Priority) As Boolean
		Try
            storage.ExecuteCommand("sp_DelDefPriority", aobjPr.PriorityID)
		Catch
			' As in Update, any exception becomes False.
			Return False
		End Try
		Return True
	End Function
		
End Class
End Namespace
