Imports ZalteRex.Common

''' <summary>
''' Localized user control (LocalizedControl) that also tells which control posted the form back.
''' </summary>
Public Class LocalizedUserControlBase
    Inherits LocalizedControl

    ''' <summary>
    ''' UniqueID of the control that posted back: __EVENTTARGET, or for an image button the name
    ''' its ".x" coordinate was posted under. Empty when the request is no postback.
    ''' </summary>
    Protected ReadOnly Property ClickID() As String
        Get
            Dim target As String = Request.Form("__EVENTTARGET")
            If target <> "" Then Return target
            For Each key As String In Request.Form.AllKeys
                If Not key Is Nothing AndAlso key.EndsWith(".x") Then Return key.Substring(0, key.Length - 2)
            Next
            Return ""
        End Get
    End Property
End Class
