' Base class for web forms that keeps a per-session navigation history, page-scoped session values
' and several per-request housekeeping steps. Page_Load checks the configuration and starts
' profiling and SQL logging. It then binds the history list stored under "_navpages", sets
' no-cache headers and records the current URL through LoadPage, which can lead to a redirect for
' pending task copying. Only after that does it raise its own Load event, so derived pages run
' once the history exists. Page_PreRender rewrites control sizes into style attributes, registers
' the unload scripts, raises its own PreRender and issues the refresh key that IsRefreshed checks.
' GoBack, RemovePageFromHistory, ReloadPage and the iterator helpers all work on that one history
' list, so they need Page_Load to have run first.
Imports System.Web.UI.WebControls
Imports System
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Web.Security
Imports Solvetix.Core

Public Class NavigatedPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These events hide the base Page events, so a derived page that handles MyBase.PreRender or
    ''' MyBase.Load is called from Page_PreRender or Page_Load after this class has done its own
    ''' work.
    ''' </summary>
    Public Shadows Event PreRender(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Shadows Event Load(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "PageHistoryAndStorage"

    ''' <summary>
    ''' When True, Init and Unload write timestamps to the trace and PreRender adds debugAlertTime()
    ''' to the body's onload.
    ''' </summary>
    Private _showTimes As Boolean = False
    ''' <summary>
    ''' The same object that is held in Session("_navpages"); it stays Nothing until Page_Load
    ''' assigns it.
    ''' </summary>
    Private _pages As MyPageCollection
    Private _persStorage As PersistentStorage
    ''' <summary>
    ''' Body control supplied by the derived page; when it is Nothing, Page_PreRender registers none
    ''' of the button scripts.
    ''' </summary>
    Protected pageBody As System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub New()
        MyBase.New()
        ' The storage object is given this page instance.
        _persStorage = New PersistentStorage(Me)
    End Sub

    Public ReadOnly Property PageHistory() As MyPageCollection
        Get
            Return _pages
        End Get
    End Property

    Public ReadOnly Property Storage() As PersistentStorage
        Get
            Return _persStorage
        End Get
    End Property

    ' the main purpose - represent current user
    Public ReadOnly Property CurrentUser() As User
        Get
            ' Each read calls the user mapper's Find again with the ID from TTSecurity.GetUserID,
            ' so callers that need the user several times should keep it in a local variable.
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(TTSecurity.GetUserID), User)
        End Get
    End Property

    Public Sub UpdateCurrentUser()
        ' Hands the current user object to the mapper's Reread, which reads a fresh instance
        ' through CurrentUser first.
        Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)). _
            Reread(CType(Me.CurrentUser, Solvetix.Core.Interfaces.IDomainObject))
    End Sub

    ''' <summary>
    ''' Is Attachments functionality hasn't been disabled (in web.config)
    ''' </summary>
    Public ReadOnly Property AttachmentsAllowed() As Boolean
        Get
            ' In Database mode attachments are allowed only when UploadMode is "folder"; in any
            ' other mode they are allowed unless UploadMode is "disable". For example, Database
            ' with "disable" gives False, and a non-database mode with any other value gives True.
            If Configuration.Mode = Solvetix.Core.Configuration.StorageModeEnum.Database Then
                If Configuration.UploadMode = "folder" Then
                    Return True
                End If
                Return False
            Else
                If Configuration.UploadMode = "disable" Then
                    Return False
                End If
                Return True
            End If
        End Get
    End Property

#End Region

    Public ReadOnly Property RM() As IResourceProvider
        Get
            ' Delegates to the resource provider held by the configuration.
            Return Configuration.ResourceProvider
        End Get
    End Property

#Region "Navigation Code"

    Public ReadOnly Property IsGoingBack() As Boolean
        Get
            ' Any exception, such as reading the history before Page_Load has set _pages, gives
            ' False.
            Try
                Return _pages.Last.IsGoingBack
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Drops the current entry, marks the new last entry as going back and redirects to it. When
    ''' isGetLast is False, Session("goBackUrl") is preferred over the history URL. With no history,
    ''' or no entry before the current one, it goes to ProjectList.aspx. Response.Redirect ends the
    ''' response, so code after a call never runs.
    ''' </summary>
    Public Sub GoBack(ByVal isGetLast As Boolean)
        If Not _pages Is Nothing Then
            If Not _pages.Last.Prev Is Nothing Then
                _pages.Remove(_pages.Last)
                ' The flag is read back through IsGoingBack on the page that is being returned to.
                _pages.Last.IsGoingBack = True
                If isGetLast = True Then
                    Response.Redirect(_pages.Last.Url & _pages.Last.RequestParameters)
                Else
                    If Not Session("goBackUrl") Is Nothing Then
                        Response.Redirect(CStr(Session("goBackUrl")))
                    Else
                        Response.Redirect(_pages.Last.Url & _pages.Last.RequestParameters)
                    End If
                End If
            Else
                Response.Redirect("ProjectList.aspx")
            End If
        Else
            Response.Redirect("ProjectList.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Behaves like GoBack(True): it always returns to the previous history entry and never uses
    ''' Session("goBackUrl").
    ''' </summary>
    Public Sub GoBack()
        If Not _pages Is Nothing Then
            If Not _pages.Last.Prev Is Nothing Then
                _pages.Remove(_pages.Last)
                _pages.Last.IsGoingBack = True
                Response.Redirect(_pages.Last.Url & _pages.Last.RequestParameters)
            Else
                Response.Redirect("ProjectList.aspx")
            End If
        Else
            Response.Redirect("ProjectList.aspx")
        End If
    End Sub

    ''' <summary>
    ''' The session key is the full request URL, including the query, followed by "_" and the name.
    ''' So for request URL U and name "sort" the key is U &amp; "_sort", and the same name on a
    ''' different page or query string is stored separately.
    ''' </summary>
    Default Public Property PagePersistentObject(ByVal astrName As String) As Object
        Get
            Return Session(Request.Url.ToString & "_" & astrName)
        End Get
        Set(ByVal Value As Object)
            Session(Request.Url.ToString & "_" & astrName) = Value
        End Set
    End Property

    Protected Sub cleanupPagePersistentObjects()
        ' The keys are copied into an ArrayList first, because assigning session entries while
        ' enumerating Session.Keys directly would invalidate the enumerator.
        Dim lenum As IEnumerator = New ArrayList(Session.Keys).GetEnumerator
        Dim lentry As Object
        While lenum.MoveNext
            lentry = lenum.Current
            If TypeOf lentry Is String Then
                ' Matches any key that contains the current URL anywhere. So on "x.aspx?id=5" it
                ' also clears keys made on "x.aspx?id=55". Entries are set to Nothing rather than
                ' removed.
                If CType(lentry, String).IndexOf(Request.Url.ToString) > -1 Then
                    Session(CType(lentry, String)) = Nothing
                End If
            End If
        End While
    End Sub

#End Region

#Region "Grid Page Number storage"

    ''' <summary>
    ''' Remembered page number for each grid, looked up by grid ID when that grid binds.
    ''' </summary>
    Protected PoolGrids As New PoolGrigPageNumber
    ''' <summary>
    ''' Stores the wanted page for the grid and hooks its DataBinding, so PreBindGrid clamps the
    ''' page index when the grid is next bound. Each call adds another handler.
    ''' </summary>
    Public Sub SetPageGrid(ByVal PageNumber As Integer, ByVal destGrid As DataGrid)
        Dim li As PageNumber
        li.GridId = destGrid.ID
        li.Number = PageNumber
        PoolGrids.Add(li)
        AddHandler destGrid.DataBinding, AddressOf PreBindGrid
    End Sub

    Protected Sub PreBindGrid(ByVal obj As Object, ByVal args As EventArgs)
        Try
            If TypeOf obj Is DataGrid Then
                ' The DataSource must be a DataView; otherwise the cast throws, the exception is
                ' swallowed below and CurrentPageIndex stays unchanged.
                Dim nItemCount As Integer = CType(CType(obj, DataGrid).DataSource, DataView).Count
                Dim nPage As Integer = PoolGrids.GetPageNumber(CType(obj, DataGrid).ID)
                ' Clamps the stored page to the last existing page. With 25 rows and PageSize 10,
                ' Floor(24 / 10) = 2, so a stored 5 becomes 2. With 0 rows, Floor(-1 / 10) = -1
                ' and Max gives 0.
                CType(obj, DataGrid).CurrentPageIndex = CInt(Math.Max(0, Math.Min(nPage, Math.Floor((nItemCount - 1) / CType(obj, DataGrid).PageSize))))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Derived pages return False to skip the no-cache headers in Page_Load; Page_PreRender still
    ''' sets Response.Expires to 0.
    ''' </summary>
    Protected Overridable Function ExpiresImmediately() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A helper in Session("TaskIDStoCopy") that still holds task IDs sends every page except
    ''' TaskNav2 and TaskDetails to helper_copyTasks.aspx. On a TaskDetails postback with an empty
    ''' ID list and NeedToRedirect set, the flag is cleared first and the request goes to
    ''' TaskNav2.aspx. Pages are identified by the runtime type name ASP.NET gives them, compared in
    ''' lower case.
    ''' </summary>
    Private Sub ProcessCopyTasks(ByVal page As System.Web.UI.Page)
        If Session("TaskIDStoCopy") Is Nothing Then Exit Sub

        'get ids of tasks to copy from session
        Dim type As Type = page.GetType
        Dim helper As CopyTasksHelper = CType(Session("TaskIDStoCopy"), CopyTasksHelper)
        If Not helper Is Nothing Then
            If helper.TaskIDS.Count <> 0 And type.FullName.ToLower <> "asp.tasknav2_aspx" And type.FullName.ToLower <> "asp.taskdetails_aspx" Then
                Response.Redirect("helper_copyTasks.aspx")
            Else
                If type.FullName.ToLower = "asp.taskdetails_aspx" And helper.NeedToRedirect And helper.TaskIDS.Count = 0 And IsPostBack Then
                    helper.NeedToRedirect = False
                    Response.Redirect("TaskNav2.aspx")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the history from the current request. A new path is appended. The same path with a
    ''' different query is appended unless the last entry is an iterated page; in that case only its
    ''' query is replaced, so stepping through objects keeps one entry. The same path and query,
    ''' such as a postback, changes nothing. Requests with a "callback" parameter never change the
    ''' history. Needs _pages to be set by Page_Load.
    ''' </summary>
    Public Sub LoadPage()
        Dim pd As New PageDescription
        ' The path is stored lowercased and without the query; ReloadPage and RemoveFromNavHistory
        ' compare against the same form.
        pd.Url = Me.Request.Url.AbsolutePath.ToLower
        pd.RequestParameters = Me.Request.Url.Query
        ' Request(...) searches the query string, form, cookies and server variables, so a
        ' "callback" value from any of them counts.
        Dim callback As String = Request("callback")

        ' check last page and call of "my" function, that are coming from other pages with iframe (like agenda)
        If Not _pages.Last Is Nothing Then
            If _pages.Last.Url <> pd.Url And callback Is Nothing Then
                _pages.Add(pd)
            ElseIf _pages.Last.Url = pd.Url And _pages.Last.RequestParameters <> pd.RequestParameters And _pages.Last.IsIteratedPage = False And callback Is Nothing Then
                _pages.Add(pd)
            ElseIf _pages.Last.Url = pd.Url And _pages.Last.IsIteratedPage = True And callback Is Nothing Then
                _pages.Last.RequestParameters = pd.RequestParameters
            End If
        Else
            _pages.Add(pd)
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Try to retrieve the configurations
        ' If the license is violated: Server.Transfer("LicFail.aspx?id=1")
        Try
            ' Reading both sections runs their handlers. A license violation arrives as the
            ' InnerException of a ConfigurationException and transfers to LicFail.aspx; any other
            ' configuration error is rethrown.
            System.Configuration.ConfigurationSettings.GetConfig("SolvetixConfig")
            System.Configuration.ConfigurationSettings.GetConfig("ZalteRexConfig")
        Catch nce As System.Configuration.ConfigurationException
            If nce.InnerException IsNot Nothing AndAlso nce.InnerException.GetType.Equals(GetType(Licensing.LicenseViolationException)) Then
                Server.Transfer("LicFail.aspx?id=1")
            Else
                Throw
            End If
        End Try

        ' Profiling started here is stopped and dumped in Page_Unload.
        Profiler.Start("Code", Me.GetType.Name)
        ' The session's SQL log is cleared on every request, so the dump in Page_Unload covers
        ' only this request.
        Solvetix.Core.Configuration.Provider.RequestLogging(SqlLog, True)
        SyncLock GetType(SqlLogEntry)
            SqlLog.Log.Clear()
        End SyncLock

        ' The history is created once per session and stored by reference, so later changes to
        ' _pages are kept with the session without reassigning it.
        If Session("_navpages") Is Nothing Then
            _pages = New MyPageCollection
            Session("_navpages") = CType(_pages, Object)
        Else
            _pages = CType(Session("_navpages"), MyPageCollection)
        End If

        If ExpiresImmediately() Then
            Response.Expires = 0
            Response.Cache.SetNoStore()
            Response.AppendHeader("Pragma", "no-cache")
        End If

        ' LoadPage runs before ProcessCopyTasks and before derived Load handlers, so they see the
        ' current page as the last history entry.
        LoadPage()
        ProcessCopyTasks(Me)

        RaiseEvent Load(sender, e)
    End Sub

#End Region

#Region "FixControls"

    ''' <summary>
    ''' Kept in Session, so it is shared by every page of the session and is created on first read.
    ''' </summary>
    Private Property ServerSideRefreshKey() As Guid
        Set(ByVal Value As Guid)
            Session(refreshGuidKey) = Value
        End Set
        Get
            If Session(refreshGuidKey) Is Nothing Then
                Session(refreshGuidKey) = Guid.NewGuid
            End If
            Return CType(Session(refreshGuidKey), Guid)
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState, so it travels with the rendered form and comes back on its postback.
    ''' </summary>
    Private Property ClientSideRefreshKey() As Guid
        Set(ByVal Value As Guid)
            ViewState(refreshGuidKey) = Value
        End Set
        Get
            If ViewState(refreshGuidKey) Is Nothing Then
                ViewState(refreshGuidKey) = Guid.NewGuid
            End If
            Return CType(ViewState(refreshGuidKey), Guid)
        End Get
    End Property

    ' When a postback page is refreshed (an F5 press) then IsPostBack
    ' will be true but the client-side refresh key will stored from a 
    ' Post-back whilst the server-side refresh key will be from last 
    ' time the page was requested without Post-back. So without a 
    ' refresh the Refresh Guids will match (well they should by all 
    ' laws of Guids).
    ' 
    ' This companion property comes in really handy when used on a
    ' control event like a button click to check that it is not due
    ' to a page refresh.

    Private Const refreshGuidKey As String = "_REFRESHGUID"
    ''' <summary>
    ''' Must be read before Page_PreRender resets both keys. Because the server key is shared by the
    ''' session, rendering any other page in between also makes the next postback here count as
    ''' refreshed.
    ''' </summary>
    Protected ReadOnly Property IsRefreshed()
        Get
            Return IsPostBack AndAlso ServerSideRefreshKey.CompareTo(ClientSideRefreshKey) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Copies Width and Height into an inline style only when the control has no style attribute.
    ''' Pixel units get "px" and any other unit type gets "%"; when both sizes are 0 nothing is
    ''' added. Grids get their CssClass copied into class attributes. Each child control is then
    ''' processed recursively, whatever its type.
    ''' </summary>
    Private Sub FixControl(ByRef ct As System.Web.UI.Control)
        If TypeOf ct Is TextBox Then
            Dim tb As TextBox = CType(ct, TextBox)
            If tb.Attributes("style") Is Nothing Then
                ' Examples: Width 200px with Height 0 gives "WIDTH:200px;", and Height 30px with
                ' Width 0 gives "HEIGHT:30px" without a trailing semicolon.
                If Not tb.Height.Value = 0 And Not tb.Width.Value = 0 Then
                    tb.Attributes.Add("style", String.Format("WIDTH:{0}{1}; HEIGHT:{2}{3}", _
                        tb.Width.Value, _
                        IIf(tb.Width.Type = UnitType.Pixel, "px", "%"), _
                        tb.Height.Value, _
                        IIf(tb.Height.Type = UnitType.Pixel, "px", "%")))
                Else
                    If Not tb.Height.Value = 0 And tb.Width.Value = 0 Then
                        tb.Attributes.Add("style", String.Format("HEIGHT:{0}{1}", _
                            tb.Height.Value, _
                            IIf(tb.Height.Type = UnitType.Pixel, "px", "%")))
                    Else
                        If Not tb.Width.Value = 0 And tb.Height.Value = 0 Then
                            tb.Attributes.Add("style", String.Format("WIDTH:{0}{1};", _
                            tb.Width.Value, _
                            IIf(tb.Width.Type = UnitType.Pixel, "px", "%")))
                        End If
                    End If
                End If
            End If
        ElseIf TypeOf ct Is ListBox Then
            Dim lb As ListBox = CType(ct, ListBox)
            If lb.Attributes("style") Is Nothing Then
                If Not lb.Height.Value = 0 And Not lb.Width.Value = 0 Then
                    lb.Attributes.Add("style", String.Format("WIDTH:{0}{1}; HEIGHT:{2}{3}", _
                        lb.Width.Value, _
                        IIf(lb.Width.Type = UnitType.Pixel, "px", "%"), _
                        lb.Height.Value, _
                        IIf(lb.Height.Type = UnitType.Pixel, "px", "%")))
                Else
                    If Not lb.Height.Value = 0 And lb.Width.Value = 0 Then
                        lb.Attributes.Add("style", String.Format("HEIGHT:{0}{1}", _
                            lb.Height.Value, _
                            IIf(lb.Height.Type = UnitType.Pixel, "px", "%")))
                    Else
                        If Not lb.Width.Value = 0 And lb.Height.Value = 0 Then
                            lb.Attributes.Add("style", String.Format("WIDTH:{0}{1};", _
                            lb.Width.Value, _
                            IIf(lb.Width.Type = UnitType.Pixel, "px", "%")))
                        End If
                    End If
                End If
            End If
        ElseIf TypeOf ct Is DropDownList Then
            Dim ddl As DropDownList = CType(ct, DropDownList)
            If ddl.Attributes("style") Is Nothing Then
                If Not ddl.Height.Value = 0 And Not ddl.Width.Value = 0 Then
                    ddl.Attributes.Add("style", String.Format("WIDTH:{0}{1}; HEIGHT:{2}{3}", _
                        ddl.Width.Value, _
                        IIf(ddl.Width.Type = UnitType.Pixel, "px", "%"), _
                        ddl.Height.Value, _
                        IIf(ddl.Height.Type = UnitType.Pixel, "px", "%")))
                Else
                    If Not ddl.Height.Value = 0 And ddl.Width.Value = 0 Then
                        ddl.Attributes.Add("style", String.Format("HEIGHT:{0}{1}", _
                            ddl.Height.Value, _
                            IIf(ddl.Height.Type = UnitType.Pixel, "px", "%")))
                    Else
                        If Not ddl.Width.Value = 0 And ddl.Height.Value = 0 Then
                            ddl.Attributes.Add("style", String.Format("WIDTH:{0}{1};", _
                            ddl.Width.Value, _
                            IIf(ddl.Width.Type = UnitType.Pixel, "px", "%")))
                        End If
                    End If
                End If
            End If
        ElseIf TypeOf ct Is DataGrid Then
            Dim dataGrid As DataGrid = CType(ct, DataGrid)
            ' The item classes are copied only on the pass that first sets the grid's own class.
            If dataGrid.Attributes("class") Is Nothing Then
                dataGrid.Attributes.Add("class", dataGrid.CssClass)

                For Each itm As DataGridItem In dataGrid.Items
                    If itm.Attributes("class") Is Nothing Then
                        itm.Attributes.Add("class", itm.CssClass)
                    End If
                Next
            End If
        End If

        For Each child As System.Web.UI.Control In ct.Controls
            FixControl(child)
        Next child

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' fix appearance (used css instead of inline style)
        For Each child As System.Web.UI.Control In Me.Controls
            FixControl(child)
        Next child


        Dim script As String = ""
        ' SetFlag sets the page's global flag to '2', which is the only state in which ProcessData
        ' goes on to disable buttons.
        Dim FlagsScript As String = "<script language=""Javascript"">" + vbCrLf _
                + "function SetFlag() {" + vbCrLf _
                + "flag='2'; } </script>"

        If Not pageBody Is Nothing Then
            ' Builds the ProcessData function with one disable statement per image button, closes
            ' it, then builds enableControls with the matching enable statements.
            script = processDataScriptBegin
            FindImageButtons(pageBody.Controls, script)
            script += processDataScriptEnd & enableControlsScriptBegin
            prepareEnableScript(pageBody.Controls, script)
            script += "}"

            script = scriptBlockBegin + script + scriptBlockEnd

            ' Each script key is registered at most once per page, and onbeforeunload is attached
            ' only together with the first registration.
            If Me.IsStartupScriptRegistered("startup") = False Then
                Me.RegisterStartupScript("startup", script)
                pageBody.Attributes.Add("onbeforeunload", "ProcessData();")
            End If
            If Me.IsStartupScriptRegistered("startup1") = False Then
                Me.RegisterStartupScript("startup1", FlagsScript)
            End If
        End If

        RaiseEvent PreRender(sender, e)

        ' Set on every response, whatever ExpiresImmediately returns.
        Response.Expires = 0
        If _showTimes Then
            pageBody.Attributes.Add("onload", "debugAlertTime()")
        End If

        ' The new key is issued after derived PreRender handlers, so IsRefreshed read during this
        ' request still compares against the previous key.
        Dim rfkey As Guid = Guid.NewGuid
        ServerSideRefreshKey = rfkey
        ClientSideRefreshKey = rfkey

    End Sub

    Const scriptBlockBegin As String = "<script language=""JavaScript"">" & vbNewLine
    Const scriptBlockEnd As String = "</script>"

    ''' <summary>
    ''' With flag '0' the first call only moves it to '1', and with '1' it returns at once. Any
    ''' other value, such as '2' from SetFlag, reaches the disable statements.
    ''' </summary>
    Const processDataScriptBegin As String = "function ProcessData() {" & vbNewLine & _
        "var el; " & vbNewLine & _
        "if (flag=='0') {flag='1'; return;} else {if (flag=='1') {return;} else {" & vbNewLine
    Const processDataScriptEnd As String = "}}}"

    Const enableControlsScriptBegin As String = "function enableControls() {var el;" & vbNewLine
    Const enableControlsScriptEnd As String = "}"

    ''' <summary>
    ''' Matches only the exact ImageButton and MyImageButton types, not other subclasses, and
    ''' searches depth-first through every child collection, using each ClientID.
    ''' </summary>
    Private Sub FindImageButtons(ByVal ct As System.Web.UI.ControlCollection, ByRef jscript As String)
        For Each child As System.Web.UI.Control In ct
            If child.GetType.Equals(GetType(SharedControls.MyImageButton)) Or child.GetType.Equals(GetType(ImageButton)) Then
                jscript += "el = document.getElementById('" & child.ClientID & "');" & Environment.NewLine
                jscript += "if(el != null) el.disabled = 'disabled'; " & Environment.NewLine
            End If
            FindImageButtons(child.Controls, jscript)
        Next
    End Sub

    ''' <summary>
    ''' Mirrors FindImageButtons over the same controls in the same order, clearing the disabled
    ''' attribute instead of setting it.
    ''' </summary>
    Private Sub prepareEnableScript(ByVal ct As System.Web.UI.ControlCollection, ByRef jscript As String)
        For Each child As System.Web.UI.Control In ct
            If child.GetType.Equals(GetType(SharedControls.MyImageButton)) Or child.GetType.Equals(GetType(ImageButton)) Then
                jscript += "el = document.getElementById('" & child.ClientID & "');" & Environment.NewLine
                jscript += "if(el != null) el.disabled = ''; " & Environment.NewLine
            End If
            prepareEnableScript(child.Controls, jscript)
        Next
    End Sub
#End Region

#Region "ErrorHandling"
    Private Sub Page_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Error
        ' The error is cleared so the default error page is not shown, then it is passed to
        ' ErrorPage.aspx through Session("_exc").
        Dim ex As System.Exception = Server.GetLastError()
        Server.ClearError()
        Session("_exc") = CType(ex, System.Exception)
        Server.Transfer("ErrorPage.aspx?id=3")
    End Sub
#End Region

#Region "Service"

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' Timestamps are written only when _showTimes is set.
        If _showTimes Then
            System.Diagnostics.Trace.WriteLine("profiler", "-->Page:" & Me.GetType.Name & " init at " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "." & Now.Millisecond)
        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Writes every SQL log entry of this request and the sum of their ApproxTime values to the
        ' trace, holding the log's SyncRoot while it reads.
        Profiler.StartItem("Page_Unload")
        Trace.Write("sqllog", "START COMMAND LOG DUMP ")

        Dim timeSum As Double = 0
        SyncLock SqlLog.Log.SyncRoot
            For Each entry As SqlLogEntry In SqlLog.Log
                Trace.Write("sqllog", entry.ToString)
                timeSum += entry.ApproxTime
            Next
            Trace.Write("sqllog", _
              String.Format( _
                "END COMMAND LOG DUMP. Total query number: {0} took {1} milliseconds", _
                SqlLog.Log.Count, _
                timeSum))
        End SyncLock

        Profiler.StopItem("Page_Unload")
        Trace.Write("profiler", Profiler.StopAndDump)
        If _showTimes Then
            System.Diagnostics.Trace.WriteLine("profiler", "-->Page:" & Me.GetType.Name & " unloaded at " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "." & Now.Millisecond)
        End If
    End Sub

    ''' <summary>
    ''' On the first GET only, sets up previous and next links from the PageIterator in
    ''' Session("pageit"). With no iterator the links are disabled. With an iterator of another type
    ''' they are hidden. Otherwise the current object becomes Current and each link points to its
    ''' neighbour's URL or is disabled at either end. On every request the last history entry is
    ''' then marked as iterated, so LoadPage replaces its query instead of appending.
    ''' </summary>
    Protected Sub InitObjectCardIterator(ByVal iteratorType As IteratedPage.PageTypeEnum, ByVal objectID As Integer, ByVal hlPrevs() As HyperLink, ByVal hlNexts() As HyperLink)
        If Not IsPostBack Then
            Dim pit As New PageIterator
            Dim itedPage As New IteratedPage

            If Not Session("pageit") Is Nothing Then
                pit = CType(Session("pageit"), PageIterator)

                If pit.PageType <> iteratorType Then
                    'current page is not iterated now
                    For Each hlPrev As HyperLink In hlPrevs
                        hlPrev.NavigateUrl = ""
                        hlPrev.Visible = False
                    Next
                    For Each hlNext As HyperLink In hlNexts
                        hlNext.NavigateUrl = ""
                        hlNext.Visible = False
                    Next
                Else
                    itedPage.ID = objectID
                    itedPage.PageIndex = pit.GetIndexByID(itedPage.ID)
                    itedPage.PageType = iteratorType
                    pit.Current = itedPage

                    For Each hlPrev As HyperLink In hlPrevs
                        hlPrev.Visible = True
                    Next
                    For Each hlNext As HyperLink In hlNexts
                        hlNext.Visible = True
                    Next
                    If Not pit.Next Is Nothing Then
                        ' The neighbours are read only after Current has been set to this object.
                        Dim strURL As String = NewObjectURL(objectID, pit.Next.ID)
                        For Each hlNext As HyperLink In hlNexts
                            hlNext.NavigateUrl = strURL
                            hlNext.Enabled = True
                        Next
                    Else
                        For Each hlNext As HyperLink In hlNexts
                            hlNext.NavigateUrl = ""
                            hlNext.Enabled = False
                        Next
                    End If
                    If Not pit.Prev Is Nothing Then
                        Dim strURL As String = NewObjectURL(objectID, pit.Prev.ID)
                        For Each hlPrev As HyperLink In hlPrevs
                            hlPrev.NavigateUrl = strURL
                            hlPrev.Enabled = True
                        Next
                    Else
                        For Each hlPrev As HyperLink In hlPrevs
                            hlPrev.NavigateUrl = ""
                            hlPrev.Enabled = False
                        Next
                    End If
                End If
            Else
                For Each hlPrev As HyperLink In hlPrevs
                    hlPrev.NavigateUrl = ""
                    hlPrev.Enabled = False
                Next
                For Each hlNext As HyperLink In hlNexts
                    hlNext.NavigateUrl = ""
                    hlNext.Enabled = False
                Next
            End If
        End If
        _pages.Last.IsIteratedPage = True
    End Sub

    Protected Function NewObjectURL(ByVal oldObjectID As Integer, ByVal newObjectID As Integer) As String
        ' Swaps the ID in the lowercased path and query, so "/x.aspx?id=5&tab=2" with new ID 7
        ' gives "/x.aspx?id=7&tab=2".
        Return Request.Url.PathAndQuery.ToLower.Replace("id=" & oldObjectID, "id=" & newObjectID)
    End Function

    'For debug purposes
    Protected ReadOnly Property SqlLog() As SqlCommandLog
        Get
            ' Created lazily, one per session.
            If Session("_sqlLog") Is Nothing Then
                Session("_sqlLog") = New SqlCommandLog
            End If
            Return CType(Session("_sqlLog"), SqlCommandLog)
        End Get
    End Property

    ''' <summary>
    ''' Removes earlier history entries whose path equals url and whose query matches the params in
    ''' order. For example, ("id=5", "tab") builds ".*?id=5.*?tab.*?". The params are used as regex
    ''' text without escaping. A ParamArray called without arguments is an empty array, which gives
    ''' "" and matches only an empty query. Only an explicit Nothing gives ".*", which matches any
    ''' query.
    ''' </summary>
    Protected Sub RemovePageFromHistory(ByVal url As String, ByVal ParamArray params() As String)

        Dim strSearch As String = ""
        If Not params Is Nothing AndAlso params.Length > 0 Then
            strSearch = String.Join(".*?", params)
            strSearch = ".*?" + strSearch + ".*?"
        Else
            If params Is Nothing Then
                strSearch = ".*"
            End If
        End If

        ' Locks the session-held list so that concurrent requests of one session do not change it
        ' at the same time.
        SyncLock _pages
            If _pages.Count > 1 Then
                Dim index As Integer
                Dim cnt As Integer
                Try
                    Dim idxPgsToRemove As ArrayList = New ArrayList()
                    ' Stops at Count - 2, so the last entry, the current page, is never removed.
                    For index = 0 To _pages.Count - 2
                        If (CType(_pages(index), PageDescription).Url.ToLower() = url.ToLower()) _
                            And (IsMatch(CType(_pages(index), PageDescription).RequestParameters, strSearch)) Then

                            idxPgsToRemove.Add(index)
                        End If
                    Next

                    If idxPgsToRemove.Count > 0 Then
                        ' Removes from the highest index down, so the indices still to be removed
                        ' stay valid.
                        For cnt = idxPgsToRemove.Count - 1 To 0 Step -1
                            _pages.RemoveAt(CType(idxPgsToRemove(cnt), Integer))
                        Next
                    End If

                Catch ex As Exception
                End Try
            End If
        End SyncLock

    End Sub

    Private Function IsMatch(ByVal source As String, ByVal strToSearch As String) As Boolean
        ' An empty pattern matches only an empty query. Other patterns are case-insensitive and
        ' unanchored, so they match anywhere in the source.
        If strToSearch = "" Then
            If source <> "" Then
                Return False
            Else
                Return True
            End If
        End If
        Dim rgx As System.Text.RegularExpressions.Regex = _
            New System.Text.RegularExpressions.Regex(strToSearch, _
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If (rgx.IsMatch(source)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Replaces the stored query of the last entry when that entry is this page, so GoBack later
    ''' returns with these parameters.
    ''' </summary>
    Protected Sub ReloadPage(ByVal requestParameters As String)
        If Not _pages Is Nothing AndAlso _pages.Count > 0 Then
            If _pages.Last.Url = Me.Request.Url.AbsolutePath.ToLower Then
                _pages.Last.RequestParameters = requestParameters
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes only the most recent entry whose path equals the current lowercased path.
    ''' </summary>
    Protected Sub RemoveFromNavHistory()
        Dim str As String = Request.Url.AbsolutePath.ToLower
        Dim i As Integer
        For i = _pages.Count - 1 To 0 Step -1
            If CType(_pages(i), PageDescription).Url = str Then
                _pages.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub

#End Region

End Class
