' Implements IFileHelper for web hosting by joining a file name to the physical folder that
' MapPath(".") gives for the current request, which must exist.
Imports Solvetix.Core.Interfaces
Imports System.web

Public Class WebFileHelper
	Implements Solvetix.Core.Interfaces.IFileHelper
	Private _util As HttpServerUtility
	Public Sub New()
		_util = HttpContext.Current.Server
	End Sub
	Public Function GetFilePath(ByVal fileName As String) As String Implements Solvetix.Core.Interfaces.IFileHelper.GetFilePath
		_util = HttpContext.Current.Server
		Return _util.MapPath(".") & "\" & fileName
	End Function
End Class
