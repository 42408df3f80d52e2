' Renders a Gantt-style bitmap: each day is a 17-pixel column (weekWidth 119 / 7) to the right of
' a name column, each entry in RowNames is a horizontal band, and each true cell of ChartData(day,
' row) is a filled bar. Draw sizes the image and stacks header, weekday band, data area, weekday
' band and footer from top to bottom. It then paints them through DrawSpecificArea, DrawData
' (which calls DrawHeader and DrawRows) and DrawFooter, all on the shared Graphics in _graph. Row
' heights are measured once by SetRowsHeight and cached, so RowNames and AdditionalData must be
' filled before the first Draw or height read. Several draw steps overwrite BgColor, TextFont and
' TextColor, and later steps see those values.
Imports System.Drawing

Public Class GanttChart
    Private _bmp As Bitmap
    Private _graph As Graphics
    ''' <summary>
    ''' Each Draw recomputes these five areas and the draw routines read them; DrawHeader uses the
    ''' white bands' edges to span its grid lines.
    ''' </summary>
    Private _headerArea, _dataArea, _footerArea, _whiteArea_Upper, _whiteArea_Lower As RectangleF
    Private point_start As New PointF(0, 0)
    ''' <summary>
    ''' Pixel width of one week; every day column is weekWidth / 7 = 17 pixels wide, and all x
    ''' positions derive from it.
    ''' </summary>
    Private weekWidth As Integer = 119
    ''' <summary>
    ''' Shared by DrawFooter, which sets it to centered alignment so date labels center on their x.
    ''' </summary>
    Private sFormat As New StringFormat
    Private _footerFont As New Font("Verdana", 8, FontStyle.Bold)

#Region "Properties"
    Private _bgColor As Color = Color.White
    Property BgColor() As Color
        Get
            Return _bgColor
        End Get
        Set(ByVal Value As Color)
            _bgColor = Value
        End Set
    End Property
    Private _width As Integer = 900

    Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal Value As Integer)
            _width = Value
        End Set
    End Property
    Private _height As Integer = 700

    Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal Value As Integer)
            _height = Value
        End Set
    End Property
    Private _separatorPen As New Pen(Drawing.Color.DarkGray)

    Property SeparatorPen() As Pen
        Get
            Return _separatorPen
        End Get
        Set(ByVal Value As Pen)
            _separatorPen = Value
        End Set
    End Property
    Private _textFont As New Font("Verdana", 8)

    Property TextFont() As Font
        Get
            Return _textFont
        End Get
        Set(ByVal Value As Font)
            _textFont = Value
        End Set
    End Property
    Private _textColor As Color = Color.Black

    Property TextColor() As Color
        Get
            Return _textColor
        End Get
        Set(ByVal Value As Color)
            _textColor = Value
        End Set
    End Property
    Private _rowNamesFont As New Font("Verdana", 8, FontStyle.Bold)

    Property RowNamesFont() As Font
        Get
            Return _rowNamesFont
        End Get
        Set(ByVal Value As Font)
            _rowNamesFont = Value
        End Set
    End Property
    Private _additionalData_TextFont As New Font("Verdana", 7, FontStyle.Regular)

    Property AdditionalData_TextFont() As Font
        Get
            Return _additionalData_TextFont
        End Get
        Set(ByVal Value As Font)
            _additionalData_TextFont = Value
        End Set
    End Property
    Private _additionalData_TextColor As Color = Color.Black

    Property AdditionalData_TextColor() As Color
        Get
            Return _additionalData_TextColor
        End Get
        Set(ByVal Value As Color)
            _additionalData_TextColor = Value
        End Set
    End Property
    Private _cellPadding As Integer = 5

    Property CellPadding() As Integer
        Get
            Return _cellPadding
        End Get
        Set(ByVal Value As Integer)
            _cellPadding = Value
        End Set
    End Property
    Private _cellSpacing As Integer = 0

    Property CellSpacing() As Integer
        Get
            Return _cellSpacing
        End Get
        Set(ByVal Value As Integer)
            _cellSpacing = Value
        End Set
    End Property
    Private _cellWidth As Integer = 20

    Property CellWidth() As Integer
        Get
            Return _cellWidth
        End Get
        Set(ByVal Value As Integer)
            _cellWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' -1 means not yet computed; the getter then derives it from TextFont and CellPadding and
    ''' keeps it until it is set again.
    ''' </summary>
    Private _rowHeight As Integer = -1

    Property RowHeight() As Integer
        Get
            If _rowHeight = -1 Then
                ' Example: a font height of 13 with CellPadding 5 gives 13 + 10 = 23. Because the
                ' result is cached, a later TextFont change does not alter RowHeight.
                _rowHeight = CInt(TextFont.GetHeight + (CellPadding * 2))
            End If
            Return _rowHeight
        End Get
        Set(ByVal Value As Integer)
            _rowHeight = Value
        End Set
    End Property
    Private _rowNames As ArrayList

    ''' <summary>
    ''' The list itself can be changed. Each name's first character is a marker, "E" for a group
    ''' title row and anything else for a data row, and DrawRows strips it when drawing. Every name
    ''' needs at least one character, since SetRowsHeight and DrawRows read index 0.
    ''' </summary>
    ReadOnly Property RowNames() As ArrayList
        Get
            Return _rowNames
        End Get
    End Property
    Private _rowNamesWidth As Integer = 300

    Property RowNamesWidth() As Integer
        Get
            Return _rowNamesWidth
        End Get
        Set(ByVal Value As Integer)
            _rowNamesWidth = Value
        End Set
    End Property
    Private _rowNamesHeight() As Integer

    ''' <summary>
    ''' Filled lazily: an unset or empty array is sized to RowNames.Count and measured by
    ''' SetRowsHeight.
    ''' </summary>
    Property RowNamesHeight() As Integer()
        Get
            If (_rowNamesHeight Is Nothing) OrElse (_rowNamesHeight.Length < 1) Then
                ReDim _rowNamesHeight(Me.RowNames.Count - 1)
                Me.SetRowsHeight()
            End If
            Return _rowNamesHeight
        End Get
        Set(ByVal Value As Integer())
            _rowNamesHeight = Value
        End Set
    End Property
    Private _additionalDataHeight() As Integer

    Property AdditionalDataHeight() As Integer()
        Get
            If (_additionalDataHeight Is Nothing) OrElse (_additionalDataHeight.Length < 1) Then
                Me.SetRowsHeight()
            End If
            Return _additionalDataHeight
        End Get
        Set(ByVal Value As Integer())
            _additionalDataHeight = Value
        End Set
    End Property
    ''' <summary>
    ''' Measures each row's name height and, for data rows, its additional-text height, then totals
    ''' them into _rowsHeight. It uses a throwaway 1x1 Graphics because no chart bitmap exists yet.
    ''' Arrays that are already filled are kept and overwritten in place.
    ''' </summary>
    Private Sub SetRowsHeight()
        Using bmp As New Bitmap(1, 1), graph As Graphics = Graphics.FromImage(bmp)
        If _rowNamesHeight Is Nothing OrElse _rowNamesHeight.Length < 1 Then
            ReDim _rowNamesHeight(Me.RowNames.Count - 1)
        End If
        If _additionalDataHeight Is Nothing OrElse _additionalDataHeight.Length < 1 Then
            ReDim _additionalDataHeight(Me.RowNames.Count - 1)
        End If
        ' The total starts with one padding above the first row, then adds each row's name height,
        ' additional height and one padding, matching how DrawRows advances y.
        Me._rowsHeight = CellPadding
        ' Index of the latest group title row; it stays 0 when rows come before any "E" row, so
        ' their key then uses row 0.
        Dim evolutionaryGroupStartsAt As Integer = 0
        For i As Integer = 0 To RowNames.Count - 1
            Dim x As String = CChar(CStr(RowNames(i))(0))
            If x = "E" Then
                ' Group titles span almost the full image width, so they are measured at Width - 5
                ' rather than in the name column, and never get less than RowHeight.
                _rowNamesHeight(i) = CInt(Math.Max(graph.MeasureString(CStr(RowNames(i)), RowNamesFont, CInt(Me.Width - 5)).Height, RowHeight))
                evolutionaryGroupStartsAt = i
            Else
                ' Data-row names wrap within the name column. Example: a two-line name of 26
                ' pixels plus padding 5 gives 31, which is kept over a RowHeight of 23.
                _rowNamesHeight(i) = CInt(Math.Max(graph.MeasureString(CStr(RowNames(i)), RowNamesFont, RowNamesWidth - 5).Height + CellPadding, RowHeight))

                ' AdditionalData keys join the full group title and the full row name, markers
                ' included, with ":"; DrawRows builds the same key.
                Dim rowNameKey As String = CStr(RowNames(evolutionaryGroupStartsAt)) & ":" & CStr(RowNames(i))
                If AdditionalData.ContainsKey(rowNameKey) Then
                    Dim additionalDataString As String = AdditionalData_Prefix & CStr(AdditionalData(rowNameKey))
                    _additionalDataHeight(i) = CInt(graph.MeasureString(additionalDataString, AdditionalData_TextFont, RowNamesWidth - 5).Height)
                Else
                    ' Group rows skip this branch and keep whatever _additionalDataHeight holds,
                    ' which is zero after a fresh ReDim.
                    _additionalDataHeight(i) = 0
                End If
            End If
            Me._rowsHeight += _rowNamesHeight(i) + _additionalDataHeight(i) + CellPadding
        Next
        End Using
    End Sub
    ''' <summary>
    ''' -1 means unmeasured. Nothing resets it, so rows added after the first measure do not change
    ''' the total.
    ''' </summary>
    Private _rowsHeight As Integer = -1

    ReadOnly Property RowsHeight() As Integer
        Get
            If Me._rowsHeight = -1 Then
                SetRowsHeight()
            End If
            Return Me._rowsHeight
        End Get
    End Property
    Private _fromDate As Date

    Property FromDate() As Date
        Get
            Return _fromDate
        End Get
        Set(ByVal Value As Date)
            _fromDate = Value
        End Set
    End Property
    Private _toDate As Date

    Property ToDate() As Date
        Get
            Return _toDate
        End Get
        Set(ByVal Value As Date)
            _toDate = Value
        End Set
    End Property
    Private _chartData As Boolean(,)

    ''' <summary>
    ''' Indexed as (day, row): the first dimension runs over days from FromDate, the second over
    ''' RowNames indexes, group rows included.
    ''' </summary>
    Property ChartData() As Array
        Get
            Return _chartData
        End Get
        Set(ByVal Value As Array)
            ' Any array that is not a two-dimensional Boolean array fails this cast.
            _chartData = CType(Value, Boolean(,))
        End Set
    End Property
    Private _additionalData As New Hashtable

    Property AdditionalData() As Hashtable
        Get
            Return _additionalData
        End Get
        Set(ByVal Value As Hashtable)
            _additionalData = Value
        End Set
    End Property
    Private _additionalData_Prefix As String = String.Empty

    Property AdditionalData_Prefix() As String
        Get
            Return _additionalData_Prefix
        End Get
        Set(ByVal Value As String)
            _additionalData_Prefix = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Starts with an empty RowNames list; callers fill RowNames and AdditionalData before calling
    ''' Draw.
    ''' </summary>
    Public Sub New(ByVal fromDate As Date, ByVal toDate As Date, ByVal data As Boolean(,))
        Me._fromDate = fromDate
        Me._toDate = toDate
        Me._chartData = data
        Me._rowNames = New ArrayList
    End Sub
    ''' <summary>
    ''' Builds and returns a new bitmap on each call, and the caller owns it; the Graphics used to
    ''' paint it is disposed here.
    ''' </summary>
    Public Function Draw() As Bitmap
        ' Width covers one column per day past the first, plus the name column and a 25-pixel
        ' margin. Example: a data upper bound of 27 gives 17 * 27 = 459, plus 300 + 25 = 784.
        _width = CInt(weekWidth * (ChartData.GetUpperBound(0) / 7) + RowNamesWidth + 25)
        ' Narrow charts are widened to a fixed 917 pixels (900 plus one day column), so 784
        ' becomes 917.
        If (_width < 900) Then
            _width = CInt(900 + (weekWidth / 7))
        End If
        _headerArea = New RectangleF(point_start, New SizeF(Me.Width, Me.RowHeight))
        _whiteArea_Upper = New RectangleF(point_start.X, point_start.Y + _headerArea.Height, Me.Width, 20)
        ' Reading RowsHeight here triggers SetRowsHeight, so all row arrays are filled before
        ' DrawRows needs them.
        _dataArea = New RectangleF(point_start.X, _whiteArea_Upper.Bottom, Me.Width, Me.RowsHeight)
        _whiteArea_Lower = New RectangleF(_whiteArea_Upper.Location.X, _dataArea.Bottom, Me.Width, _whiteArea_Upper.Height)
        _footerArea = New RectangleF(point_start.X, _whiteArea_Lower.Bottom, Me.Width, Me.RowHeight)

        _height = CInt(point_start.Y + _footerArea.Bottom)
        ' Vertical offset that centers one line of TextFont in a RowHeight band; the footer and
        ' header labels use it.
        CellSpacing = CInt((RowHeight - TextFont.GetHeight) / 2)
        _bmp = New Bitmap(_width, _height)
        Try
            _graph = Graphics.FromImage(_bmp)
            _graph.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            Using whiteBrush As New SolidBrush(Color.White)
                _graph.FillRectangle(whiteBrush, New RectangleF(point_start, New SizeF(_width, _height)))
            End Using
            ' DrawSpecificArea sets TextColor to black, and the "Range:" label in the later
            ' DrawFooter calls picks that up.
            DrawSpecificArea(_whiteArea_Upper)
            DrawSpecificArea(_whiteArea_Lower)

            ' DrawData also paints the header through DrawHeader, which calls DrawFooter on the
            ' header area; the footer itself is painted last.
            DrawData()
            DrawFooter(_footerArea)
        Finally
            If Me._graph IsNot Nothing Then
                Me._graph.Dispose()
            End If
        End Try
        Return _bmp
    End Function
    ''' <summary>
    ''' Used for both header and footer: paints the light blue band, the date range text and a date
    ''' label at each Sunday column. It leaves BgColor, TextFont and TextColor changed, so the rows
    ''' drawn after the header call use the bold footer font.
    ''' </summary>
    Private Sub DrawFooter(ByVal area As RectangleF)
        BgColor = Color.FromArgb(255, 225, 237, 251)

        Using bgBrush As New SolidBrush(BgColor)
            _graph.FillRectangle(bgBrush, area)
        End Using

        TextFont = _footerFont
        Using rangeBrush As New SolidBrush(TextColor)
            _graph.DrawString("Range:", TextFont, rangeBrush, area.Location.X + 5, area.Location.Y + 5)
        End Using

        TextColor = Color.FromArgb(255, 7, 91, 152)
        Using rangeTextBrush As New SolidBrush(TextColor)
            _graph.DrawString(String.Format("{0} - {1}", FromDate.ToString("MMMM dd"), ToDate.ToString("MMMM dd")), TextFont, rangeTextBrush, (area.Location.X + 60), area.Location.Y + CellSpacing)
        End Using

        ' Option Strict is off here: x and ObjTotal are late-bound Objects holding the running
        ' pixel position.
        Dim x As Object = area.Location.X + RowNamesWidth
        TextColor = Color.Black
        Dim brush As New SolidBrush(TextColor)

        sFormat.Alignment = StringAlignment.Center

        Dim ObjTotal As Object = x
        ' With centered alignment, the FromDate label centers on the first column's left edge. A
        ' Saturday start shifts it left by one column plus 5 pixels, a Friday start by 5 pixels.
        If Me.FromDate.DayOfWeek = DayOfWeek.Saturday Then
            ObjTotal = ObjTotal - weekWidth / 7 - 5
        End If
        If Me.FromDate.DayOfWeek = DayOfWeek.Friday Then
            ObjTotal -= 5
        End If

        _graph.DrawString(String.Format("{0}", FromDate.ToString("MM.dd")), TextFont, brush, CSng(ObjTotal), area.Location.Y + CellSpacing, sFormat)

        Dim dt As Date
        ' The day count is rounded to whole weeks, minus one. Example: 27 days gives CInt(3.857 +
        ' 0.5) = 4, so days 1 to 27 are visited. A 10-day range rounds up to 14 days, so Sundays
        ' past ToDate can be labelled.
        For i As Integer = 1 To 7 * CInt(ToDate.Subtract(FromDate).Days / 7 + 0.5) - 1
            dt = FromDate.AddDays(i)
            x += (weekWidth / 7)
            ' Only Sundays get a label, centered on the left edge of their column.
            If dt.DayOfWeek = DayOfWeek.Sunday Then
                _graph.DrawString(String.Format("{0}", dt.ToString("MM.dd")), TextFont, brush, CSng(x), area.Location.Y + CellSpacing, sFormat)
            End If
        Next
        brush.Dispose()
    End Sub
    Private Sub DrawData()
        ' Painted before DrawHeader so the grid lines land on top of the grey background.
        Using dataBrush As New SolidBrush(Color.FromArgb(255, 242, 242, 242))
            _graph.FillRectangle(dataBrush, _dataArea)
        End Using
        DrawHeader(_headerArea)

        DrawRows()

    End Sub
    ''' <summary>
    ''' Writes one weekday initial per day from FromDate up to and including ToDate, with
    ''' Sundays in red. Each initial is indented weekWidth / 28, about 4 pixels, into its
    ''' column.
    ''' </summary>
    Private Sub DrawSpecificArea(ByVal area As RectangleF)
        Using whiteBrush As New SolidBrush(Color.White)
            _graph.FillRectangle(whiteBrush, area)
        End Using
        Dim textFontEasy As New Font(New FontFamily("Arial"), 6, FontStyle.Bold)
        TextColor = Color.Black
        Dim brushText As New SolidBrush(TextColor)
        Dim x As Object = RowNamesWidth + area.Location.X + (weekWidth / 28)
        Dim dt As Date
        ' Includes ToDate: a 6-day range writes 7 initials.
        For i As Integer = 0 To ToDate.Subtract(FromDate).Days
            dt = FromDate.AddDays(i)
            If dt.DayOfWeek = DayOfWeek.Sunday Then
                brushText.Color = Color.Red
            Else
                brushText.Color = TextColor
            End If
            ' The y offset centers the font's height within the band.
            _graph.DrawString(GetWeekDayName(dt), textFontEasy, brushText, CSng(x), area.Location.Y + (area.Height - textFontEasy.GetHeight()) / 2)
            x += weekWidth / 7
        Next
        brushText.Dispose()
        textFontEasy.Dispose()
    End Sub
    ''' <summary>
    ''' Paints every row band from top to bottom, advancing y by the same heights SetRowsHeight
    ''' totalled, with a separator line under each band.
    ''' </summary>
    Private Sub DrawRows()
        TextColor = Color.Black
        Dim textBrush As New SolidBrush(Color.Black)
        Dim chartCellBrush_Dark As New SolidBrush(Color.FromArgb(255, 33, 33, 33))
        Dim evUnGoupBrush As New SolidBrush(Color.FromArgb(211, 210, 210))
        Dim chartCellBrush_Light As New SolidBrush(Color.FromArgb(255, 7, 91, 152))

        ' y is the top of the current row's text; its band begins CellPadding above it.
        Dim y As Integer = CInt(_dataArea.Top + CellPadding)
        _graph.DrawLine(SeparatorPen, point_start.X, y - CellPadding, Me.Width, y - CellPadding)
        Dim evolutionaryGroupStartsAt As Integer = 0

        For i As Integer = 0 To RowNames.Count - 1
            Dim x As String = CChar(CStr(RowNames(i))(0))
            If x = "E" Then
                ' Group rows get a grey band across the full width, starting just below the
                ' separator; it also covers the grid lines drawn earlier.
                _graph.FillRectangle(evUnGoupBrush, point_start.X, y - CellPadding + SeparatorPen.Width, _dataArea.Width, RowNamesHeight(i) + AdditionalDataHeight(i) + CellPadding)
                _graph.DrawString(CStr(RowNames(i)).Substring(1), RowNamesFont, textBrush, New RectangleF(point_start.X + 5, y + 3, _dataArea.Width - 10, RowNamesHeight(i)))
                evolutionaryGroupStartsAt = i
            Else
                ' Group rows draw no bars, so their ChartData column is never read.
                For j As Integer = ChartData.GetLowerBound(0) To ChartData.GetUpperBound(0)
                    If CBool(ChartData(j, i)) = True Then
                        Dim xx As Single = CSng(_dataArea.Location.X + RowNamesWidth + ((weekWidth / 7) * j))
                        ' Each bar is one day column wide and RowHeight - 18 tall, centered in the
                        ' band and set 9 pixels below the top of a RowHeight-high slot. Example: a
                        ' band of 28 with RowHeight 23 puts it at y - 5 + 2.5 + 9 = y + 6.5 with
                        ' height 5. A RowHeight of 18 or less gives no positive height.
                        _graph.FillRectangle(chartCellBrush_Light, xx, CSng(y - CellPadding + ((RowNamesHeight(i) + AdditionalDataHeight(i) + CellPadding - RowHeight) / 2) + 9), CSng(weekWidth / 7), CSng(RowHeight - 18))
                    End If
                Next
                Dim RowName As String = CStr(RowNames(i)).Substring(1)

                _graph.DrawString(RowName, TextFont, textBrush, New RectangleF(point_start.X + 5, y, CSng(RowNamesWidth - 5), CSng(RowNamesHeight(i))))

                Dim rowNameKey As String = CStr(RowNames(evolutionaryGroupStartsAt)) & ":" & CStr(RowNames(i))
                If AdditionalData.ContainsKey(rowNameKey) Then
                    Dim additionalDataString As String = CStr(AdditionalData(rowNameKey))
                    If additionalDataString.Length > 0 Then
                        RowName = (additionalDataString)
                        ' The additional text sits directly under the name, starting CellPadding
                        ' above the name's measured bottom.
                        _graph.DrawString(AdditionalData_Prefix & RowName, AdditionalData_TextFont, chartCellBrush_Dark, New RectangleF(point_start.X + 5, y + _rowNamesHeight(i) - CellPadding, RowNamesWidth - 5, AdditionalDataHeight(i)))
                    End If
                End If
            End If
            ' These fields are already filled because Draw read RowsHeight, which ran
            ' SetRowsHeight.
            y += _rowNamesHeight(i) + _additionalDataHeight(i) + CellPadding
            _graph.DrawLine(SeparatorPen, point_start.X, y - CellPadding, Me.Width, y - CellPadding)
        Next
        textBrush.Dispose()
        chartCellBrush_Dark.Dispose()
        evUnGoupBrush.Dispose()
        chartCellBrush_Light.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the vertical grid over both weekday bands and the data area, then paints the header
    ''' text through DrawFooter.
    ''' </summary>
    Private Sub DrawHeader(ByVal area As RectangleF)
        Dim startPoint_x As Single = point_start.X + RowNamesWidth
        Dim startPoint_y As Single = _whiteArea_Upper.Top + 3
        Dim endPoint_y As Single = _whiteArea_Lower.Bottom
        Dim thinSeparatorPen As New Pen(Color.FromArgb(100, Color.LightGray))
        ' Heavy line separating the name column from the day columns.
        _graph.DrawLine(SeparatorPen, startPoint_x, startPoint_y, startPoint_x, endPoint_y - 3)
        ' Example: a Wednesday FromDate stops at i = 4, the offset of the first Sunday; a Sunday
        ' start gives 0.
        Dim i As Single = 0
        Do While FromDate.AddDays(i).DayOfWeek <> DayOfWeek.Sunday
            i += 1
        Loop
        ' Thin day boundaries before the first Sunday cover only the data area, from the upper
        ' band's bottom to the lower band's top; the last one falls on the Sunday's heavy line.
        For j As Integer = 1 To CInt(i)
            _graph.DrawLine(thinSeparatorPen, CSng(startPoint_x + j * weekWidth / 7), startPoint_y - 3 + _whiteArea_Upper.Height, CSng(startPoint_x + j * weekWidth / 7), _whiteArea_Lower.Top)
        Next
        ' Each pass draws a heavy line at the left edge of a Sunday column within the range, then
        ' steps one week.
        Do While FromDate.AddDays(i) <= ToDate
            _graph.DrawLine(SeparatorPen, startPoint_x + i * weekWidth / 7, startPoint_y, startPoint_x + i * weekWidth / 7, endPoint_y - 3)
            Dim counter As Integer = 1
            Do While counter <= 7
                ' Thin lines stop at ToDate's column. The counter 7 line falls on the next Sunday's
                ' heavy line.
                If FromDate.AddDays(i + counter) <= ToDate Then
                    _graph.DrawLine(thinSeparatorPen, CSng(startPoint_x + i * weekWidth / 7 + counter * weekWidth / 7), startPoint_y - 3 + _whiteArea_Upper.Height, CSng(startPoint_x + i * weekWidth / 7 + counter * weekWidth / 7), _whiteArea_Lower.Top)
                End If
                counter += 1
            Loop
            i += 7
        Loop
        thinSeparatorPen.Dispose()
        DrawFooter(area)
    End Sub
    ''' <summary>
    ''' Returns a one-letter initial. Tuesday/Thursday and Saturday/Sunday share letters, and
    ''' DrawSpecificArea tells Sunday apart only by drawing it in red.
    ''' </summary>
    Private Function GetWeekDayName(ByVal d As Date) As String
        Select Case d.DayOfWeek
            Case DayOfWeek.Monday : Return "M"
            Case DayOfWeek.Tuesday : Return "T"
            Case DayOfWeek.Wednesday : Return "W"
            Case DayOfWeek.Thursday : Return "T"
            Case DayOfWeek.Friday : Return "F"
            Case DayOfWeek.Saturday : Return "S"
            Case DayOfWeek.Sunday : Return "S"
        End Select
        Return Nothing
    End Function
#End Region
End Class
