Imports Solvetix.Core.Data
Imports Solvetix.Core.Configuration
Imports Solvetix.Core
Imports System.Data.SqlClient
Imports Solvetix.QueryBuilder

''' <summary>
''' Provides management of command execution against XML/SQL Server
''' </summary>
''' <remarks>
''' It act as storage command execution router
''' </remarks>
Public Class StorageProxy

	''' <summary>
	''' Initializes a new instance of this class
	''' </summary>
	''' <remarks>
	''' This constructor is private because of Singleton pattern
	''' </remarks>
	Private Sub New()
	End Sub

	''' <summary>
	''' Created lazily on first access without a lock. The class holds no instance fields, so
	''' every instance behaves alike.
	''' </summary>
	Private Shared _instance As StorageProxy
	''' <summary>
	''' Returns an instance of StorageProxy class
	''' </summary>
	Public Shared ReadOnly Property Storage() As StorageProxy
		Get
			If _instance Is Nothing Then
				_instance = New StorageProxy
			End If
			Return _instance
		End Get
	End Property

	Public Shared ReadOnly Property Mode() As StorageModeEnum
		Get
			Return Configuration.StorageMode
		End Get
	End Property

	''' <summary>
	''' Executes given command
	''' </summary>
	''' <param name="spName">Command name</param>
	''' <param name="params">Array of parameters</param>
	''' <returns>
	''' Object containing command output
	''' </returns>
	Public Function ExecuteCommand(ByVal spName As String, ByVal ParamArray params() As Object) As Object
		Dim sql As SQLDataCommand
		' The command class is looked up by name in the MySQLStorage namespace,
		' case-insensitively and without throwing. "sp_GetOptions" resolves to
		' ZalteRex.DataFacade.MySQLStorage.sp_GetOptions. Without an assembly name, only
		' this assembly and mscorlib are searched.
		Dim typ As Type = Type.GetType("ZalteRex.DataFacade.MySQLStorage" & "." & spName, False, True)

		Dim log As New SqlLogEntry
		log.Category = spName
		log.CommandText = "see prev entry"
		log.ApproxTime = Environment.TickCount
		Try
			If Not typ Is Nothing Then
				sql = CType(System.Activator.CreateInstance(typ), SQLDataCommand)
				' The command gets its own array of the same length. With no parameters, this
				' is an empty array.
				Dim arr(params.Length - 1) As Object
				sql.Params = arr
				params.CopyTo(CType(sql.Params, Array), 0)
				sql.Execute()
				Return sql.Output
			Else
				' A name with no matching class fails here, and the log entry is still
				' written.
				Throw New NotImplementedException("Command class for " & spName & " is not implemented")
			End If
		Catch ex As Exception
			Throw ex
		Finally
			log.ApproxTime = Nothing
			' Written in Finally, so every run is logged, whether it succeeds, fails or names
			' an unknown command.
			Configuration.Provider.AddLog(log)
		End Try
	End Function

#Region " BLOBs support "


	''' <summary>
	''' Gets binary data from either XML or SQL server
	''' </summary>
	Public Function RouteBinaryDataGet(ByVal spName As String, ByVal ParamArray params As Object()) As Byte()
		' Both supported modes take the same path. Any other mode throws before a command is
		' looked up.
		Select Case Mode
			Case StorageModeEnum.MsSQL
				Return CType(ExecuteCommand(spName, params), Byte())
			Case StorageModeEnum.XML
				Return CType(ExecuteCommand(spName, params), Byte())
			Case Else
				Throw New MissingMethodException("GetBinaryData: not supported yet for current storage")
		End Select
	End Function

	''' <summary>
	''' Writes binary data into either XML or SQL server
	''' </summary>
	Public Function RouteBinaryDataWrite(ByVal spName As String, ByVal ParamArray params As Object()) As Boolean
		Select Case Mode
			Case StorageModeEnum.MsSQL
				Return CType(ExecuteCommand(spName, params), Boolean)
			Case StorageModeEnum.XML
				Return CType(ExecuteCommand(spName, params), Boolean)
			Case Else
				Throw New MissingMethodException("WriteBinaryData: not supported yet for current storage")
		End Select
	End Function

#End Region

End Class
