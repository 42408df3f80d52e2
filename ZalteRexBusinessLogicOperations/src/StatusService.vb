' Reads statuses through the mapper registered for Status. It builds the full StatusCollection,
' asks whether a status can be removed, and finds a single status by type together with its name
' or number. Lookups match StatusTypeDescriptor against the text name of the StatusFields value.
Imports ZalteRex.DataFacade
Imports ZalteRex.Common
Imports ZalteRex.Common.Constants
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core


#If (COMPACTFX = 0) Then

Public Class StatusService

       Public Shared ReadOnly Property Mapper() As DataFacade.Operations.DACStatuses
           Get
               Return DirectCast(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Status)), DataFacade.Operations.DACStatuses)
           End Get
       End Property

       ''' <summary>
       ''' Unlike the rest of the class, this is an instance method. The mapper turns each row into
       ''' a Status, and then the row's column values are copied onto it.
       ''' </summary>
       Public Function RequestList() As StatusCollection
           Dim dt As DataTable = Mapper.GetStatusList()
           Dim res As New StatusCollection

           For Each dr As DataRow In dt.Rows
               Dim stat As Status = CType(Mapper.CreateObject(dr), Status)
               MapperHelper.AssignPropertyValuesFromDR(dr, stat)
               res.Add(stat)
           Next

           Return res
       End Function

       ''' <summary>
       ''' The mapper decides removal from the status name and type descriptor.
       ''' </summary>
       Public Shared Function CanDelete(ByVal stat As Status) As Boolean
           Return Mapper.CanRemoveStatus(stat.Name, stat.StatusTypeDescriptor)
       End Function

       Public Shared Function GetStatusByName(ByVal [type] As Status.StatusFields, ByVal statusName As String) As Status
           Return CType(Mapper.Find(GetType(Status), New PropertyDescriptionEntry("StatusTypeDescriptor", [type].ToString()), New PropertyDescriptionEntry("Name", statusName)), Status)
       End Function

       Public Shared Function GetStatusByNumber(ByVal [type] As Status.StatusFields, ByVal statusNumber As Integer) As Status
           Return CType(Mapper.Find(GetType(Status), New PropertyDescriptionEntry("StatusTypeDescriptor", [type].ToString()), New PropertyDescriptionEntry("Number", statusNumber)), Status)
       End Function

   End Class

#End If
