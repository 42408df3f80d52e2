Imports System.Web.SessionState
Imports System.Web.Security
Imports System.Security.Principal
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.Web.Security
Imports Solvetix.Core
Imports Solvetix.Core.Metadata
Imports System.Threading

''' <summary>
''' Application-level handlers: per-request configuration and culture setup, rebuilding the role
''' cookie into a CustomPrincipal, resetting demo data at session end, and routing database errors
''' to the error page.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication


#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' Custom fields are prepared once per application start, before the first request is
        ' handled.
        Tools._hack_InitCustomFields()

        'Enable Notifications
        Dim s As NotificationService = NotificationService.Instance

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        Try
            ' Loading SolvetixConfig on each request surfaces a license failure, which is
            ' recognized three InnerException levels down and sent to LicFail.aspx; any other
            ' failure is kept in Application("_exc") for ErrorPage.aspx.
            System.Configuration.ConfigurationSettings.GetConfig("SolvetixConfig")
        Catch ex As Exception
            If (ex.InnerException.InnerException.InnerException.GetType.Equals(GetType(ZalteRex.Licensing.LicenseViolationException))) Then

                Server.Transfer("LicFail.aspx?id=1")
            Else
                Application("_exc") = ex
                Server.Transfer("ErrorPage.aspx?id=1")
            End If
        End Try

        ' Loaded outside any Try, so a failure here goes to the application error handlers.
        System.Configuration.ConfigurationSettings.GetConfig("ZalteRexConfig")

        Try

            If Request.UserLanguages IsNot Nothing Then
                ' The culture follows the browser's first preferred language, and
                ' CreateSpecificCulture turns a neutral tag such as "de" into a specific culture;
                ' with no languages sent, or a rejected tag, en-us is used.
                Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(Request.UserLanguages(0))
            Else
                Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-us")

            End If
            ' The UI culture mirrors the formatting culture.
            Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture

        Catch ex As Exception
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-us")
        End Try
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        Dim Roles As String = String.Empty
        'traslate url & windows auth to form auth
        If String.Compare(Server.MapPath(Request.CurrentExecutionFilePath), Server.MapPath("ErrorPage.aspx")) = 0 Then
            'server.Transfer results in an AuthorizeRequest
            Exit Sub
        End If

        ' The roles cookie carries an encrypted forms ticket whose UserData is
        ' "UserID;RoleID;DisplayName".
        If (Request.IsAuthenticated) Then
            Dim recreate As Boolean = False
            ' The cookie is rebuilt when it is missing, empty, or was issued for a different
            ' identity, such as after another user signs in from the same browser.
            If IsNothing(Request.Cookies(ZalteRex.Web.Security.Global.UserRoles)) Then
                recreate = True
            Else
                If Request.Cookies(ZalteRex.Web.Security.Global.UserRoles).Value = "" Then
                    recreate = True
                ElseIf FormsAuthentication.Decrypt(Request.Cookies(ZalteRex.Web.Security.Global.UserRoles).Value).Name <> Context.User.Identity.Name Then
                    recreate = True
                End If
            End If

            If recreate Then
                Dim s As System.Data.DataTable = UserService.Mapper.GetUserList()
                Dim currentUser As ZalteRex.BusinessLogic.Entities.User = Nothing

                ' Single quotes are doubled so the name forms a valid RowFilter literal, and the
                ' list lookup confirms the user exists before the full user is loaded.
                s.DefaultView.RowFilter = "UserName = '" & Replace(Context.User.Identity.Name, "'", "''") & "'"

                If s.DefaultView.Count > 0 Then
                    currentUser = UserService.GetUserByName(Context.User.Identity.Name)
                End If

                ' Unknown users are transferred to the access-denied page.
                If currentUser Is Nothing Then Server.Transfer("AccessDenied.aspx?id=1")
                Roles &= currentUser.UserID & ";" & currentUser.RoleID & ";" & currentUser.DisplayName

                ' The ticket is valid for one hour and is not persistent, while the cookie itself
                ' expires after one minute, so the database lookup repeats about that often.
                Dim fttckt As New FormsAuthenticationTicket(1, User.Identity.Name, DateTime.Now, DateTime.Now.AddHours(1), False, Roles)
                'encrypt the cookie for transport 
                Dim strCookie As String = FormsAuthentication.Encrypt(fttckt)
                Response.Cookies(ZalteRex.Web.Security.Global.UserRoles).Value = strCookie
                Response.Cookies(ZalteRex.Web.Security.Global.UserRoles).Path = "/"
                ''expire the cookie the sooner
                Response.Cookies(ZalteRex.Web.Security.Global.UserRoles).Expires = DateTime.Now.AddMinutes(1)
                Context.User = New CustomPrincipal(User.Identity, currentUser.UserID, CStr(currentUser.RoleID), currentUser.DisplayName)
            Else
                Dim e1 As System.Web.Security.FormsAuthenticationTicket = FormsAuthentication.Decrypt(Context.Request.Cookies(ZalteRex.Web.Security.Global.UserRoles).Value)
                Roles = e1.UserData
                ' For example, UserData "12;3;Admin" gives UserID 12, role "3" and display name
                ' "Admin".
                Dim Parser() As String = Roles.Split(CChar(";"))
                Context.User = New CustomPrincipal(User.Identity, Convert.ToInt32(Parser(0).ToString), Parser(1).ToString, Parser(2).ToString)
            End If
        End If
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' On demo installs only, each ended session clears the field cache, restores the default
        ' data through ep_RestoreDefData, and then clears cached items.
        If ZalteRex.Common.Configuration.IsDemo Then
            MDService.ResetFieldCache()

            Dim s As New SqlClient.SqlCommand
            Dim con As New SqlClient.SqlConnection(Solvetix.Core.Configuration.ConnectionString)
            s.CommandType = CommandType.StoredProcedure
            s.CommandText = "ep_RestoreDefData"
            s.Connection = con
            Try
                con.Open()
                s.ExecuteNonQuery()
            Catch ex As Exception
                ' A failure is rethrown with the original exception as its inner exception, and
                ' Finally still closes the connection.
                Throw New Exception("Demo stored procedure ep_RestoreDefData failed", ex)
            Finally
                con.Close()
            End Try
            ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()
        End If
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub Global_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Error
        ' The last error is kept in application state, and its InnerException chain is then
        ' searched.
        Application("_ERROR") = Server.GetLastError

        Dim ex As Exception = Server.GetLastError()
        If ex IsNot Nothing Then
            Dim i As Exception = ex
            Dim blnhaserror As Boolean = False
            ' The search stops at the first SqlException or at the end of the chain; any
            ' SqlException sends the user to ErrorPage.aspx with id 5.
            Do
                If TypeOf (i) Is System.Data.SqlClient.SqlException Then
                    blnhaserror = True
                End If
                i = i.InnerException
            Loop Until i Is Nothing Or blnhaserror = True
            If (blnhaserror) Then
                Response.Redirect("ErrorPage.aspx?id=5")
            End If
        End If
    End Sub


End Class
