' Collects shared helpers for the web pages. They check strings, fill list controls with a task
' tree, find the navigation tab that owns a page, send text or grids to the browser as an Excel
' download, format numbers, strip tags and read an embedded auto-assignment template.
' _hack_InitCustomFields attaches a handler to a shared event for the whole process. The tab
' lookups expect ArrayLists of TabItem, and both Excel senders end the response.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports System.IO
Imports System.Text.RegularExpressions


Public Class Tools
    ''' <summary>
    ''' Returns True only for a non-empty string made of ASCII letters, digits and spaces. Exit
    ''' Function on the first other character leaves the default False, so "ab 1" gives True while
    ''' "a-b" and "" give False.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal TestString As String) As Boolean
        Dim strOneChar As String
        Dim intLen As Integer, i As Integer

        intLen = Len(TestString)
        If intLen > 0 Then
            For i = 1 To intLen
                strOneChar = Mid(TestString, i, 1)
                If Not strOneChar Like "[0-9A-Za-z]" And strOneChar <> " " Then _
                    Exit Function
            Next
            IsAlphaNumeric = True
        End If
    End Function

    ''' <summary>
    ''' Uses the same scan as IsAlphaNumeric but allows digits only, so "-5", "1.5" and "" all give
    ''' False.
    ''' </summary>
    Public Shared Function IsNumericOnly(ByVal TestString As String) As Boolean
        Dim strOneChar As String
        Dim intLen As Integer, i As Integer

        intLen = Len(TestString)
        If intLen > 0 Then
            For i = 1 To intLen
                strOneChar = Mid(TestString, i, 1)
                If Not strOneChar Like "[0-9]" Then _
                    Exit Function
            Next
            IsNumericOnly = True
        End If
    End Function

    ''' <summary>
    ''' Adds the project's tasks to objList with TaskID as the value. In hierarchical mode each
    ''' deeper level gets one more "--" prefix (A, --B, ----C), and when bShowCompleted is False a
    ''' completed task is dropped along with its subtree. "&lt;Root Task&gt;" with value 0 is added
    ''' only on the top call, since recursive calls always pass a task. Flat mode lists one level
    ''' with no status filter.
    ''' </summary>
    Public Shared Sub PopulateTaskList(ByRef aobjProj As Project, ByRef objList As ListItemCollection, ByVal abWithHierTasks As Boolean, Optional ByVal sSpc As String = "", Optional ByRef aobjTask As Task = Nothing, Optional ByVal bAddRoot As Boolean = True, Optional ByVal bShowCompleted As Boolean = True)
        Dim objListItem As ListItem
        Dim sSpaces As String

        sSpaces = sSpc
        Dim objTask As Task

        If abWithHierTasks Then

            If aobjTask Is Nothing Then
                If bAddRoot Then
                    objList.Add(New ListItem("<Root Task>", "0"))
                End If

                For Each objTask In aobjProj.Tasks
                    If (bShowCompleted) Or Not (objTask.TaskStatus.TreatAsCompleted) Then
                        objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                        If Not objTask.Tasks Is Nothing Then
                            ' The child indent is built on the working copy, then reset to sSpc so
                            ' the next sibling starts at this level again.
                            sSpaces = sSpaces & "--"
                            PopulateTaskList(aobjProj, objList, True, sSpaces, objTask, True, bShowCompleted)
                            sSpaces = sSpc
                        End If
                    End If
                Next

            Else

                For Each objTask In aobjTask.Tasks
                    If bShowCompleted Or Not (objTask.TaskStatus.TreatAsCompleted) Then
                        objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                        If Not objTask.Tasks Is Nothing Then
                            sSpaces = sSpaces & "--"
                            PopulateTaskList(aobjProj, objList, True, sSpaces, objTask, True, bShowCompleted)
                            sSpaces = sSpc
                        End If
                    End If
                Next

            End If

        Else

            If aobjTask Is Nothing Then

                For Each objTask In aobjProj.Tasks
                    objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                Next

            Else

                For Each objTask In aobjTask.Tasks
                    objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                Next

            End If

        End If

    End Sub


    ''' <summary>
    ''' Same walk as the Project overload, but it starts from a TaskCollection; recursive calls pass
    ''' the collection along unchanged and read children from aobjTask.
    ''' </summary>
    Public Shared Sub PopulateTaskList(ByRef aobjTasks As TaskCollection, ByRef objList As ListItemCollection, ByVal abWithHierTasks As Boolean, Optional ByVal sSpc As String = "", Optional ByRef aobjTask As Task = Nothing, Optional ByVal bAddRoot As Boolean = True, Optional ByVal bShowCompleted As Boolean = True)
        Dim objListItem As ListItem
        Dim sSpaces As String

        sSpaces = sSpc
        Dim objTask As Task

        If abWithHierTasks Then

            If aobjTask Is Nothing Then
                If bAddRoot Then
                    objList.Add(New ListItem("<Root Task>", "0"))
                End If

                For Each objTask In aobjTasks
                    If (bShowCompleted) Or Not (objTask.TaskStatus.TreatAsCompleted) Then
                        objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                        If Not objTask.Tasks Is Nothing Then
                            sSpaces = sSpaces & "--"
                            PopulateTaskList(aobjTasks, objList, True, sSpaces, objTask, True, bShowCompleted)
                            sSpaces = sSpc
                        End If
                    End If
                Next

            Else

                For Each objTask In aobjTask.Tasks
                    If bShowCompleted Or Not (objTask.TaskStatus.TreatAsCompleted) Then
                        objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                        If Not objTask.Tasks Is Nothing Then
                            sSpaces = sSpaces & "--"
                            PopulateTaskList(aobjTasks, objList, True, sSpaces, objTask, True, bShowCompleted)
                            sSpaces = sSpc
                        End If
                    End If
                Next

            End If

        Else

            If aobjTask Is Nothing Then

                For Each objTask In aobjTasks
                    objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                Next

            Else

                For Each objTask In aobjTask.Tasks
                    objList.Add(New ListItem(sSpaces & objTask.Title, objTask.TaskID))
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the text after the last "/". For example, "/app/Tasks/List.aspx" has length 20 and
    ''' its last slash at 11, giving Right(..., 9) = "List.aspx"; with no slash InStrRev gives 0 and
    ''' the whole string comes back.
    ''' </summary>
    Public Shared Function GetPageName(ByVal astrFullP As String) As String
        Return Right(astrFullP, astrFullP.Length - InStrRev(astrFullP, "/"))
    End Function

    ''' <summary>
    ''' Returns the zero-based position of the first TabItem whose Path equals astrName ignoring
    ''' case, or -1; every element must be a TabItem or the For Each cast fails.
    ''' </summary>
    Public Shared Function GetIndex(ByVal astrName As String, ByVal arr As ArrayList) As Integer
        Dim iIdx As Integer = -1
        Dim objTabItem As TabItem
        For Each objTabItem In arr
            iIdx = iIdx + 1
            If objTabItem.Path.ToLower = astrName.ToLower Then
                Return iIdx
            End If
        Next
        Return -1
    End Function

    '***********************************************************'
    '***** Validate Query-String against Script attacks
    '***********************************************************'
    Public Shared Function ValidateTags(ByVal QueryString As String) As Boolean
        ' Returns True when the string holds an opening of a listed tag, anything from < to >, a
        ' short & entity, "eval(" or "event=".
        Dim objRegex As Regex 'create instance of Regex Object
        Dim objMatch As Match 'creates instance of Match Object (returned when pattern matching)

        'create reg exp pattern to search for - Basic list of harmful tags or entities
        'Modify to suit your needs.
        Dim pattern As String = "(<\s*(script|object|applet|embed|form)\s*>)"
        pattern += "|(<.*>)"
        ' Catches short entities such as "&amp;" or "&#39;".
        pattern += "|(&.{1,5};)"
        pattern += "|eval\s*\("
        pattern += "|(event\s*=)"

        'now replace < > and & with the html escape sequence
        'otherwise you could end up with a 500 server error figure
        'even though the script effectively becomes ignored
        'And in any case, if the match succeeds, you should throw a fresh 404 from the server
        pattern = Replace(pattern, "<", "(<|%3C|&lt;)")
        pattern = Replace(pattern, ">", "(>|%3E|&gt;)")

        ' Because each < and > is widened, URL-encoded input such as "q=%3Cb%3E" matches the < ...
        ' > alternative, while "id=5" matches nothing.
        objRegex = New Regex(pattern, RegexOptions.IgnoreCase)
        objMatch = objRegex.Match(QueryString) 'the meat of the function. If the pattern makes a match, the function returns true (indicating a hack attempt)
        objRegex = Nothing

        Return objMatch.Success
    End Function

    ''' <summary>
    ''' Disables the list when it offers no real choice: with one item that item is selected, and
    ''' with none nothing is. It returns True only for two or more items and never sets Enabled back
    ''' to True.
    ''' </summary>
    Public Shared Function IsDDlEnabled(ByVal ddl As DropDownList) As Boolean
        If ddl.Items.Count <= 1 Then
            ddl.Enabled = False
            If ddl.Items.Count = 1 Then
                ddl.Items(0).Selected = True
            End If
            Return False

        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the index of the tab that owns page pName. With isBanner, the ProjectList, Reports
    ''' and UserList tabs also claim their listed child pages, so "GanttRep.aspx" returns the
    ''' Reports tab's index; otherwise only an exact match counts. Names compare with =, unlike the
    ''' ignore-case test in GetIndex, and the result is -1 when nothing matches.
    ''' </summary>
    Public Shared Function GetIndexByPageName(ByVal pName As String, ByVal tabarray As ArrayList, ByVal isBanner As Boolean) As Integer
        Dim iIdx As Integer = 0
        Dim objTabItem As TabItem
        Dim objName As String
        Dim p As String
        For Each objTabItem In tabarray
            objName = objTabItem.Path
            If isBanner Then
                p = objName
                Select Case p
                    Case "ProjectList.aspx"

                        If pName = objName Or pName = "BugList.aspx" Or pName = "TaskList.aspx" Or pName = "TaskNav2.aspx" Or pName = "RequestList.aspx" _
                                            Or pName = "Search.aspx" Or pName = "MyTasks.aspx" Then
                            Return iIdx
                        End If


                    Case "Reports.aspx"

                        If pName = objName Or pName = "CustomerRep.aspx" Or pName = "BugReps.aspx" Or pName = "ProjectsRep.aspx" Or pName = "ReqsRep.aspx" Or pName = "ResourcesRep.aspx" _
                                                Or pName = "BillingRep.aspx" Or pName = "CustomReports.aspx" Or pName = "CustomReportEdit.aspx" Or pName = "GanttRep.aspx" _
                                                Or pName = "CustomReportRun.aspx" Then
                            Return iIdx
                        End If

                    Case "UserList.aspx"

                        If pName = objName Or pName = "RoleList.aspx" Or pName = "Administration.aspx" Then
                            Return iIdx
                        End If

                    Case Else

                        If pName = objName Then
                            Return iIdx
                        End If

                End Select
            Else
                If pName = objName Then
                    Return iIdx
                End If
            End If

            ' Counts every tab, including ones that did not match, so the result is the tab's
            ' position in tabarray.
            iIdx = iIdx + 1
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Discards anything already buffered and sends contents as an Excel attachment named fileName;
    ''' response.End stops the request, so code after the call in the caller does not run.
    ''' </summary>
    Public Shared Sub ClientOpenExcel(ByVal response As HttpResponse, _
                                    ByVal contents As StringWriter, _
                                    ByVal fileName As String)

        response.Clear()
        response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
        response.Buffer = True

        response.ContentType = "application/vnd.ms-excel"
        response.Charset = ""
        response.Write(contents.ToString())
        response.End()

    End Sub

    ''' <summary>
    ''' Renders titleText as a label, then each grid with at least one row, into one HTML string,
    ''' sends it as an Excel attachment and ends the response the same way.
    ''' </summary>
    Public Shared Sub ClientOpenDataGridsInExcel(ByVal response As HttpResponse, _
                                    ByVal fileName As String, _
                                    ByVal titleText As String, _
                                    ByVal ParamArray grids() As DataGrid)

        response.Clear()
        response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
        response.Buffer = True

        response.ContentType = "application/vnd.ms-excel"
        response.Charset = ""

        Dim sw As StringWriter = New StringWriter()
        Dim hw As HtmlTextWriter = New HtmlTextWriter(sw)
        Dim objTitle As New Label
        objTitle.Text = titleText
        objTitle.RenderControl(hw)

        Dim dg As DataGrid

        For Each dg In grids
            If dg.Items.Count > 0 Then
                dg.RenderControl(hw)
            End If
        Next

        response.Write(sw.ToString())
        response.End()
    End Sub

    ''' <summary>
    ''' Besides setting Enabled to False, the client-side onclick returning false stops the browser
    ''' from following the link.
    ''' </summary>
    Public Shared Sub DisableLinkButton(ByVal button As LinkButton)
        button.Enabled = False
        button.Attributes.Add("onclick", "return false;")
    End Sub


    ' Added to handle auto assignment XML template from resources
    Public Shared Function ReadAssignTemplateXML() As String
        ' Scans embedded resource names for one containing "autoassigntemplate.xml", ignoring
        ' case. Only the first line of the stream is read, the last matching resource wins, and
        ' Nothing is returned when none matches.
        Dim AssexAssemblyLocation As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim names As String() = AssexAssemblyLocation.GetManifestResourceNames()
        Dim sXml As String
        For Each name As String In names
            If InStr(name.ToLower, "autoassigntemplate.xml") <> 0 Then

                Dim autoassignStream As System.IO.Stream = AssexAssemblyLocation.GetManifestResourceStream(name)
                Dim sr As New System.IO.StreamReader(autoassignStream)
                sXml = sr.ReadLine
                sr.Close()
            End If
        Next
        Return sXml

    End Function

    ''' <summary>
    ''' Zero is written as "0"; other values use "##,##.00", so 1234.5 gives "1,234.50" and 0.5
    ''' gives ".50" because # prints no leading zero.
    ''' </summary>
    Public Shared Sub SetDecimal(ByVal decVal As Decimal, ByVal destCtrl As TextBox)
        If decVal = 0 Then
            destCtrl.Text = "0"
        Else
            destCtrl.Text = decVal.ToString("##,##.00")
        End If
    End Sub


    ''' <summary>
    ''' Registers the table-name lookup on FieldDesc's shared event; it must run before that event
    ''' is raised, and each call adds another handler.
    ''' </summary>
    Public Shared Sub _hack_InitCustomFields()
        AddHandler Solvetix.Core.Metadata.FieldDesc.OnGetTableName, AddressOf _hack_GetTableNameForFieldDescription
    End Sub
    ''' <summary>
    ''' Only entity IDs 1 and 2 map to a table; any other ID throws.
    ''' </summary>
    Public Shared Function _hack_GetTableNameForFieldDescription(ByVal entityID As Integer) As String
        Select Case entityID
            Case 1
                Return "TT_Projects"
            Case 2
                Return "TT_Tasks"
            Case Else
                Throw New Exception("Entity with ID " & entityID & " is not supported")
        End Select
    End Function

    ''' <summary>
    ''' Deletes every span from &lt; to the nearest following &gt;. The lazy +? stops at the first
    ''' &gt;, and Singleline lets a tag run across lines, so "&lt;b&gt;Hi&lt;/b&gt;" gives "Hi" and
    ''' "a &lt; b &gt; c" gives "a  c".
    ''' </summary>
    Public Shared Function RemoveTags(ByVal text As String)
        Const matchFlag As System.Text.RegularExpressions.RegexOptions = RegexOptions.Singleline Or _
            RegexOptions.IgnoreCase
        Dim r As Regex
        r = New Regex("</?.+?>", matchFlag)
        Dim newStr As String
        newStr = r.Replace(text, "")
        Return newStr

    End Function

End Class
