' Runs a text search over projects, tasks, bugs, requests and time entries and shows the hits in
' the Results grid. The chosen types and an optional creation-date range are packed into a bit
' mask (1, 2, 4, 8, 16 for the types, 32 for the date filter). PerformLookup passes the mask to
' SearchService.Find and stores it in session with the dates, so ChooseCheckBoxes can restore the
' form when the user comes back. The search text and grid page index are kept in
' PagePersistentObject for the same return path, and formatTitle and formatDescription build
' HTML-encoded text from a result, marking the search text.
Option Explicit On

Imports ZalteRex.Common.WebTools
Imports ZalteRex.Common.Tools
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Operations
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ZalteRex.BusinessLogic.Operations.Tools

Public Class Search
    Inherits LocalizedPage

    ''' <summary>
    ''' Filled by PerformLookup during the current request only; paging therefore runs the search
    ''' again instead of reusing it.
    ''' </summary>
    Dim dt As DataTable
    ''' <summary>
    ''' Sentence-ending characters that findStart and findEnd treat as boundaries.
    ''' </summary>
    Dim startTokens() As String = {".", "!", "?"}

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Kept in ViewState so the mode survives postbacks; if the key is missing, CInt gives 0, which
    ''' is SearchMode.Simple.
    ''' </summary>
    Private Property PageMode() As SearchMode
        Get
            Return CInt(ViewState("PageMode"))
        End Get
        Set(ByVal Value As SearchMode)
            ViewState("PageMode") = Value
        End Set
    End Property

    Dim _targets As Long = 0

    Property Targets() As Long
        Get
            ' A zero value is treated as unset, so the getter falls back to the mask saved in
            ' session by SaveSettingsIntoSession.
            If _targets = 0 AndAlso Not Session("targets") Is Nothing Then
                _targets = CLng(Session("targets"))
            End If
            Return _targets
        End Get
        Set(ByVal Value As Long)
            _targets = Value
        End Set
    End Property

    Private selectedPageIndexInternal As Integer = 0
    Private Property SelectedPageIndex() As Integer
        Get
            Return selectedPageIndexInternal
        End Get
        Set(ByVal Value As Integer)
            selectedPageIndexInternal = Value
        End Set
    End Property

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'in "simple" mode all checkboxes are "false" and all search is done
        'in "advanced" mode all checkboxes are loaded from session
        If Not IsPostBack Then
            PageMode = SearchMode.Advanced
        End If

        ' A fresh visit, not a return through history, starts with no remembered search text.
        If Not IsPostBack And Not IsGoingBack Then
            PagePersistentObject("LookFor.Text") = ""
        End If


        ' When the date filter is checked, the client script checks that From is not after To and
        ' that both dates are valid. It shows any problem in info_message and returns false to
        ' cancel the postback. Both dates are checked with the From control's date format.
        GoBtn.Attributes.Add("onclick", _
            "ClearMessage('info_message'); " & _
            "if (document.getElementById('" & chkDate.ClientID & "').checked)" & _
            "{ " & _
            "var b=false; " & _
            "var valTo=document.getElementById('" & dtTo.ClientID & "_textBoxDate').value" & _
            "; var valFrom = document.getElementById('" & dtFrom.ClientID & "_textBoxDate').value; " & _
            "if(!CompareDate(valFrom,valTo,'" & dtFrom.JSDateTimeFormat & "')){WriteMessage('info_message','Date \'From\' should be less than Date \'To\'.');b=true;} " & _
            "if(!ValidateDate(valFrom,'" & dtFrom.JSDateTimeFormat & "','" & GetLocalizedString("{WEEKEND_FROM_ERROR}") & "','info_message')){b=true;} " & _
            "if(!ValidateDate(valTo,'" & dtFrom.JSDateTimeFormat & "','" & GetLocalizedString("{WEEKEND_TO_ERROR}") & "','info_message')){b=true;} " & _
            "if(b){return false;}else{ClearMessage('info_message');};" & _
            "};")

        ' 15 sets bits 1+2+4+8, so the first visit checks projects, tasks, bugs and requests but
        ' not time entries. Going back resets the field to 0 so the getter restores the saved
        ' mask. A postback clears the session mask so ChooseCheckBoxes(0) leaves the posted
        ' checkbox states alone.
        If Not IsPostBack And Not IsGoingBack Then
            Targets = 15
        ElseIf IsGoingBack Then
            Targets = 0
        ElseIf IsPostBack Then
            Targets = 0
            Session("targets") = Nothing
        End If

        ChooseCheckBoxes(Targets)

        ' Without Option Strict, a missing session value compares equal to "", so this runs only
        ' when another page left search text. PerformLookup clears it afterwards, so it fires
        ' once.
        If Session("search_text") <> "" And Not IsPostBack Then
            LookFor.Text = CStr(Session("search_text"))
            PerformLookup(Me, New ImageClickEventArgs(0, 0))
        ElseIf Not IsPostBack AndAlso IsGoingBack And PagePersistentObject("LookFor.Text") <> "" Then
            LookFor.Text = CStr(PagePersistentObject("LookFor.Text"))
            If Not PagePersistentObject("Result.SelectedPageIndex") Is Nothing Then
                SelectedPageIndex = CInt(PagePersistentObject("Result.SelectedPageIndex"))
            End If
            PerformLookup(Me, New ImageClickEventArgs(0, 0))
        End If
    End Sub

    Private Sub ChooseCheckBoxes(ByVal targets As Long)
        ' Only sets boxes to checked, never clears them; each bit maps to one checkbox.
        If (targets And 1) <> 0 Then
            chkProjects.Checked = True
        End If

        If (targets And 2) <> 0 Then
            chkTasks.Checked = True
        End If

        If (targets And 4) <> 0 Then
            chkBugs.Checked = True
        End If

        If (targets And 8) <> 0 Then
            chkRequests.Checked = True
        End If

        If (targets And 16) <> 0 Then
            chkTE.Checked = True
        End If

        ' Bit 32 checks the date box only if at least one saved date exists in session.
        If (targets And 32) <> 0 Then
            Dim flag As Boolean = False
            'Set from and to Date
            If Session("fromDate") IsNot Nothing Then
                dtFrom.Date = CStr(Session("fromDate"))
                flag = True
            End If

            If Session("toDate") IsNot Nothing Then
                dtTo.Date = CStr(Session("toDate"))
                flag = True
            End If

            If flag Then
                chkDate.Checked = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores what ChooseCheckBoxes and the Targets getter read back when the user returns.
    ''' </summary>
    Private Sub SaveSettingsIntoSession(ByVal targets As Long, ByVal filters As SearchService.SearchFilters)
        Session("targets") = targets
        Session("fromDate") = filters.From
        Session("toDate") = filters.To
    End Sub

    Protected Function formatTitle(ByVal dr As DataRowView) As String
        Dim tmpTitle, tmpDate As String
        Dim pos As Integer
        Dim strOut As String

        tmpTitle = CStr(dr("Title"))
        ' The match position is found on the raw title, ignoring case.
        pos = InStr(tmpTitle, LookFor.Text, CompareMethod.Text)
        tmpDate = Server.HtmlEncode(CStr(dr("DateCreate")))
        Dim encodedLookFor As String = Server.HtmlEncode(LookFor.Text)
        tmpTitle = Server.HtmlEncode(tmpTitle)

        Select Case Convert.ToString(dr("ResType")).ToLower()
            Case "project"
                strOut = "<a href='ProjectDetails.aspx?id={0}'>Project: {1} "
            Case "task"
                strOut = "<a href='TaskDetails.aspx?id={0}'>Task: {1} "
            Case "bug"
                strOut = "<a href='TaskDetails.aspx?id={0}'>Bug: {1} "
            Case "request"
                strOut = "<a href='TaskDetails.aspx?id={0}'>Request: {1} "
            Case "time entry"
                strOut = "<a href='TEDetails.aspx?id={0}'>Time Entry: {1} "
        End Select

        strOut += "     Creation Date: {2}</a>"

        ' {0} is the ID, {1} the title and {2} the date. The encoded search text is wrapped in <i>
        ' by an exact-case Replace, so a match found only by the case-insensitive InStr is left
        ' unmarked.
        Return String.Format(strOut, dr("ID"), IIf(pos > 0, tmpTitle.Replace(encodedLookFor, "<i>" & encodedLookFor & "</i>"), tmpTitle), tmpDate)
    End Function

    ''' <summary>
    ''' Mid is 1-based, so pos 1 is the first character; a pos beyond the string yields "" and
    ''' matches no token.
    ''' </summary>
    Private Function lookupToken(ByVal srcStr As String, ByVal pos As Integer) As Boolean
        For Each token As String In startTokens
            If Mid(srcStr, pos, 1) = token Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Walks backward from startFrom and returns the position of the nearest '.', '!' or '?', or 1
    ''' if there is none.
    ''' </summary>
    Private Function findStart(ByVal srcStr As String, ByVal startFrom As Integer) As Integer
        If startFrom <= 1 Then Return 1
        Dim pos As Integer
        For pos = startFrom To 1 Step -1
            If lookupToken(srcStr, pos) Then Return pos
        Next
        Return 1
    End Function

    Private Function findEnd(ByVal srcStr As String, ByVal startFrom As Integer, ByVal searchFor As String) As Integer

        ' Returns the string length when the search text ends exactly at the last character.
        ' Otherwise it scans forward for the next boundary character, defaulting to the length.
        If startFrom + Len(searchFor) = Len(srcStr) Then Return Len(srcStr)
        Dim pos As Integer
        For pos = startFrom To Len(srcStr)
            If lookupToken(srcStr, pos) Then Return pos
        Next
        Return Len(srcStr)
    End Function

    ''' <summary>
    ''' Wraps every exact-case occurrence of searchText in red font tags; foundPos does not affect
    ''' the result.
    ''' </summary>
    Private Function Illuminate(ByVal searchText As String, ByVal destStr As String, ByVal foundPos As Integer)
        Dim fDestStr As String
        fDestStr = destStr.Replace(searchText, "<font color='red'>" + searchText + "</font>")
        Return fDestStr
    End Function

    Protected Function formatDescription(ByVal srcDscr As String) As String
        Dim tmpDscr As String
        Dim pos As Integer
        Dim searchFor As String

        searchFor = LookFor.Text

        tmpDscr = RemoveTags(srcDscr)
        ' The position is taken before truncation and encoding, so it only tells whether the term
        ' occurs anywhere in the tag-free text.
        pos = InStr(tmpDscr, searchFor, CompareMethod.Text)

        ' Only the first 60 characters are kept; a term found only past character 60 is counted as
        ' found but nothing is marked. For example, a 100-character description shows 60
        ' characters plus "...".
        Dim isTruncated As Boolean = tmpDscr.Length > 60
        If isTruncated Then
            tmpDscr = Left(tmpDscr, 60)
        End If

        tmpDscr = Server.HtmlEncode(tmpDscr)

        If pos = 0 Then

        Else
            ' Both sides are HTML-encoded before Replace, so a term like "a<b" matches its encoded
            ' form in the description.
            tmpDscr = Illuminate(Server.HtmlEncode(searchFor), tmpDscr, pos)
        End If

        If isTruncated Then
            Return tmpDscr & "..."
        End If

        Return tmpDscr

    End Function

    Private Sub PerformLookup(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles GoBtn.Click
        Dim filter As New SearchService.SearchFilters

        Dim areProjectsSelected As Boolean = False
        Me.Validate()

        Dim targets As Long

        If Not IsValid Then Return

        ' Simple mode searches all five types (31 = 1+2+4+8+16) with no assignee or date filter.
        Select Case PageMode
            Case SearchMode.Simple
                targets = 31
                filter.ByAssignee = False
                filter.ByCreationDate = False

            Case SearchMode.Advanced
                If chkProjects.Checked Then
                    areProjectsSelected = True
                    targets = targets Or 1
                End If

                If chkTasks.Checked Then
                    areProjectsSelected = True
                    targets = targets Or 2
                End If

                If chkBugs.Checked Then
                    areProjectsSelected = True
                    targets = targets Or 4
                End If

                If chkRequests.Checked Then
                    areProjectsSelected = True
                    targets = targets Or 8
                End If

                If chkTE.Checked Then
                    areProjectsSelected = True
                    targets = targets Or 16
                End If

                ' No type checked is treated as all five types.
                If Not areProjectsSelected Then targets = 31

                If chkDate.Checked Then
                    filter.ByCreationDate = True
                    ' A date that cannot be converted falls back to the SQL minimum (From) or
                    ' maximum (To), leaving that end of the range open.
                    Try
                        filter.From = CDate(dtFrom.Date)
                    Catch exc As InvalidCastException
                        filter.From = SqlTypes.SqlDateTime.MinValue.Value
                    End Try

                    Try
                        filter.To = CDate(dtTo.Date)
                    Catch exc As InvalidCastException
                        filter.To = SqlTypes.SqlDateTime.MaxValue.Value
                    End Try
                    targets = targets Or 32
                End If
        End Select

        ' Saved before the search so a later return restores these settings even when nothing is
        ' found.
        SaveSettingsIntoSession(targets, filter)
        dt = SearchService.Find(CurrentUser, LookFor.Text.Trim, targets, filter)

        ' Stores the untrimmed text, while the search itself used the trimmed text.
        PagePersistentObject("LookFor.Text") = LookFor.Text

        If dt Is Nothing Then
            nodataTable.Visible = True
            Results.Visible = False
        Else
            ' load datagrid
            Results.DataSource = dt.DefaultView
            ' find out which page should be loaded
            Results.CurrentPageIndex = CInt(Math.Max(0, Math.Min(SelectedPageIndex, Math.Floor(CDbl(dt.DefaultView.Count - 1) / Results.PageSize))))
            ' The index assigned above is clamped to the last page: with 25 rows and PageSize 10,
            ' Floor(24/10)=2, so a saved index of 5 becomes 2; with 0 rows Floor(-1/10)=-1 and Max
            ' brings it to 0.
            Results.DataBind()
            Results.PagerStyle.Visible = (Results.PageCount > 1)

            If dt.DefaultView.Count = 0 Then
                nodataTable.Visible = True
                Results.Visible = False
            Else
                nodataTable.Visible = False
                Results.Visible = True
            End If
        End If

        ' Consumes the text handed over in session so a later load does not rerun the same search.
        Session("search_text") = ""

    End Sub

    Protected Overrides Function ExpiresImmediately() As Boolean
        'need to be reloaded when going back 
        Return False
    End Function

    Private Sub Results_PageIndexChaned(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles Results.PageIndexChanged
        Results.EditItemIndex = -1
        ' Kept both in the field for this request and in PagePersistentObject so a later return
        ' can reopen this page.
        SelectedPageIndex = e.NewPageIndex
        PagePersistentObject("Result.SelectedPageIndex") = e.NewPageIndex
        ' The grid has no data of its own on postback, so the search is rerun to bind the new
        ' page.
        PerformLookup(Me, New ImageClickEventArgs(0, 0))
    End Sub

    Private Sub Page_PreRender12(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Pressing Enter in the search box clicks GoBtn through clickElementOnEnter, so the
        ' button's client-side date checks also run.
        LookFor.Attributes.Add("onKeyPress", "return clickElementOnEnter('" + GoBtn.ClientID + "', event);")
    End Sub

    ''' <summary>
    ''' Simple is 0 and Advanced is 1; the PageMode getter depends on these values.
    ''' </summary>
    Public Enum SearchMode
        Simple
        Advanced
    End Enum 'SearchMode

End Class
