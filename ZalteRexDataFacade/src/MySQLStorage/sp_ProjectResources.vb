Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "


#End Region

End Namespace
