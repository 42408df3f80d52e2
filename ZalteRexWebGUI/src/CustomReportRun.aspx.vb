Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports ZalteRex.Web.DatePicker
Imports ZalteRex.BusinessLogic
Imports ReportGenerator.Entities
Imports ReportGenerator.Operations
Imports System.Collections
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Operations


''' <summary>
''' Runs a user-defined report template with filters the user fills in, and shows the result as HTML
''' produced by an XSLT transform, with a second path that exports the same report for Excel. On
''' every request, Page_Init loads the template named by the "id" query value and binds its fields
''' to gridFilters, whose ItemDataBound handler builds one filter editor per field and counts the
''' visible filters. Page_Load then either runs the report at once or waits for buttonRun.
''' GetFilterValues rebuilds _template.Filter from the grid, and DoRun queries, renders and stores
''' the template in Session. The "export=html" request reads that Session template back, so export
''' works only after a run.
''' </summary>
Public Class CustomReportRun
    Inherits ZalteRex.Common.LocalizedPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        If Not Request.Item("id") Is Nothing Then
            ' The template is loaded and the grid is bound here, in Init, on every request,
            ' including postbacks. This means the dynamically added dropdown checkboxes exist
            ' again before posted values are applied, so their checked states survive the round
            ' trip.
            _template = CType(TemplateService.Mapper.Find(Request.Item("id")), Template)
            ' Binding raises dgFilters_ItemDataBound for each field, which also sets
            ' _visibleFiltersCount before Page_Load reads it.
            BindFilters()
        End If
        InitializeComponent()
    End Sub

#End Region


#Region " Variables "

    ''' <summary>
    ''' Stays an empty Template when no "id" is given. Page_Init replaces it with the stored
    ''' template, and the export path replaces it with the Session copy.
    ''' </summary>
    Private _template As New Template
#End Region

    ''' <summary>
    ''' Fetches report data lazily, at most once per request, using _template as it stands at first
    ''' access. During binding in Page_Init, that is before GetFilterValues has rebuilt the filter,
    ''' so the dropdown choices come from the template's stored filter.
    ''' </summary>
    Private ReadOnly Property Data() As DataView
        Get
            If _data Is Nothing Then
                _data = CType(CustomReportService.GetReportData(_template, CurrentUser), DataView)
            End If

            Return _data
        End Get
    End Property
    ''' <summary>
    ''' Backing cache for Data. DoRun does not use it and always queries again with the current
    ''' filter.
    ''' </summary>
    Private _data As DataView

    ''' <summary>
    ''' Counts grid rows left visible by dgFilters_ItemDataBound. A count of zero lets the first GET
    ''' run the report without waiting for the Run button.
    ''' </summary>
    Private _visibleFiltersCount As Integer = 0


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Export request: the template comes from Session, where DoRun put it, and the data is
        ' queried again with that template's filter.
        If Request.Item("export") = "html" Then
            _template = CType(Session("CustomReportTemplate"), Template)
            ' Without a prior run in this session there is nothing to export, and the page
            ' continues with no output of its own.
            If _template Is Nothing Then Exit Sub

            Dim xmlDoc As System.Xml.XmlDocument
            Dim dv As DataView = CType(CustomReportService.GetReportData(_template, CurrentUser), DataView)

            xmlDoc = TemplateService.GetXMLReport(_template, dv)
            Dim str As New IO.StringWriter
            Dim h As HtmlTextWriter
            Dim lab As New System.Web.UI.WebControls.Label
            lab.Text = _template.Name
            h = New HtmlTextWriter(str)
            ' The report name is rendered as a label into the same StringWriter first, so the
            ' exported content starts with the title, followed by the XSLT output.
            lab.RenderControl(h)

            Dim xslr As New System.Xml.Xsl.XslTransform
            xslr.Load(ZalteRex.Common.Configuration.ReportsXSLTFolder & ZalteRex.Common.Configuration.ReportsXSLTDisplay)
            ' The same stylesheet as the on-screen view is used, so the export matches what DoRun
            ' displayed.
            xslr.Transform(xmlDoc.CreateNavigator, Nothing, str, Nothing)

            ' open it as an excel file
            ZalteRex.Common.Tools.ClientOpenExcel(Response, str, _template.Name)
        Else
            ' On the first GET the filter controls still hold their defaults from binding, so
            ' GetFilterValues turns those defaults into the initial filter. For example, every
            ' dropdown checkbox starts checked.
            If Not IsPostBack Then

                labelReportName.Text = _template.Name

                'open template , set filters

                GetFilterValues()

                'if no filters then do run after page load
                If _visibleFiltersCount = 0 Then
                    ' With no filters to fill in, the report runs immediately. Otherwise the
                    ' results area stays hidden until buttonRun_Click.
                    DoRun()
                Else
                    tableNoData.Visible = False
                    hlPrintReport.Visible = False
                    PrinterIcon.Visible = False
                    hlExport.Visible = False
                    ExportIcon.Visible = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Only rows showing the date-range editor (cell 7) are processed. Every other row type lacks
    ''' these controls, and FindControl would return Nothing for them.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        For Each dgFields As DataGridItem In gridFilters.Items
            If CType(dgFields.Cells(7), TableCell).Visible Then

                Dim rbManual As CheckBox = CType(dgFields.FindControl("rbManual"), CheckBox)
                Dim rbAutomatic As CheckBox = CType(dgFields.FindControl("rbAutomatic"), CheckBox)
                Dim jsDateFrom As JSCalendar.JSCalendarControl = CType(dgFields.FindControl("jsdpDateFrom"), JSCalendar.JSCalendarControl)
                Dim jsDateTo As JSCalendar.JSCalendarControl = CType(dgFields.FindControl("jsdpDateTo"), JSCalendar.JSCalendarControl)
                Dim listAutoRangeType As DropDownList = CType(dgFields.FindControl("listAutoRangeType"), DropDownList)

                ' Client IDs are formed from UniqueID with ':' replaced by '_'. The suffixes
                ' "_textBoxDate" and "_buttonPopup" address the calendar's inner text box and
                ' popup button. Clicking Manual enables both calendars and disables the
                ' automatic-range list.
                rbManual.Attributes.Add("onclick", "document.getElementById('" + jsDateFrom.UniqueID.Replace(":", "_") + "_textBoxDate').removeAttribute('disabled'); document.getElementById('" + jsDateFrom.UniqueID.Replace(":", "_") + "_buttonPopup').removeAttribute('disabled'); document.getElementById('" + jsDateTo.UniqueID.Replace(":", "_") + "_textBoxDate').removeAttribute('disabled'); document.getElementById('" + jsDateTo.UniqueID.Replace(":", "_") + "_buttonPopup').removeAttribute('disabled'); document.getElementById('" + listAutoRangeType.UniqueID.Replace(":", "_") + "').setAttribute('disabled','disabled'); ")
                ' This is the mirror of the Manual handler: Automatic disables both calendars and
                ' enables the range list, so only one way of giving the range is editable at a
                ' time.
                rbAutomatic.Attributes.Add("onclick", "document.getElementById('" + jsDateFrom.UniqueID.Replace(":", "_") + "_textBoxDate').setAttribute('disabled','disabled'); document.getElementById('" + jsDateFrom.UniqueID.Replace(":", "_") + "_buttonPopup').setAttribute('disabled','disabled'); document.getElementById('" + jsDateTo.UniqueID.Replace(":", "_") + "_textBoxDate').setAttribute('disabled','disabled'); document.getElementById('" + jsDateTo.UniqueID.Replace(":", "_") + "_buttonPopup').setAttribute('disabled','disabled'); document.getElementById('" + listAutoRangeType.UniqueID.Replace(":", "_") + "').removeAttribute('disabled'); ")

                ' Server-side Enabled is set from the posted radio states, so the rendered page
                ' starts in the same enabled/disabled state that the onclick scripts would
                ' produce.
                listAutoRangeType.Enabled = rbAutomatic.Checked
                jsDateFrom.Enabled = rbManual.Checked
                jsDateTo.Enabled = rbManual.Checked
            End If
        Next

        Exit Sub

    End Sub

    ''' <summary>
    ''' Rebuilds _template.Filter from scratch out of the grid rows. Each row adds one condition,
    ''' and only when a usable value was entered. The function returns False only when a string
    ''' filter fails the special-character check; buttonRun_Click then skips DoRun. Conditions built
    ''' for earlier rows remain on _template.Filter in that case.
    ''' </summary>
    Private Function GetFilterValues() As Boolean
        'fills template with filters

        'root level
        _template.Filter = Nothing
        ' Rows hidden by ItemDataBound are still in Items; each row is matched back to its
        ' template field through the field name shown in its label.
        For Each dgFields As DataGridItem In gridFilters.Items
            'DATA GRID fields

            'level1
            'fields
            Dim fld As ReportGenerator.Entities.TemplateField = _template.Fields.FindField(CType(dgFields.FindControl("labelFieldName"), Label).Text)
            Dim cond As New FieldFilterCondition(fld)

            ' The filter type and datatype choose which editor control to read. These pairings
            ' follow the same ones dgFilters_ItemDataBound used to decide which cell to show.
            Select Case fld.DefaultFilterType
                Case DefaultFilterTypeEnum.ExactValue
                    'level2

                    Select Case fld.Datatype
                        Case DataTypeEnum.Boolean
                            'boolean case
                            ''''''level3
                            Dim rb As RadioButtonList = CType(dgFields.FindControl("rbBoolean"), RadioButtonList)
                            ' With no radio option selected, SelectedValue is empty and
                            ' Boolean.Parse throws. The value then becomes Nothing and no
                            ' condition is added.
                            Try
                                cond.ConditionType = FilterConditionTypeEnum.Exact
                                cond.Value = Boolean.Parse(rb.SelectedValue)
                            Catch
                                cond.Value = Nothing
                            End Try



                        Case DataTypeEnum.DateTime
                            'datetime case
                            ''''''level3
                            Dim jsDate As JSCalendar.JSCalendarControl = CType(dgFields.FindControl("jsdpDate"), JSCalendar.JSCalendarControl)
                            ' A blank or unparsable calendar date leaves the value Nothing, so the
                            ' field is not filtered.
                            Try
                                cond.Value = Convert.ToDateTime(jsDate.Date)
                            Catch ex As Exception
                                cond.Value = Nothing
                            End Try


                        Case DataTypeEnum.Decimal
                            'decimal case
                            ''''''level3
                            Dim txtBox As TextBox = CType(dgFields.FindControl("textBoxDecimal"), TextBox)
                            ' A blank or non-numeric entry fails the conversion and drops the
                            ' condition. For example, "12.5" becomes 12.5, while "abc" adds no
                            ' filter.
                            Try
                                cond.Value = Convert.ToDecimal(txtBox.Text)
                            Catch ex As Exception
                                cond.Value = Nothing
                            End Try


                        Case DataTypeEnum.Integer
                            'integer case
                            ''''''level3
                            Dim txtBox As TextBox = CType(dgFields.FindControl("textBoxInteger"), TextBox)
                            ' Convert.ToInt32 rejects fractions and values outside the Int32
                            ' range. Any failure leaves the field unfiltered.
                            Try
                                cond.Value = Convert.ToInt32(txtBox.Text)
                            Catch ex As Exception
                                cond.Value = Nothing
                            End Try

                        Case DataTypeEnum.String
                            'string case
                            ''''''level3
                            Dim txtBox As TextBox = CType(dgFields.FindControl("textBoxString"), TextBox)
                            Dim specCharsValidator As CustomValidator = CType(dgFields.FindControl("validateSpecialChars"), CustomValidator)
                            ' The handler is attached only for this one Validate call, so the
                            ' validator checks this text box with validateSpecChars, and it is
                            ' detached again when the check passes.
                            AddHandler specCharsValidator.ServerValidate, AddressOf validateSpecChars
                            specCharsValidator.Validate()
                            If Not (specCharsValidator.IsValid) Then
                                ' Returning here stops processing of the remaining rows.
                                Return False
                            Else
                                RemoveHandler specCharsValidator.ServerValidate, AddressOf validateSpecChars
                            End If

                            ' An empty box adds no condition, rather than filtering on an empty
                            ' string.
                            If txtBox.Text = "" Then
                                'added for the fix of null =""
                                cond.Value = Nothing
                            Else
                                cond.Value = txtBox.Text
                                ' Non-empty text becomes a substring match, not an exact one, even
                                ' though the filter type is ExactValue.
                                cond.ConditionType = FilterConditionTypeEnum.Contains
                            End If

                    End Select


                ' Every range condition is Between, with a two-element array of {from, to} of the
                ' field's type.
                Case DefaultFilterTypeEnum.Range
                    'level2
                    cond.ConditionType = FilterConditionTypeEnum.Between
                    Select Case fld.Datatype
                        Case DataTypeEnum.DateTime
                            'datetime case
                            ''''''level3
                            If CType(dgFields.FindControl("rbManual"), CheckBox).Checked Then
                                Dim jsDateFrom As JSCalendar.JSCalendarControl = CType(dgFields.FindControl("jsdpDateFrom"), JSCalendar.JSCalendarControl)
                                Dim jsDateTo As JSCalendar.JSCalendarControl = CType(dgFields.FindControl("jsdpDateTo"), JSCalendar.JSCalendarControl)

                                Dim dateFrom, dateTo As DateTime
                                ' An unreadable From date falls back to DateTime.MinValue, and an
                                ' unreadable To date falls back to MaxValue, so one blank end
                                ' gives an open-ended range.
                                Try
                                    dateFrom = Convert.ToDateTime(jsDateFrom.Date)
                                Catch ex As Exception
                                    dateFrom = DateTime.MinValue
                                End Try
                                Try
                                    dateTo = Convert.ToDateTime(jsDateTo.Date)
                                Catch ex As Exception
                                    dateTo = DateTime.MaxValue
                                End Try

                                ' Only when both ends are blank or invalid is the condition
                                ' dropped. For example, From = 1 May with To blank gives {1 May,
                                ' DateTime.MaxValue}.
                                If Not ((dateFrom = DateTime.MinValue) And (dateTo = DateTime.MaxValue)) Then
                                    cond.Value = New DateTime() {dateFrom, dateTo}
                                Else
                                    cond.Value = Nothing
                                End If

                            ElseIf CType(dgFields.FindControl("rbAutomatic"), CheckBox).Checked Then

                                Dim rangeType As String = CType(CType(dgFields.FindControl("listAutoRangeType"), DropDownList).SelectedValue, String)

                                ' Each automatic range is computed from Today at request time.
                                ' "today" gives {today 00:00, tomorrow 00:00}, and "yesterday"
                                ' gives {yesterday 00:00, today 00:00}.
                                If rangeType = "today" Then
                                    cond.Value = New DateTime() {Today(), Today.AddDays(+1)}
                                ElseIf rangeType = "yesterday" Then
                                    cond.Value = New DateTime() {Today.AddDays(-1), Today()}
                                ElseIf rangeType = "currentweek" Then
                                    Dim startDate As DateTime = Today
                                    Dim endDate As DateTime = Today
                                    ' The week bounds come from
                                    ' TimeEntryService.FillCorrectStartEndDates, given today as
                                    ' the reference date; startDate and endDate are set to Today
                                    ' beforehand.
                                    BusinessLogic.Operations.TimeEntryService.FillCorrectStartEndDates(Today, startDate, endDate)
                                    cond.Value = New DateTime() {startDate, endDate}
                                ElseIf rangeType = "previousweek" Then
                                    Dim startDate As DateTime = Today
                                    Dim endDate As DateTime = Today
                                    ' The reference date is moved back 7 days, so the same week
                                    ' calculation yields the previous week.
                                    BusinessLogic.Operations.TimeEntryService.FillCorrectStartEndDates(Today.AddDays(-7), startDate, endDate)
                                    cond.Value = New DateTime() {startDate, endDate}
                                ElseIf rangeType = "currentmonth" Then

                                    Dim dateFrom As New DateTime(Today.Year, Today.Month, 1)
                                    ' Example: on 15 March the range is 1 March 00:00:00 to 31
                                    ' March 23:59:59, because the first day of the next month
                                    ' minus one second is the last second of this month.
                                    Dim dateTo As DateTime = dateFrom.AddMonths(1).AddSeconds(-1)
                                    cond.Value = New DateTime() {dateFrom, dateTo}
                                ElseIf rangeType = "previousmonth" Then

                                    Dim dateFrom As DateTime = (New DateTime(Today.Year, Today.Month, 1)).AddMonths(-1)
                                    ' Example: on 15 March, From is 1 February and To is 1 March
                                    ' minus one second, so a leap year needs no special case.
                                    Dim dateTo As DateTime = (New DateTime(Today.Year, Today.Month, 1)).AddSeconds(-1)
                                    cond.Value = New DateTime() {dateFrom, dateTo}
                                ElseIf rangeType = "currentyear" Then

                                    Dim dateFrom As New DateTime(Today.Year, 1, 1)
                                    ' The range runs from 1 January 00:00:00 to 31 December
                                    ' 23:59:59 of the current year.
                                    Dim dateTo As DateTime = (New DateTime(Today.Year, 1, 1)).AddYears(1).AddSeconds(-1)
                                    cond.Value = New DateTime() {dateFrom, dateTo}
                                ElseIf rangeType = "previousyear" Then

                                    Dim dateFrom As DateTime = (New DateTime(Today.Year, 1, 1)).AddYears(-1)
                                    ' The range runs from 1 January of last year to one second
                                    ' before 1 January of this year.
                                    Dim dateTo As DateTime = (New DateTime(Today.Year, 1, 1)).AddSeconds(-1)
                                    cond.Value = New DateTime() {dateFrom, dateTo}

                                End If

                            Else
                                cond.Value = Nothing
                            End If


                        Case DataTypeEnum.Decimal
                            'decimal case
                            ''''''level3
                            Dim txtBoxFrom As TextBox = CType(dgFields.FindControl("textBoxDecimalFrom"), TextBox)
                            Dim txtBoxTo As TextBox = CType(dgFields.FindControl("textBoxDecimalTo"), TextBox)

                            Dim dFrom, dTo As Decimal
                            ' This uses the same sentinel scheme as the date range:
                            ' Decimal.MinValue stands for a missing From and Decimal.MaxValue for
                            ' a missing To.
                            Try
                                dFrom = Convert.ToDecimal(txtBoxFrom.Text)
                            Catch ex As Exception
                                dFrom = Decimal.MinValue
                            End Try
                            Try
                                dTo = Convert.ToDecimal(txtBoxTo.Text)
                            Catch ex As Exception
                                dTo = Decimal.MaxValue
                            End Try

                            ' Example: From "5" with To blank gives {5, Decimal.MaxValue}; both
                            ' blank gives no condition.
                            If Not ((dFrom = Decimal.MinValue) And (dTo = Decimal.MaxValue)) Then
                                cond.Value = New Decimal() {dFrom, dTo}
                            Else
                                cond.Value = Nothing
                            End If

                        Case DataTypeEnum.Integer
                            'integer case
                            ''''''level3
                            Dim txtBoxFrom As TextBox = CType(dgFields.FindControl("textBoxIntFrom"), TextBox)
                            Dim txtBoxTo As TextBox = CType(dgFields.FindControl("textBoxIntTo"), TextBox)

                            Dim iFrom, iTo As Integer
                            ' Integer bounds use Integer.MinValue and MaxValue as the open ends. A
                            ' non-integer entry such as "3.5" counts as blank.
                            Try
                                iFrom = Convert.ToInt32(txtBoxFrom.Text)
                            Catch ex As Exception
                                iFrom = Integer.MinValue
                            End Try
                            Try
                                iTo = Convert.ToInt32(txtBoxTo.Text)
                            Catch ex As Exception
                                iTo = Integer.MaxValue
                            End Try

                            ' The condition is dropped only when both bounds are missing.
                            If Not ((iFrom = Integer.MinValue) And (iTo = Integer.MaxValue)) Then
                                cond.Value = New Integer() {iFrom, iTo}
                            Else
                                cond.Value = Nothing
                            End If

                    End Select

                Case DefaultFilterTypeEnum.Dropdown
                    ' level2
                    Dim objs() As Object = New Object() {}
                    Dim itemChecked As Boolean = False
                    ' The checkboxes in cell 8 were added by dgFilters_ItemDataBound with the "all
                    ' items" box first. The itemChecked flag skips that first checkbox whatever
                    ' its state, and collects only the checked value boxes after it.
                    For Each cntr As Control In CType(dgFields.Cells(8), TableCell).Controls
                        If cntr.GetType.Equals(GetType(CheckBox)) Then
                            'level2
                            Dim ch As CheckBox = CType(cntr, CheckBox)
                            If ch.Checked And itemChecked Then
                                ReDim Preserve objs(UBound(objs) + 1)
                                ' Blank source values were shown with the "{EMPTY_PARAM}" caption.
                                ' The placeholder is mapped back to an empty string here, so blank
                                ' rows can be selected. For example, checked "A" and
                                ' "{EMPTY_PARAM}" give {"A", ""}.
                                objs(UBound(objs)) = ch.Text.Replace("{EMPTY_PARAM}", "")
                            End If
                            itemChecked = True
                        End If
                    Next
                    cond.Value = objs
            End Select

            ' The SimpleFilter is created on the first usable condition only, so a run with no
            ' usable conditions leaves Filter as Nothing.
            If Not (cond.Value Is Nothing) Then
                If (_template.Filter Is Nothing) Then
                    _template.Filter = New SimpleFilter(FilterDestinationEnum.DataFilter)
                End If
                DirectCast(_template.Filter, SimpleFilter).Conditions.Add(cond)
            End If

        Next

        Return True

    End Function
    ''' <summary>
    ''' Runs the query with the filter just built by GetFilterValues. It shows either the no-data
    ''' table or the transformed report, with the print and export links shown only alongside the
    ''' report.
    ''' </summary>
    Private Sub DoRun()
        'does the dataview
        Dim reportData As DataView = CType(CustomReportService.GetReportData(_template, CurrentUser), DataView)
        ' A template with no fields is treated the same as an empty result.
        If (reportData.Count = 0 Or _template.Fields.Count = 0) Then
            tableNoData.Visible = True
            literalReport.Visible = False
            hlPrintReport.Visible = False
            PrinterIcon.Visible = False
            hlExport.Visible = False
            ExportIcon.Visible = False
        Else
            tableNoData.Visible = False
            literalReport.Visible = True
            hlPrintReport.Visible = True
            PrinterIcon.Visible = True
            hlExport.Visible = True
            ExportIcon.Visible = True
            'return doc
            Dim xmlDoc As System.Xml.XmlDocument
            xmlDoc = TemplateService.GetXMLReport(_template, reportData)

            ' With an "xml" query value, the raw report XML is written in place of the page, and
            ' Response.End stops the rest of the request.
            If Not Request.Item("xml") Is Nothing Then
                'for testing
                Dim writ As New System.Xml.XmlTextWriter(Response.Output)
                Response.Clear()
                xmlDoc.WriteTo(writ)
                Response.Flush()
                Response.End()
            Else
                Dim str As New IO.StringWriter

                Dim xslr As New System.Xml.Xsl.XslTransform
                xslr.Load(ZalteRex.Common.Configuration.ReportsXSLTFolder & ZalteRex.Common.Configuration.ReportsXSLTDisplay)
                xslr.Transform(xmlDoc.CreateNavigator, Nothing, str, Nothing)
                ' The XSLT output goes straight into the literal as HTML markup.
                literalReport.Text = str.ToString
            End If


            ' Kept for the export request in Page_Load, which reads this template, including its
            ' current filter, from Session.
            Session("CustomReportTemplate") = _template
        End If

        ' The "not run" notice is hidden after any run, whether or not it returned data.
        Me.FindControl("spanNoRun").Visible = False
    End Sub

    Private Sub buttonEdit_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles buttonEdit.Click
        ' TemplateID is appended as it stands, without encoding.
        Response.Redirect("CustomReportEdit.aspx?id=" & _template.TemplateID)
    End Sub


    Private Sub buttonRun_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles buttonRun.Click
        ' When the string validation fails, the validator's state is left for rendering and the
        ' report is not rerun.
        If (GetFilterValues()) Then
            DoRun()
        End If
    End Sub

    Private Sub BindFilters()
        ' Each template field becomes one grid row. dgFilters_ItemDataBound decides what that row
        ' shows.
        gridFilters.DataSource = _template.Fields
        gridFilters.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the filter editor for one field. All cells from 1 onward are hidden, and then the
    ''' single cell matching the field's filter type and datatype is shown again. Rows with no
    ''' filter type are hidden.
    ''' </summary>
    Private Sub dgFilters_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridFilters.ItemDataBound

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim tfield As ReportGenerator.Entities.TemplateField = CType(e.Item.DataItem, ReportGenerator.Entities.TemplateField)

            If tfield.DefaultFilterType = DefaultFilterTypeEnum.None Then
                CType(e.Item, DataGridItem).Visible = False
                Exit Sub
            Else
                Dim index As Integer = 0
                Dim itemIndex As Integer = 0

                ' Cell 0 stays visible in every row; cells 1 to the last are hidden before one of
                ' them is re-shown through index.
                For ii As Integer = 1 To gridFilters.Columns.Count - 1
                    CType(CType(e.Item, DataGridItem).Cells(ii), TableCell).Visible = False
                Next

                'level 2
                Select Case tfield.DefaultFilterType
                    Case DefaultFilterTypeEnum.ExactValue
                        Select Case tfield.Datatype
                            Case DataTypeEnum.Boolean
                                ' Cell index per editor, read back by GetFilterValues and
                                ' Page_PreRender: 1 string, 2 decimal, 3 integer, 4 date, 5 to 7
                                ' integer/decimal/date ranges, 8 dropdown, 9 boolean. A
                                ' combination not listed leaves index 0.
                                index = 9
                            Case DataTypeEnum.DateTime
                                index = 4
                            Case DataTypeEnum.Decimal
                                index = 2
                            Case DataTypeEnum.Integer
                                index = 3
                            Case DataTypeEnum.String
                                index = 1
                        End Select
                    Case DefaultFilterTypeEnum.Range
                        Select Case tfield.Datatype
                            Case DataTypeEnum.DateTime
                                index = 7
                            Case DataTypeEnum.Decimal
                                index = 6
                            Case DataTypeEnum.Integer
                                index = 5
                        End Select
                    Case DefaultFilterTypeEnum.Dropdown
                        index = 8
                        Dim helperCheckBox As New CheckBox
                        helperCheckBox.Text = Me.RM.GetResourceString("all_items")
                        helperCheckBox.Checked = True
                        ' Fixed ID so that this box is always the first checkbox in cell 8, which
                        ' GetFilterValues relies on when it skips it.
                        helperCheckBox.ID = "checkAll"

                        CType(CType(e.Item, DataGridItem).Cells(8), TableCell).Controls.Add(helperCheckBox)
                        ' Checking or unchecking "all items" calls the page script CheckAllItems
                        ' with this box's client ID.
                        helperCheckBox.Attributes.Add("onclick", "CheckAllItems('" + helperCheckBox.ClientID + "', this.checked)")

                        Dim tagbr As New HtmlControls.HtmlGenericControl
                        tagbr.TagName = "BR"
                        CType(CType(e.Item, DataGridItem).Cells(8), TableCell).Controls.Add(tagbr)

                        Dim added As New Hashtable

                        ' The choices come from the distinct values of this field's column in the
                        ' report data, sorted by that column.
                        Dim dv As New DataView(Data.Table)

                        dv.Sort = tfield.FieldName

                        For Each drv As DataRowView In dv
                            ' Values are compared after ToString and Trim, so " x" and "x "
                            ' produce one checkbox "x", and a null value becomes an empty string.
                            Dim hlp As Object = drv(tfield.FieldName).ToString.Trim

                            If Not added.ContainsKey(hlp) Then
                                Dim ch As New CheckBox
                                ' A blank value gets the "{EMPTY_PARAM}" caption, which
                                ' GetFilterValues turns back into an empty string.
                                ch.Text = IIf(hlp.ToString = "", "{EMPTY_PARAM}", hlp.ToString)
                                ' IDs are the "all items" client ID plus a running number, so they
                                ' stay the same across requests as long as the data yields the
                                ' same distinct values in the same order.
                                ch.ID = helperCheckBox.ClientID & itemIndex
                                ch.Checked = True
                                ' Clicking a single value calls uncheckAllItem so the page script
                                ' can update the "all items" box.
                                ch.Attributes.Add("onclick", "uncheckAllItem(this, '" + helperCheckBox.ClientID + "');")
                                CType(CType(e.Item, DataGridItem).Cells(8), TableCell).Controls.Add(ch)
                                Dim tag As New HtmlControls.HtmlGenericControl
                                tag.TagName = "BR"
                                CType(CType(e.Item, DataGridItem).Cells(8), TableCell).Controls.Add(tag)
                                added.Add(hlp, hlp)
                                itemIndex = itemIndex + 1

                            End If
                        Next


                        ' With no data rows there is nothing to choose from, so the row is hidden.
                        If dv.Count = 0 Then
                            CType(e.Item, DataGridItem).Visible = False
                        End If


                End Select

                gridFilters.Visible = True

                If CType(e.Item, DataGridItem).Visible() Then
                    ' Counted after hiding, so rows with filter type None and empty dropdowns do
                    ' not count. Page_Load uses the count to decide whether to run at once.
                    _visibleFiltersCount += 1
                End If

                CType(CType(e.Item, DataGridItem).Cells(index), TableCell).Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' In the header, cells from 2 onward are hidden, so only the first two column headers show
    ''' above the per-row editors.
    ''' </summary>
    Private Sub gridFilters_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridFilters.ItemCreated
        If e.Item.ItemType = ListItemType.Header Then
            For ii As Integer = 2 To CType(e.Item, DataGridItem).Cells.Count - 1
                CType(CType(e.Item, DataGridItem).Cells(ii), TableCell).Visible = False
            Next
        End If
    End Sub
    Private Sub ParseStringToGridRows(ByVal str As String)
        Dim rx As New Regex("", RegexOptions.IgnoreCase)

    End Sub


    ''' <summary>
    ''' Validate filters, check if there are special characters 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub validateSpecChars(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.ServerValidateEventArgs)
        Dim str As String = e.Value
        ' Validation fails when the text contains '%' or '*'. For example, "50%" fails while "50
        ' percent" passes. Any other text leaves e.IsValid unchanged.
        If str.IndexOfAny(New Char() {"%"c, "*"c}) > -1 Then
            e.IsValid = False
        End If
    End Sub
End Class
