Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core
Imports ZalteRex.PermissionSystem
Imports System.IO
Imports System.Data.SqlClient
Imports System.Drawing
Imports ZalteRex.Web.Common

''' <summary>
''' Renders a Gantt chart as a PNG image straight into the response, driven by the query-string
''' values dFrom, dTo, projID and type. Page_Load parses the date range and project ID, then hands
''' off to BindReport. BindReport gathers the authorized projects and builds three things: a list of
''' row labels, a day-by-row Boolean matrix, and per-row tooltip text. It passes all three to
''' GanttChart for drawing. Type 1 groups task rows under projects, and type 3 groups them under
''' users. The response body is the chart, a "No data retrieved" banner from NoDataRetrieved, or an
''' exception dump from ReportError.
''' </summary>
Public Class GanttRepImage
    Inherits LocalizedPage


    ''' <summary>
    ''' Filled by Page_Load from the query string and read by BindReport; 0 means every project the
    ''' user is authorized to see.
    ''' </summary>
    Private projectID As Integer
    Private dateFrom As DateTime
    Private dateTo As DateTime

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set before the Try so that the error and no-data images from either branch are also
        ' served as PNG.
        Response.ContentType = "image/png"

        Try


            ' A missing or unparsable dFrom throws, and the catch then draws the exception as an
            ' image.
            dateFrom = Date.Parse(Request.QueryString("dFrom"))
            If Request.QueryString("dTo") = "" Then
                ' Without dTo the range ends today; the short date string converts back to a Date
                ' with no time part, so the last day compares at midnight.
                dateTo = Now.ToShortDateString
            Else
                dateTo = Date.Parse(Request.QueryString("dTo"))
            End If

            ' An empty projID becomes 0, which BindReport treats as every authorized project.
            projectID = IIf(Request.QueryString("projID") = "", 0, Request.QueryString("projID"))

            ' Dates before 1900 get the no-data image instead of a chart.
            If dateFrom.Year < 1900 Then
                NoDataRetrieved()
                Exit Sub
            End If

            BindReport()
        Catch ex As Exception
            ReportError(ex)
        End Try

    End Sub

    Private Sub BindReport()
        ' The day count is inclusive: dFrom on the 1st and dTo on the 3rd gives 2 + 1 = 3 entries
        ' in the first dimension of bitmatrix.
        Dim daysCount As Integer = dateTo.Subtract(dateFrom).Days + 1
        ' Row labels in display order, with group headings prefixed E and task rows prefixed T; a
        ' label's index is its column in bitmatrix.
        Dim rowNames As ArrayList = New ArrayList
        Dim resources As Integer
        Dim j As Integer
        Dim rowIDs As Object
        Dim rowData As DataTable
        Dim currentDate As DateTime
        Dim currentRow As DataRowView
        Dim acceptElement As Integer
        Dim element As String
        Dim temp As Object
        Dim myFullResource As String
        Dim myPartResource As String
        Dim gChart As GanttChart
        Dim m As System.Drawing.Bitmap
        Dim ms As IO.MemoryStream
        Dim prjList As Integer()
        Dim tempEntity As Entity
        Dim users As EntityCollection
        Dim bProjectReport As Boolean = False
        Dim projects As ProjectCollection
        Dim n As Integer
        ' Maps "E<group>:T<task>" keys to the text GanttChart shows after AdditionalData_Prefix:
        ' the joined assignee names for type 1, or the project name for type 3.
        Dim additionalData As Hashtable = New Hashtable

        prjList = PermissionService.GetAuthorizedProjectList(CurrentUser)
        projects = New ProjectCollection
        resources = 0

        ' Starts with one column; resources counts the row names added so far, and each ReDim
        ' Preserve grows the second dimension to match, since that is the only dimension Preserve
        ' may resize.
        Dim bitmatrix(daysCount - 1, resources) As Boolean

        If projectID <> 0 Then
            ' A requested project outside the user's authorized list is answered like an empty
            ' report.
            If prjList Is Nothing OrElse Array.IndexOf(prjList, projectID) < 0 Then
                NoDataRetrieved()
                Exit Sub
            End If
            projects.Add(ProjectService.Mapper.Find(projectID))
        Else
            ' All authorized projects are loaded, skipping any 0 entry.
            For Each j In prjList
                If j <> 0 Then
                    projects.Add(ProjectService.Mapper.Find(j))
                End If
            Next
        End If

        ' Type 1 iterates the projects themselves as groups; otherwise the groups are users,
        ' either all of them or only the chosen project's members.
        If Me.Request("type") = 1 Then ' project report specific                
            users = projects
        Else
            If projectID = 0 Then
                users = UserService.Mapper.GetList
            Else
                users = DirectCast(projects(0), Project).Members
            End If
        End If

        For n = 0 To users.Count - 1
            tempEntity = users(n)

            If rowData IsNot Nothing Then
                rowData.Clear()
            End If

            ' Type 1 loads the dated tasks of the project group together with their assignees,
            ' while type 3 loads one user's tasks narrowed to projectID; any other type leaves
            ' rowData unset.
            If Me.Request("type") = 1 Then ' project report specific              
                rowIDs = PermissionService.GetIDsArray(TaskService.Mapper.GetAllProjectTasks(tempEntity.ID))
                rowData = TaskService.Mapper.GetTaskDatesWithAssignees(rowIDs, dateTo, dateFrom, tempEntity.ID).Tables(0)
            ElseIf Me.Request("type") = 3 Then ' resource report specific
                rowIDs = New Integer() {DirectCast(tempEntity, ZalteRex.BusinessLogic.Entities.User).UserID}
                rowData = TaskService.Mapper.GetTaskDatesPerUser(rowIDs, dateTo, dateFrom, projectID)
            End If
            If rowData.Rows.Count = 0 Or rowData Is Nothing Then 'write no rows retrieved
                ' Groups with no tasks are dropped, and decrementing n makes the loop revisit this
                ' index, which now holds the next group.
                users.Remove(tempEntity)
                n = n - 1
            Else ' there is data for the row
                For j = 0 To daysCount - 1
                    currentDate = dateFrom.AddDays(j)
                    ' Keeps the tasks started by this day and not yet finished, where an open
                    ' completion date counts as unfinished.
                    rowData.DefaultView.RowFilter = "StartDate <= '" & currentDate & "' AND (EstCompletionDate IS NULL OR ( EstCompletionDate >= '" & currentDate & "'))"
                    For Each currentRow In rowData.DefaultView
                        If IsDBNull(currentRow.Item("EstCompletionDate")) Then
                            ' An open end date is written back into the row as the day after
                            ' dateTo, so the bar runs past the range on this day and every later
                            ' one.
                            currentRow("EstCompletionDate") = dateTo.AddDays(1)
                        End If
                        ' Re-checks the range in code now that no completion date is null.
                        If currentRow("StartDate") <= currentDate And currentRow("EstCompletionDate") >= currentDate Then
                            acceptElement = 0
                            element = "E"
                            temp = "T" & currentRow("TaskTitle")
                            myFullResource = String.Empty
                            If Me.Request("type") = 1 Then
                                element &= DirectCast(tempEntity, Project).Name

                                If Not IsDBNull(currentRow("DisplayName")) Then
                                    ' Key for this task under this project; assignee names are
                                    ' gathered across all days into one comma-separated string.
                                    myFullResource = element & ":" & temp

                                    If Not additionalData.ContainsKey(myFullResource) OrElse additionalData(myFullResource) Is Nothing Then
                                        myPartResource = String.Empty
                                        additionalData.Add(myFullResource, myPartResource)
                                    End If

                                    myPartResource = additionalData(myFullResource)
                                    ' A name already present in the string is not appended again,
                                    ' so a task active on many days lists each assignee once.
                                    If myPartResource.IndexOf(currentRow("DisplayName")) < 0 Then
                                        If myPartResource.Length = 0 Then
                                            myPartResource = currentRow("DisplayName")
                                        Else
                                            myPartResource &= ", " & currentRow("DisplayName")
                                        End If
                                        additionalData(myFullResource) = myPartResource
                                    End If
                                End If
                            ElseIf Me.Request("type") = 3 Then
                                ' In the resource report the heading is the task row's display
                                ' name.
                                element &= currentRow("DisplayName")

                            End If

                            ' add the row name if not already found in rowNames
                            If Not rowNames.Contains(element) Then
                                rowNames.Add(element)
                                acceptElement += 1
                            End If
                            ' A task title gets a new row if it is unseen, or if its last row sits
                            ' above the current heading, so the same title under two headings gets
                            ' a row under each; for example, with [EA, TX, EB] and temp TX, 1 < 2,
                            ' so TX is appended at index 3.
                            If Not rowNames.Contains(temp) Or rowNames.LastIndexOf(temp) < rowNames.LastIndexOf(element) Then
                                rowNames.Add(temp)
                                acceptElement += 1

                                If Me.Request("type") = 3 Then
                                    myFullResource = element & ":" & temp

                                    ' For type 3, the tooltip text is set only when the task row
                                    ' is created, to that row's project name.
                                    If Not IsDBNull(currentRow("ProjectName")) Then
                                        If Not additionalData.ContainsKey(myFullResource) OrElse additionalData(myFullResource) Is Nothing Then
                                            myPartResource = String.Empty
                                            additionalData.Add(myFullResource, myPartResource)
                                        End If
                                        additionalData(myFullResource) = currentRow("ProjectName")
                                    End If
                                End If

                            End If
                            ' acceptElement holds the 0, 1 or 2 row names added in this pass, and
                            ' the matrix widens by that count so its column count equals
                            ' rowNames.Count.
                            If acceptElement > 0 Then
                                resources += acceptElement
                                ReDim Preserve bitmatrix(daysCount - 1, resources - 1)
                            End If
                            ' Marks day j in the task's latest row, which is the one under the
                            ' current heading.
                            bitmatrix(j, rowNames.LastIndexOf(temp)) = True
                        End If

                    Next

                Next
            End If
            ' The For limit was fixed when the loop began, so after removals it is checked by hand
            ' to stop at the real last group or when none remain.
            If users.Count = 0 Or n = users.Count - 1 Then
                Exit For
            End If

        Next

        ' The matrix starts with one column and the first task found adds two row names, so more
        ' than one column means at least one task was plotted.
        If bitmatrix.GetLength(1) > 1 Then 'we have at least 1 datarows
            gChart = New GanttChart(dateFrom, dateTo, bitmatrix)
            gChart.RowNames.AddRange(rowNames)
            gChart.AdditionalData = additionalData
            If Me.Request("type") = 3 Then
                gChart.AdditionalData_Prefix = "Project: "
            Else
                gChart.AdditionalData_Prefix = "Assignees: "
            End If
            ms = New MemoryStream
            m = gChart.Draw()

            ' The bitmap is encoded into a memory stream, which is then copied to the response.
            m.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.WriteTo(Response.OutputStream)
            m.Dispose()
            ms.Dispose()
        Else
            NoDataRetrieved()
        End If

    End Sub

    Private Sub ReportError(ByVal ex As Exception)
        Dim textFont As New Font("Verdana", "8")
        Dim temp As New Font("Verdana", "8")
        Dim redBrush As New SolidBrush(Color.Red)
        Dim textHeight As Integer
        Dim bmp As System.Drawing.Bitmap
        Dim tmpGraphics As System.Drawing.Graphics
        Dim DrawArea As RectangleF
        Dim ms As IO.MemoryStream
        Dim bm As System.Drawing.Bitmap = New Bitmap(1, 1)
        Dim m_Graphics As Graphics = System.Drawing.Graphics.FromImage(bm)

        ' The height of the exception text is measured on a throwaway 1x1 bitmap, because the
        ' final bitmap's height depends on it.
        textHeight = m_Graphics.MeasureString(ex.ToString, textFont).Height()
        m_Graphics.Dispose()
        bm.Dispose()

        ' The image is 900 pixels wide, with 50 extra pixels under the text for the help message.
        bmp = New System.Drawing.Bitmap(900, textHeight + 50)

        ms = New MemoryStream

        DrawArea = New RectangleF(0, 1, 900, textHeight + 10)
        tmpGraphics = System.Drawing.Graphics.FromImage(bmp)
        ' A black rule runs along the top edge with a white fill below it, and the text area
        ' starts at y 1.
        Using blackPen As New System.Drawing.Pen(System.Drawing.Color.Black, 3)
            tmpGraphics.DrawLine(blackPen, 0, 0, 900, 0)
        End Using
        Using whiteBrush As New SolidBrush(Color.White)
            tmpGraphics.FillRectangle(whiteBrush, 0, 3, 900, textHeight + 50)
        End Using

        Using blackBrush As New SolidBrush(Color.Black)
            tmpGraphics.DrawString(ex.ToString, textFont, blackBrush, DrawArea)
        End Using
        ' The red help text is placed 3 pixels under the exception text area.
        tmpGraphics.DrawString("Save the error page and contact Contoso Labs via support@vendor.example." & _
                               System.Environment.NewLine & "Attach the saved page and, please, provide all " & _
                               "relevant information on how to reproduce this error.", temp, redBrush, DrawArea.Left, DrawArea.Bottom + 3)
        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        ms.WriteTo(Response.OutputStream)
        tmpGraphics.Dispose()
        bmp.Dispose()
        ms.Dispose()
        textFont.Dispose()
        temp.Dispose()
        redBrush.Dispose()
    End Sub

    Private Sub NoDataRetrieved()
        ' Fixed 900x55 banner: a black rule on top, a white strip, then a pale band that holds the
        ' message.
        Dim bmp As New System.Drawing.Bitmap(900, 55)
        Dim gfx As System.Drawing.Graphics
        Dim ms As New IO.MemoryStream

        gfx = System.Drawing.Graphics.FromImage(bmp)
        Using whiteBrush As New SolidBrush(Color.White)
            gfx.FillRectangle(whiteBrush, New Rectangle(0, 0, 900, 55))
        End Using
        Using blackPen As New System.Drawing.Pen(System.Drawing.Color.Black, 3)
            gfx.DrawLine(blackPen, 5, 0, 890, 0)
        End Using

        Using whiteBrush2 As New SolidBrush(System.Drawing.Color.White)
            gfx.FillRectangle(whiteBrush2, 5, 5, 890, 25)
        End Using
        Using bandBrush As New SolidBrush(System.Drawing.Color.FromArgb(255, 238, 243, 246))
            gfx.FillRectangle(bandBrush, 5, 30, 890, 25)
        End Using

        Dim baseFont As Font = New Font("Verdana", "9")

        Using regularFont As New Font(baseFont, FontStyle.Regular), blackBrush As New SolidBrush(System.Drawing.Color.Black)
            gfx.DrawString("No data retrieved", regularFont, blackBrush, 15, 35)
        End Using

        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        ms.WriteTo(Response.OutputStream)
        gfx.Dispose()
        baseFont.Dispose()
        bmp.Dispose()
        ms.Dispose()
    End Sub

End Class
