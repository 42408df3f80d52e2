' Maps per-user options and the shared SMTP settings to storage commands run through the
' StorageProxy singleton. Per-user options are read cache-first under "uo" plus the user ID, and
' SaveUserOptions drops that key after writing so the cache and storage stay in step. Saving SMTP
' settings first reads the stored ones, so a blank password keeps the old value. Both save methods
' report a failed update as False instead of throwing.
Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities
Imports System.Data.SqlClient

Namespace Operations

	''' <summary>
	''' DAC for user options
	''' </summary>
	Public Class DACUserOps
		Inherits MapperBase

#Region " Runtime Proxy "

		''' <summary>
		''' One proxy is shared by every instance of this class and set when the class is first
		''' used.
		''' </summary>
		Private Shared storage As StorageProxy = StorageProxy.Storage

#End Region

#Region " Metadata "

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PersistentCollectionType() As String
			Get
				Throw New NotImplementedException("UserOptionsCollection is not implemented")
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PersistentType() As String
			Get
				Return "ZalteRex.BusinessLogic.Entities.UserOptions"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PKName() As String
			Get
				Return "OptionID"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property TableName() As String
			Get
				Return "TT_UserOps"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property DomainObjectType() As System.Type
			Get
				Return GetType(ZalteRex.BusinessLogic.Entities.UserOptions)
			End Get
		End Property

#End Region

		''' <summary>
		''' Returns True once the update command completes, and False if it throws; the read of the
		''' current settings catches its own errors.
		''' </summary>
		Public Function SaveSMTPSettings(ByVal name As String, ByVal address As String, ByVal smtp As String, ByVal accountName As String, ByVal accountPwd As String) As Boolean
			Try
				Dim nName As String, nAddress As String, nSmtp As String, nAccntName As String, nAccntPwd As String
				' Only the stored password is used here. If the read fails it comes back as "", so
				' a blank password then writes "".
				PopulateSMTPSettings(nName, nAddress, nSmtp, nAccntName, nAccntPwd)
				' Arguments go in the order server, account, password, name, address, which is not
				' the order of this method's parameters.
				storage.ExecuteCommand("sp_UpdateOptions", _
					smtp, accountName, IIf(accountPwd = String.Empty, nAccntPwd, accountPwd), name, address)
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

		''' <summary>
		''' If the update throws, the cached entry is not dropped and False is returned.
		''' </summary>
		Public Function SaveUserOptions(ByVal toolTips As Boolean, ByVal showComplPjs As Boolean, ByVal showCompleteTasks As Boolean, ByVal showWflHistory As Boolean, ByVal userID As Integer) As Boolean
			Try
				' The cached entry is dropped after the write, so the next GetOptionsForUser call
				' reloads from storage. The key must match the one built there, e.g. "uo42" for
				' user 42.
				storage.ExecuteCommand("sp_UpdateUserOptions", _
					toolTips, showComplPjs, showCompleteTasks, showWflHistory, userID)
				Common.Configuration.CacheProvider.InvalidateItem("uo" & userID.ToString)
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

		''' <summary>
		''' Reads only the first row of the options. If there is no row, all five outputs are reset
		''' to "", including any already assigned. A DBNull column reads as "".
		''' </summary>
		Public Shared Sub PopulateSMTPSettings(ByRef name As String, ByRef address As String, ByRef smtp As String, ByRef accountName As String, ByRef accountPwd As String)
			Try
				Dim ds As DataSet = storage.ExecuteCommand("sp_GetOptions")
				name = Convert.ToString(ds.Tables(0).Rows(0)("FromName"))
				address = Convert.ToString(ds.Tables(0).Rows(0)("FromAddress"))
				smtp = Convert.ToString(ds.Tables(0).Rows(0)("EmailServer"))
				accountName = Convert.ToString(ds.Tables(0).Rows(0)("EmailAccount"))
				accountPwd = Convert.ToString(ds.Tables(0).Rows(0)("EmailPassword"))
			Catch ex As Exception
				name = ""
				address = ""
				smtp = ""
				accountName = ""
				accountPwd = ""
			End Try
		End Sub


		''' <summary>
		''' Looks in the cache first; on a miss it loads the user's row, caches the mapped object
		''' and returns it.
		''' </summary>
		Public Function GetOptionsForUser(ByVal aiUserID As Integer) As UserOptions
			Dim key As String = "uo" & aiUserID.ToString
			' A cache miss gives Nothing, which sends the call on to storage.
			Dim uo As UserOptions = CType(Common.Configuration.CacheProvider.GetItem(key), UserOptions)
			If uo Is Nothing Then
				' Runs outside the Try, so a failing command reaches the caller without being
				' wrapped.
				Dim ds As DataSet = storage.ExecuteCommand("sp_GetUserOptions", aiUserID)
				Try
					' With no row, Rows(0) throws IndexOutOfRangeException, handled below. Nothing
					' is cached in that case, so a missing user is queried again on every call.
					uo = CType(CreateObject(ds.Tables(0).Rows(0)), UserOptions)
					Common.Configuration.CacheProvider.AddItem(key, uo)
					Return uo
				Catch ex As IndexOutOfRangeException
					' Turns the missing row into ObjectNotFoundException, naming this entity type
					' and the requested user ID.
					Throw New ObjectNotFoundException(Me.DomainObjectType, aiUserID, Me)
				Catch ex As Exception
					Throw
				End Try
			Else
				Return uo
			End If
		End Function

	End Class
End Namespace
