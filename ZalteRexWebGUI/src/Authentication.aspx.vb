Namespace Default_aspx
    ''' <summary>
    ''' The login page (Authentication.aspx, the forms loginUrl): its External button signs in.
    ''' </summary>
    Partial Public Class AdminLogin
        Inherits System.Web.UI.Page
    End Class
End Namespace
