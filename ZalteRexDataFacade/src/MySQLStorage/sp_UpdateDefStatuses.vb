' Updates one default status row in DD_Statuses and flushes mapped Status objects after a
' successful write.
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities

Namespace MySQLStorage

#Region " Commands "

Public Class sp_UpdateDefStatuses

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_UpdateDefStatuses")
    End Sub

    Private Sub updateStat() Handles MyBase.OnExecute
        Dim Query As String = "UPDATE DD_Statuses SET StatusName = ?, Number = ?, TreatAsCompleted = ? WHERE ID = ?"

        ' Only Params(0) to (3) are copied, bound as StatusName, Number, TreatAsCompleted and the
        ' row ID. A result equal to False sets the output to False and skips the flush.
        If (Provider.ExecuteNonQuery(Provider.GetGenericCommand(Query, New Object() {CType(Params, Object())(0), CType(Params, Object())(1), CType(Params, Object())(2), CType(Params, Object())(3)})) = False) Then
            SetOutput(False)
        Else
            MapperRegistry.FlushObjects(GetType(Status))
        End If
    End Sub

End Class

#End Region

End Namespace
