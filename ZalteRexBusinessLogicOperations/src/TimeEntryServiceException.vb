Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports ZalteRex.PermissionSystem.Service
Imports ZalteRex.Common
Imports Solvetix.Core
Imports Solvetix.Core.Mapping

Public Class TimeEntryServiceException
    Inherits ServiceException
    ''' <summary>
    ''' Takes no arguments and always passes the same fixed message to the ServiceException base, so
    ''' every instance carries identical text.
    ''' </summary>
    Public Sub New()
        MyBase.New("Error performing TimeEntryService operation")
    End Sub
End Class
