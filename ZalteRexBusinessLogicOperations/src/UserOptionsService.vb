Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports ZalteRex.DataFacade.Operations
Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Public Class UserOptionsService

    Shared ReadOnly Property Mapper() As DACUserOps
        Get
            ' Looks up the mapper registered for UserOptions on each read; DirectCast throws
            ' InvalidCastException if that mapper is not a DACUserOps.
            Return DirectCast(MapperRegistry.GetMapper(GetType(UserOptions)), DACUserOps)
        End Get
    End Property
End Class
