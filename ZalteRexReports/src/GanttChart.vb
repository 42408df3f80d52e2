' Renders a Gantt chart of days into a new bitmap: Draw sizes the image from the row names and the
' day count of ChartData, creates the Graphics that every other method draws on, and calls
' DrawScale, which lays out a name column, a two-band date header and the data area, then draws
' the grid, bars, date labels and row names through drowRowName. The date axis runs in whole
' Monday-based weeks found by GetStartWeekDay. The shared fields _graph, _width, _height and the
' two areas are valid only during Draw, and styling properties must be set before it.
Imports System.Drawing.Drawing2D
Public Class GanttChart

#Region "Fields"
    Private Const _titlepad As Single = 2
    Private Const _barheight As Single = 20
    Private Const _barpad As Single = 10
    ''' <summary>
    ''' Row names wider than this are truncated; with minDistance it also places the chart area at x
    ''' = 210.
    ''' </summary>
    Private Const RowNameWidth As Integer = 200
    ''' <summary>
    ''' Row pitch; bars are 20 high and start 10 pixels into the row, so a bar ends exactly on its
    ''' row's lower line.
    ''' </summary>
    Private const rowHeight As Integer = 30
    Private const minDistance As integer = 10


    Private _headerArea As RectangleF
    Private _dataArea As RectangleF
    ''' <summary>
    ''' Pixels per day when sizing the bitmap, so 30 days need 600 pixels and are lifted to the
    ''' 900-pixel minimum.
    ''' </summary>
    Private cellWidth As Integer = 20
#End Region

#Region "Properties"

    Private _width, _height As Integer
    Private _backcolor As Color = Color.FromArgb(255, 200, 220, 240)
    Public Property BackColor() As Color
        Get
            Return _backcolor
        End Get
        Set(ByVal Value As Color)
            _backcolor = Value
        End Set
    End Property

    Private _titlefont As Font = New Font("Verdana", 8)
    Public Property TitleFont() As Font
        Get
            Return _titlefont
        End Get
        Set(ByVal Value As Font)
            _titlefont = Value
        End Set
    End Property

    Private _titlefontcolor As Color = Color.Black
    Public Property TitleFontColor() As Color
        Get
            Return _titlefontcolor
        End Get
        Set(ByVal Value As Color)
            _titlefontcolor = Value
        End Set
    End Property

    Private _separatorPen As Pen = New Pen(Color.Black)
    Public Property SeparatorPen() As Pen
        Get
            Return _separatorPen
        End Get
        Set(ByVal Value As Pen)
            _separatorPen = Value
        End Set
    End Property

    Private _barcolor As Color = Color.FromArgb(200, 20, 30, 45)
    Public Property BarColor() As Color
        Get
            Return _barcolor
        End Get
        Set(ByVal Value As Color)
            _barcolor = Value
        End Set
    End Property

    Private _barbordercolor As Color = Color.Black
    Public Property BarBorderColor() As Color
        Get
            Return _barbordercolor
        End Get
        Set(ByVal Value As Color)
            _barbordercolor = Value
        End Set
    End Property

    Private _upperscalefont As Font = New Font("Verdana", 8, FontStyle.Bold)
    Public Property UpperScaleFont() As Font
        Get
            Return _upperscalefont
        End Get
        Set(ByVal Value As Font)
            _upperscalefont = Value
        End Set
    End Property

    Private _upperscalefontcolor As Color = Color.Green
    Public Property UpperScaleFontColor() As Color
        Get
            Return _upperscalefontcolor
        End Get
        Set(ByVal Value As Color)
            _upperscalefontcolor = Value
        End Set
    End Property

    Private _upperscalebackcolor As Color = Color.DarkGray
    Public Property UpperScaleBackColor() As Color
        Get
            Return _upperscalebackcolor
        End Get
        Set(ByVal Value As Color)
            _upperscalebackcolor = Value
        End Set
    End Property

    Private _lowerscalefont As Font = New Font("Verdana", 8)
    Public Property LowerScaleFont() As Font
        Get
            Return _lowerscalefont
        End Get
        Set(ByVal Value As Font)
            _lowerscalefont = Value
        End Set
    End Property

    Private _lowerscalefontcolor As Color = Color.Green
    Public Property LowerScaleFontColor() As Color
        Get
            Return _lowerscalefontcolor
        End Get
        Set(ByVal Value As Color)
            _lowerscalefontcolor = Value
        End Set
    End Property

    Private _lowerscalebackcolor As color = color.DarkGray
    Public Property LowerScaleBackColor() As Color
        Get
            Return _lowerscalebackcolor
        End Get
        Set(ByVal Value As Color)
            _lowerscalebackcolor = Value
        End Set
    End Property

    Private _bmp As Bitmap
    Private _graph As Graphics
    Private _fromDate, _toDate As DateTime
    Public Property FromDate() As DateTime
        Get
            Return _fromDate
        End Get
        Set(ByVal Value As DateTime)
            _fromDate = Value
        End Set
    End Property

    Public Property ToDate() As DateTime
        Get
            Return _toDate
        End Get
        Set(ByVal Value As DateTime)
            _toDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Dimension 0 indexes days from FromDate and dimension 1 indexes rows; a True cell gets a bar.
    ''' </summary>
    Private _data(,) As Boolean
    Public Property ChartData() As Array
        Get
            Return _data
        End Get
        Set(ByVal Value As Array)
            ' The assignment casts the Array to a two-dimensional Boolean array, so any other
            ' shape or element type throws InvalidCastException.
            _data = Value
        End Set
    End Property

    Private _rowNames As ArrayList
    ''' <summary>
    ''' Callers fill this list after construction; each name labels the row of the same index, and
    ''' the count sets the bitmap height.
    ''' </summary>
    Public ReadOnly Property RowNames() As ArrayList
        Get
            Return _rowNames
        End Get
    End Property


    Private _upperScaleLabelFormat As String
    Public Property UpperScaleLabelFormat() As String
        Get
            Return _upperScaleLabelFormat
        End Get
        Set(ByVal Value As String)
            _upperScaleLabelFormat = Value
        End Set
    End Property

    Private _lowerscaleLabelFormat As String
    Public Property LowerScaleLabelFormat() As String
        Get
            Return _lowerscaleLabelFormat
        End Get
        Set(ByVal Value As String)
            _lowerscaleLabelFormat = Value
        End Set
    End Property

#End Region

#Region "Constructor"
    Sub New(ByVal fromDate As DateTime, ByVal toDate As Datetime, ByVal data(,) As Boolean)
        _fromDate = fromDate
        _toDate = toDate
        _data = data
        _rowNames = New ArrayList
    End Sub
#End Region

#Region "Drawing"
    Public Function Draw() As Bitmap
        ' Header is two bands of upper-scale font height plus 5; with a font height of 13, three
        ' rows give 90 + 36 = 126 pixels.
        _height = rowHeight * RowNames.Count + (UpperScaleFont.GetHeight() + 5) * 2
        _width = cellwidth * (ChartData.GetUpperBound(0) + 1)
        If _width < 900 Then _width = 900
        _bmp = New Bitmap(_width, _height)

        Try
            _graph = Graphics.FromImage(_bmp)
            _graph.CompositingQuality = CompositingQuality.HighQuality

            _graph.FillRectangle(New SolidBrush(_backcolor), -1, -1, _bmp.Width + 1, _bmp.Height + 1)
            DrawScale()
        Finally
            ' Disposed even when drawing throws, so _graph is unusable after Draw and DrawScale
            ' cannot run on its own.
            If Not _graph Is Nothing Then _graph.Dispose()
        End Try

        Return _bmp
    End Function

#End Region

#Region "Drawing"
    Private Sub DrawScale()
        Dim dateIter As DateTime = Me.FromDate
        Dim maxScaleWidth As Single = 210

        Dim i, j, unit, lowerscalewidth As Integer
        Dim startDate, endDate As DateTime
        Dim unitLen, unitPos

        Dim index As Integer

        lowerscalewidth = UpperScaleFont.GetHeight + 5
        ' The chart starts at x = 210, which is RowNameWidth plus minDistance, and its width
        ' _width - 210 reaches the right edge.
        _headerArea = New RectangleF(maxScaleWidth, 0, _width - RowNameWidth - minDistance, lowerscalewidth * 2)
        _dataArea = New RectangleF(maxScaleWidth, _headerArea.Height, _width - RowNameWidth - minDistance, _height - _headerArea.Height)

        ' Header
        _graph.DrawLine(SeparatorPen, 0, _headerArea.Height, _width, _headerArea.Height)
        _graph.DrawLine(SeparatorPen, maxScaleWidth, _headerArea.Height / 2, _width, _headerArea.Height / 2)
        _graph.DrawLine(SeparatorPen, maxScaleWidth, 0, maxScaleWidth, _height)

        For index = 1 To RowNames.Count
            _graph.DrawLine(SeparatorPen, 0, _headerArea.Height + rowHeight * index, _width, _headerArea.Height + rowHeight * index)
        Next

        ' Both formats are reset on every draw, so values set on the properties beforehand are
        ' overwritten.
        Me.LowerScaleLabelFormat = "dd MMMM"
        Me.UpperScaleLabelFormat = "MMMM yyyy"


        'drawDateScale
        unitPos = _headerArea.Left
        ' The axis covers whole weeks, from the Monday of FromDate's week to the Monday after
        ' ToDate's week; for FromDate a Wednesday and ToDate the Friday nine days later, startDate
        ' is two days earlier and endDate three days after ToDate, a 14-day span.
        startDate = GetStartWeekDay(FromDate)
        endDate = GetStartWeekDay(ToDate.AddDays(7))
        ' Pixels per day; a 900-pixel image leaves 690 for the chart, so 14 days give about 49.3.
        unitLen = _headerArea.Width / (endDate.Subtract(startDate).Days)

        ' Draw dataScale separators
        SeparatorPen.DashStyle = DashStyle.Dash

        ' The first day line is drawn here because the loop starts at day 2; day lines are skipped
        ' when a day is 10 pixels or narrower.
        If unitLen > 10 Then _graph.DrawLine(SeparatorPen, _headerArea.Left + unitLen, _headerArea.Height, _headerArea.Left + unitLen, _height)

        SeparatorPen.DashStyle = DashStyle.Solid

        For index = 2 To endDate.Subtract(startDate).Days
            ' Every seventh day gets a solid week tick in the lower header band, then the shared
            ' SeparatorPen is switched to dashed for the day line and back, since the same pen
            ' draws the solid lines elsewhere.
            If index Mod 7 = 0 Then _graph.DrawLine(SeparatorPen, _headerArea.Left + unitLen * index, _headerArea.Height / 2, _headerArea.Left + unitLen * index, _headerArea.Height)
            SeparatorPen.DashStyle = DashStyle.Dash

            If unitLen > 10 Then _graph.DrawLine(SeparatorPen, _headerArea.Left + unitLen * index, _headerArea.Height, _headerArea.Left + unitLen * index, _height)
            SeparatorPen.DashStyle = DashStyle.Solid
        Next

        Dim startX As Integer

        ' Days from the Monday start to FromDate, 0 to 6, so ChartData column 0 lands under
        ' FromDate; 2 in the example above.
        startX = FromDate.Subtract(startDate).Days

        ' Draw data itself
        For index = 0 To ChartData.GetUpperBound(0)
            For j = 0 To ChartData.GetUpperBound(1)
                If ChartData.GetValue(index, j) = True Then
                    Using barBrush As New SolidBrush(BarColor)
                        ' With startX 2 and 49.3-pixel days, day 3 of row 1 starts about 246
                        ' pixels into the chart and 40 below the header, since (_barheight -
                        ' cellWidth) / 2 is 0.
                        _graph.FillRectangle(barBrush, _dataArea.Left + (index + startX) * unitLen, _headerArea.Height + j * rowHeight + _barpad - (_barheight - cellWidth) / 2, unitLen, _barheight)
                    End Using
                End If
            Next
        Next

        ' A span within one month shows one month name; otherwise the start and end months are
        ' joined by a hyphen, and endDate can fall in a later month than ToDate.
        If startDate.Month = endDate.Month Then
            Dim upperScale As String = startDate.ToString(UpperScaleLabelFormat)
            Dim upperScaleLabelLen As Single = _graph.MeasureString(upperScale, UpperScaleFont).Width

            _graph.DrawString(upperScale, UpperScaleFont, New SolidBrush(UpperScaleFontColor), _headerArea.Left, 5)

        Else
            Dim upperScale As String = startDate.ToString(UpperScaleLabelFormat) & "-" & endDate.ToString(UpperScaleLabelFormat)
            Dim upperScaleLabelLen As Single = _graph.MeasureString(upperScale, UpperScaleFont).Width

            _graph.DrawString(upperScale, UpperScaleFont, New SolidBrush(UpperScaleFontColor), _headerArea.Left, 5)

        End If

        ' Draw data scale
        unit = endDate.Subtract(startDate).Days / 7
        ' Weeks are counted exactly since both ends are Mondays; endDate now holds the previous
        ' label's date, so only a label whose year differs from the one before gets the year.
        dateIter = startDate
        endDate = dateIter

        For i = 0 To unit - 1
            Dim lowerScaleLabel As String = dateIter.ToString(LowerScaleLabelFormat)
            Dim lowerScaleLabelLen As Single = _graph.MeasureString(lowerScaleLabel, LowerScaleFont).Width

            ' Create optimal view
            If dateIter.Year <> endDate.Year Then
                LowerScaleLabelFormat = "dd MMMM yyyy"
            Else
                LowerScaleLabelFormat = "dd MMMM"
            End If
            lowerScaleLabel = dateIter.ToString(LowerScaleLabelFormat)
            lowerScaleLabelLen = _graph.MeasureString(lowerScaleLabel, LowerScaleFont).Width

            ' Falls back to dd.MM, then dd, when the label is wider than one week, unitLen * 7;
            ' the dd form is drawn without measuring.
            If lowerScaleLabelLen > unitLen * 7 Then
                LowerScaleLabelFormat = "dd.MM"
                lowerScaleLabel = dateIter.ToString(LowerScaleLabelFormat)
                lowerScaleLabelLen = _graph.MeasureString(lowerScaleLabel, LowerScaleFont).Width

                If lowerScaleLabelLen > unitLen * 7 Then
                    LowerScaleLabelFormat = "dd"
                End If
            End If

            ' Labels sit at the start of each week, 5 pixels below the header's middle line.
            _graph.DrawString(dateIter.ToString(LowerScaleLabelFormat), LowerScaleFont, New SolidBrush(LowerScaleFontColor), _dataArea.Left + unitLen * 7 * i, _headerArea.Height / 2 + 5)

            endDate = dateIter
            dateIter = dateIter.AddDays(7)
        Next

        index = 0

        For Each sRowName As String In RowNames
            drowRowName(sRowName, index)
            index += 1
        Next
    End Sub

    Private Sub drowRowName(ByVal s As String, ByVal i As Integer)
        Dim strWdth As Long = _graph.MeasureString(s, TitleFont).Width

        If strWdth <= RowNameWidth Then
            _graph.DrawString(s, TitleFont, New SolidBrush(TitleFontColor), 5, _headerArea.Height + i * rowHeight + 12)
            Exit Sub
        End If

        ' Longer names are clipped to a one-line, 192-pixel box trimmed at a character, and an
        ' ellipsis is drawn from x = 192 over its end.
        Dim stringFormat As StringFormat = New StringFormat(StringFormatFlags.NoWrap)
        stringFormat.Trimming = StringTrimming.Character

        _graph.DrawString(s, TitleFont, New SolidBrush(TitleFontColor), New RectangleF(5, _headerArea.Height + i * rowHeight + 12, RowNameWidth - 8, _barheight), stringFormat)
        _graph.DrawString("...", TitleFont, New SolidBrush(TitleFontColor), RowNameWidth - 8, _headerArea.Height + i * rowHeight + 12)

    End Sub

#End Region
    ''' <summary>
    ''' Moves d back to the Monday of its week, keeping the time of day; a Sunday goes back six
    ''' days.
    ''' </summary>
    Private Function GetStartWeekDay(ByVal d As DateTime) As DateTime
        Select Case d.DayOfWeek
            Case DayOfWeek.Monday
                Return d
            Case DayOfWeek.Tuesday
                Return d.AddDays(-1)
            Case DayOfWeek.Wednesday
                Return d.AddDays(-2)
            Case DayOfWeek.Thursday
                Return d.AddDays(-3)
            Case DayOfWeek.Friday
                Return d.AddDays(-4)
            Case DayOfWeek.Saturday
                Return d.AddDays(-5)
            Case DayOfWeek.Sunday
                Return d.AddDays(-6)
        End Select
    End Function
End Class
