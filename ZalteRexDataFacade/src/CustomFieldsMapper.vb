' Fills an entity's metadata-defined custom fields from a data row, after the base mapper has set
' the ordinary properties; mappers derived from this class get the step for free.
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Mapping
Imports System.Data
Public MustInherit Class CustomFieldsMapper
    Inherits MapperBase
    Public Sub New()
    End Sub
    Protected Overrides Sub AssignPropertyValuesFromDR(ByVal dr As System.Data.DataRow, ByRef obj As Object)
        MyBase.AssignPropertyValuesFromDR(dr, obj)

        ' Reading the Current version of a deleted DataRow throws, so the version is chosen before
        ' any field is read.
        Dim recordVersionToUse As DataRowVersion = DataRowVersion.Current
        'if row was deleted, use original values

        If dr.RowState = DataRowState.Deleted Then
            recordVersionToUse = DataRowVersion.Original
        End If
        If Not obj.GetType().IsSubclassOf(GetType(Entity)) Then
            Exit Sub
        End If
        Dim ent As Entity = DirectCast(obj, Entity)
        ' Zero means the entity has no metadata entity, so there are no custom fields to copy.
        If ent.MDEntityID = 0 Then
            Exit Sub
        End If
        Dim fieldDesc As Solvetix.Core.Metadata.FieldDesc
        For Each fieldDesc In Solvetix.Core.Metadata.MDService.GetFieldsList(ent.MDEntityID)
            ' Every listed field needs a column of the same name in the row, or the read throws.
            ent.CustomFieldByName(fieldDesc.FieldName) = dr.Item(fieldDesc.FieldName, recordVersionToUse)
        Next
    End Sub
End Class
