' A mapper for actions kept in NF_Actions. Its overrides name the table, the key column and the
' entity and collection types as fully qualified strings. GetAllActions reads the whole table
' through the shared storage proxy.
Imports Solvetix.Core
Namespace Operations
    Public Class DACActions
        Inherits Solvetix.Core.Mapping.MapperBase
        Public Sub New()
            MyBase.New()
        End Sub
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.ActionCollection"
            End Get
        End Property
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Action"
            End Get
        End Property
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "ActionID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "NF_Actions"
            End Get
        End Property

        ''' <summary>
        ''' A single proxy shared by all instances, set when the class is first initialised.
        ''' </summary>
        Private Shared storage As StorageProxy = StorageProxy.Storage

        Public Function GetAllActions() As DataTable
            ' The SQL goes through the TextCommand entry with an empty parameter array, and only
            ' the first result table is returned.
            Dim result As DataSet = storage.ExecuteCommand("TextCommand", "SELECT * FROM NF_Actions", New Object() {})
            Return result.Tables(0)
        End Function
    End Class
End Namespace
