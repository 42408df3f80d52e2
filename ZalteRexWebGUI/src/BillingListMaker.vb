' Builds the rows of the billing grids on a web page and binds them. BillingListEntry holds one
' row as text and formats its amount and rate as numbers when they are read. BillingListMaker
' fills ArrayLists of these rows for fixed-price and hourly projects, passing one running Decimal
' total ByRef through each builder. For hourly reports, Create adds time rows by the project's
' billing type, then AddPaymentsToHourlyList adds expenses, negated payments and a blank row, and
' AddTaxes may add subtotal and tax rows last. Because of that order, each step's total already
' includes every earlier row. The Bind methods hand the final total to a BillingFormatter and bind
' the list to a DataGrid.
Imports ZalteRex.BusinessLogic
Imports ZalteRex.BusinessLogic.Entities
Imports Project = ZalteRex.BusinessLogic.Entities.Project
Imports Task = ZalteRex.BusinessLogic.Entities.Task
Imports ProjectService = ZalteRex.BusinessLogic.Operations.ProjectService
Imports TaskService = ZalteRex.BusinessLogic.Operations.TaskService
Imports UserService = ZalteRex.BusinessLogic.Operations.UserService
Imports TimeEntryService = ZalteRex.BusinessLogic.Operations.TimeEntryService
Imports ZalteRex.Common
Imports ZalteRex.Reports
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports User = ZalteRex.BusinessLogic.Entities.User

''' <summary>
''' One grid row, kept entirely as strings; callers pass Decimal and Date values that are implicitly
''' converted to String. Fields a constructor does not set stay Nothing.
''' </summary>
Class BillingListEntry
    Dim _am, _desc, _date, _time, _rate, _task As String

    Public Sub New(ByVal description As String, ByVal amount As String)
        _am = amount
        _desc = description
    End Sub
    Public Sub New(ByVal description As String, ByVal time As String, ByVal rate As String, ByVal amount As String)
        _desc = description
        _time = time
        _rate = rate
        _am = amount
    End Sub
    Public Sub New(ByVal dt As String, ByVal description As String, ByVal task As String, ByVal time As String, ByVal rate As String, ByVal amount As String)
        _desc = description
        _time = time
        _rate = rate
        _am = amount
        _date = dt
        _task = task
    End Sub

    ''' <summary>
    ''' Formats numeric text with the N pattern, which adds group separators and the culture's
    ''' default decimals, so "1234.5" shows as 1,234.50 in an en-US culture. Non-numeric text, such
    ''' as the empty strings of the blank row or "Fixed Rate", fails conversion and is returned
    ''' unchanged. Convert.ToDecimal reads Nothing as zero, so an unset rate shows as 0.00.
    ''' </summary>
    Public Shared Function format(ByVal str As String) As String
        Dim f As String = "{0:N}"
        Try
            Return String.Format(f, Convert.ToDecimal(str))
        Catch e As Exception
            Return str
        End Try
    End Function

    Public ReadOnly Property EDate() As String
        Get
            Return _date
        End Get
    End Property

    Public ReadOnly Property Task() As String
        Get
            Return _task
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return _desc
        End Get
    End Property

    Public ReadOnly Property Amount() As String
        Get
            Return format(_am)
        End Get
    End Property
    ''' <summary>
    ''' Unlike Amount and Rate, hours are returned exactly as the Decimal-to-String conversion
    ''' produced them, with no number formatting.
    ''' </summary>
    Public ReadOnly Property Duration() As String
        Get
            Return _time
        End Get
    End Property

    Public ReadOnly Property Rate() As String
        Get
            Return format(_rate)
        End Get
    End Property
End Class

Class BillingListMaker

    ''' <summary>
    ''' Row labels written by AddTaxes; the tax label is followed by the rate text in parentheses.
    ''' </summary>
    Private Shared SUBTOTAL As String = "Subtotal: "
    Private Shared TAXE As String = "Taxes: "

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Shows and fills the fixed-price grid with the rows from CreateFixedList, plus tax rows when
    ''' bUseTax is set. AddTaxes is called with bSummary True, so its labels go in the Description
    ''' field. SetGrid gets Integer.MaxValue where the hourly report passes its count of time rows.
    ''' </summary>
    Shared Sub BindFixedReport(ByVal prj As Project, ByVal bUseTax As Boolean, ByVal TaxRate As String, ByRef dgFixed As DataGrid, ByRef formatter As BillingFormatter)
        Dim fixedList As ArrayList
        Dim total As Decimal = Decimal.Zero

        dgFixed.Visible = True
        fixedList = CreateFixedList(prj, total)
        If bUseTax Then AddTaxes(fixedList, total, TaxRate, True)
        formatter.SetGrid(dgFixed, total, Integer.MaxValue)
        dgFixed.DataSource = fixedList
        dgFixed.DataBind()
    End Sub

    ''' <summary>
    ''' Builds either the summary grid or the detailed hourly grid. With CustomerID -1, Create uses
    ''' the project's own rate. Otherwise that member's HourlyRate becomes the rate; if no member
    ''' has that ID, rate stays zero and every time row is priced at zero.
    ''' </summary>
    Shared Sub BindProjectHourlyReport(ByVal prj As Project, ByVal FromDate As String, ByVal ToDate As String, ByVal bSummary As Boolean, ByVal bUseTax As Boolean, ByVal TaxRate As String,
                                       ByRef dgHourly As DataGrid, ByRef dgDetailed As DataGrid, ByRef formatter As BillingFormatter, ByRef lblTitle As Label,
                                       ByRef tableNoData As Control, Optional ByVal CustomerID As Integer = -1)
        Dim total As Decimal = Decimal.Zero, hourly As ArrayList, tmp As Integer, rate As Decimal
        Dim members As UserCollection
        Dim member As User

        If CustomerID = -1 Then
            hourly = Create(prj, total, FromDate, ToDate, bSummary, -1)
        Else
            members = prj.Members
            For Each member In members
                If member.UserID = CustomerID Then
                    rate = member.HourlyRate
                    Exit For
                End If
            Next
            hourly = Create(prj, total, FromDate, ToDate, bSummary, rate)
        End If
        ' Counts only the rows that came from time data, before expense, payment, blank and tax
        ' rows are added; SetGrid receives this count.
        tmp = hourly.Count
        AddPaymentsToHourlyList(prj, hourly, total, bSummary, FromDate, ToDate)

        ' AddPaymentsToHourlyList always adds a blank row, so a count above one means at least one
        ' time, expense or payment row exists. Otherwise only the no-data control is shown.
        If hourly.Count > 1 Then
            lblTitle.Visible = True
            ' Tax is computed on the net total, after expenses are added and payments subtracted:
            ' a total of 1,000 with TaxRate "10" adds a tax row of 100 and ends at 1,100.
            If bUseTax Then AddTaxes(hourly, total, TaxRate, bSummary)

            If bSummary Then
                formatter.SetGrid(dgHourly, total, tmp)
                dgHourly.DataSource = hourly
                dgHourly.DataBind()
                dgHourly.Visible = True
            Else
                formatter.SetGrid(dgDetailed, total, tmp)
                dgDetailed.DataSource = hourly
                dgDetailed.DataBind()
                dgDetailed.Visible = True
            End If

        Else
            tableNoData.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Adds expenses and payments dated strictly between FromDate and ToDate, so an item dated
    ''' exactly on either bound is left out. Expenses add to sum; payments are shown negated and
    ''' subtracted. Summary rows leave time and rate empty, while detailed rows put the date first.
    ''' Date.Parse throws on range text it cannot read.
    ''' </summary>
    Shared Sub AddPaymentsToHourlyList(ByVal prj As Project, ByRef ListItems As ArrayList, ByRef sum As Decimal, ByVal bSummary As Boolean, ByVal FromDate As String, ByVal ToDate As String)
        Dim e As Expense
        Dim expenses As ExpenseCollection
        Dim payments As PaymentCollection
        Dim p As Payment
        expenses = prj.Expenses
        payments = prj.Payments
        For Each e In expenses
            If (e.ExpenseDate > Date.Parse(FromDate) And e.ExpenseDate < Date.Parse(ToDate)) Then
                If bSummary Then
                    ListItems.Add(New BillingListEntry(e.Description, "", "", e.Amount))
                Else
                    ListItems.Add(New BillingListEntry(e.ExpenseDate, e.Description, "", "", "", e.Amount))
                End If
                sum = sum + e.Amount
            End If
        Next
        For Each p In payments
            If (p.PaymentDate > Date.Parse(FromDate) And p.PaymentDate < Date.Parse(ToDate)) Then
                If bSummary Then
                    ListItems.Add(New BillingListEntry(p.Description, "", "", -p.Amount))
                Else
                    ListItems.Add(New BillingListEntry(p.PaymentDate, p.Description, "", "", "", -p.Amount))
                End If
                sum = sum - p.Amount
            End If
        Next
        ' The blank row is added even when nothing else was, which is why BindProjectHourlyReport
        ' tests Count > 1.
        ListItems.Add(New BillingListEntry("", ""))
    End Sub

    ''' <summary>
    ''' Adds a subtotal row holding the current sum and a tax row of sum times TaxRate percent, then
    ''' adds the tax to sum. For example, a sum of 200 with "7.5" gives 0.075, a tax of 15 and a new
    ''' sum of 215. If TaxRate is not a number, it returns without adding rows or changing sum. In
    ''' summary mode the labels fill the description field; otherwise they fill the date field.
    ''' </summary>
    Shared Sub AddTaxes(ByRef ListItems As ArrayList, ByRef sum As Decimal, ByVal TaxRate As String, ByVal bSummary As Boolean)
        Dim Tax As Decimal = Decimal.Zero
        Try
            Tax = Convert.ToDecimal(TaxRate)
        Catch : Return
        End Try
        Tax = Tax / 100
        Dim taxp As Decimal
        taxp = (sum * Tax)
        If bSummary Then
            ListItems.Add(New BillingListEntry("", SUBTOTAL, "", "", "", sum))
            ListItems.Add(New BillingListEntry("", TAXE & "(" & TaxRate & "%)", "", "", "", taxp))
        Else
            ListItems.Add(New BillingListEntry(SUBTOTAL, "", "", "", "", sum))
            ListItems.Add(New BillingListEntry(TAXE & "(" & TaxRate & "%)", "", "", "", "", taxp))
        End If
        sum = sum + taxp
    End Sub

    ''' <summary>
    ''' Lists the project's fixed amount, then each expense and each negated payment with no date
    ''' filter, then a blank row. Each amount is added to or subtracted from the sum passed in.
    ''' </summary>
    Shared Function CreateFixedList(ByVal prj As Project, ByRef sum As Decimal) As ArrayList
        Dim entries As New ArrayList
        Dim e As Expense
        Dim expenses As ExpenseCollection
        expenses = prj.Expenses
        Dim payments As PaymentCollection = prj.Payments

        entries.Add(New BillingListEntry(prj.Description, prj.Amount))
        sum = sum + prj.Amount

        For Each e In expenses
            entries.Add(New BillingListEntry(e.Description, e.Amount))
            sum = sum + e.Amount
        Next
        Dim p As Payment
        For Each p In payments
            entries.Add(New BillingListEntry(p.Description, -p.Amount))
            sum = sum - p.Amount
        Next
        entries.Add(New BillingListEntry("", ""))

        Return entries
    End Function

    ''' <summary>
    ''' Builds time rows for the date range from the project's detailed report, branching on the
    ''' billing type, and accumulates their total into sum. A billing type not handled below gives
    ''' an empty list. In every branch the local named duration holds the hourly rate, not a length
    ''' of time.
    ''' </summary>
    Shared Function Create(ByVal prj As Project, ByRef sum As Decimal, ByVal FromDate As String, ByVal ToDate As String, ByVal bSummary As Boolean, Optional ByVal CustAmount As Decimal = -1) As ArrayList
        Dim entries As New ArrayList
        Dim s As String
        Dim reportList As ProjectReportEntryCollection = ProjectReportEntry.GetProjectDetailedReport(prj.ProjectID, FromDate, ToDate)

        ' An empty report returns early except for TaskRate, whose fixed-cost tasks are billed
        ' even when no time was logged.
        If reportList.Count = 0 And prj.BillingType <> Project.BillingTypeEnum.TaskRate Then
            Return entries
        End If
        Dim amount As Decimal = Decimal.Zero
        Dim duration As Decimal = Decimal.Zero
        Select Case prj.BillingType
            Case Project.BillingTypeEnum.ProjectHourly, Project.BillingTypeEnum.CustomerHourly
                Dim hours As Decimal = Decimal.Zero
                ' CustAmount -1 means no override, so the project's Amount is the rate.
                If CustAmount = -1 Then
                    duration = prj.Amount
                Else
                    duration = CustAmount
                End If
                ' Summary gives one row for the whole range. Billable hours from the report are
                ' added up with no further date check, so 12.5 hours at a rate of 80 give a single
                ' row of 1,000. sum is assigned rather than added to; the callers start it at
                ' zero. No row is added when there are no billable hours.
                If bSummary Then
                    Dim t As Decimal
                    For Each p As ProjectReportEntry In reportList
                        If p.Billable Then
                            hours = hours + p.TotalDuration
                        End If
                    Next
                    t = hours * duration
                    sum = t
                    If hours > Decimal.Zero Then
                        ' The &nbsp; entities keep the date range on one line when the text is
                        ' rendered as HTML.
                        entries.Add(New BillingListEntry(prj.Description & " (" & FromDate & "&nbsp;-&nbsp;" & ToDate & ")", hours, duration, t))
                    End If
                Else
                    Dim pt As Decimal
                    For Each p As ProjectReportEntry In reportList
                        ' Detailed mode gives one row per billable entry dated strictly inside the
                        ' range, with date, user name and task title.
                        If p.Billable And p.EntryDate > Date.Parse(FromDate) And p.EntryDate < Date.Parse(ToDate) Then
                            pt = p.TotalDuration * duration
                            sum = sum + pt
                            hours = hours + p.TotalDuration
                            s = p.EntryDate
                            entries.Add(New BillingListEntry(s, p.UserDisplayName, p.TaskTitle, p.TotalDuration, duration, pt))
                        End If
                    Next
                End If

            Case Project.BillingTypeEnum.ResourceHourly
                Dim User As User
                Dim members As UserCollection
                Dim users As New Hashtable
                Dim u_time As Hashtable
                Dim time As Decimal
                members = prj.Members

                ' Each member's HourlyRate is replaced by the rate on the user record UserService
                ' finds for that ID, which changes the member objects in prj.Members. The users
                ' table then maps each UserID to its member.
                For Each User In members
                    User.HourlyRate = CType(UserService.Mapper.Find(User.UserID), User).HourlyRate
                    users(User.UserID) = User
                Next
                ' Summary adds each user's billable hours inside the range and writes one row per
                ' user with hours above zero. Rows follow Hashtable order, not member order.
                If bSummary Then
                    u_time = New Hashtable
                    For Each U As User In users.Values
                        u_time.Item(U.UserID) = 0D
                    Next
                    For Each r As ProjectReportEntry In reportList
                        If r.Billable And r.EntryDate > Date.Parse(FromDate) And r.EntryDate < Date.Parse(ToDate) Then
                            u_time.Item(r.UserID) += r.TotalDuration
                        End If
                    Next
                    For Each U As User In users.Values
                        If u_time.Item(U.UserID) > 0 Then
                            time = u_time.Item(U.UserID)
                            duration = U.HourlyRate
                            amount = time * duration
                            entries.Add(New BillingListEntry("", U.DisplayName & " (" & FromDate & "&nbsp;-&nbsp;" & ToDate & ")", "", time, duration, amount))
                            sum += amount
                        End If
                    Next
                Else
                    ' la holds the previous billable entry. Adjacent billable entries with the
                    ' same user, date and task merge into one row. For example, A/Mon/T1 2h,
                    ' A/Mon/T1 1.5h, B/Mon/T1 1h give an A row of 3.5h and then a B row of 1h.
                    ' Only adjacent entries merge, so grouping depends on the report's order.
                    Dim la As ProjectReportEntry
                    Dim useramount As Decimal = Decimal.Zero
                    For Each p As ProjectReportEntry In reportList
                        If p.Billable Then
                            ' The first billable entry becomes la, so it matches itself and starts
                            ' the first group.
                            If la Is Nothing Then la = p
                            If p.UserID = la.UserID And p.EntryDate = la.EntryDate And p.TaskID = la.TaskID Then
                                useramount += p.TotalDuration
                            Else
                                duration = users.Item(la.UserID).HourlyRate
                                amount = useramount * duration
                                entries.Add(New BillingListEntry(la.EntryDate, la.UserDisplayName, la.TaskTitle, useramount, duration, amount))
                                sum += amount
                                useramount = p.TotalDuration
                            End If
                            la = p
                        End If
                    Next
                    ' Flushes the last group; la is Nothing only when no entry was billable, and
                    ' then no row is added.
                    If Not la Is Nothing Then
                        duration = users.Item(la.UserID).HourlyRate
                        amount = useramount * duration
                        entries.Add(New BillingListEntry(la.EntryDate, la.UserDisplayName, la.TaskTitle, useramount, duration, useramount * duration))
                        sum += amount
                    End If
                End If

            Case Project.BillingTypeEnum.TaskRate
                Dim t As Task
                ' i_tasks maps TaskID to Task; it later decides which task IDs can produce hourly
                ' rows.
                Dim Tasks As TaskCollection = TaskService.Mapper.GetAllProjectTasks(prj.ProjectID)
                Dim time As Decimal

                Dim i_tasks As New Hashtable
                For Each t In Tasks
                    i_tasks.Item(t.TaskID) = t
                Next

                ' Summary adds billable hours per task without a date check. A billable hourly
                ' task with hours gets hours times its Amount. A billable fixed-cost task always
                ' gets a row of its Amount, with "-" and "Fixed Rate" text that format leaves
                ' unchanged.
                If bSummary Then
                    Dim task_time As New Hashtable
                    For Each p As Task In i_tasks.Values
                        task_time.Item(p.TaskID) = 0D
                    Next
                    For Each r As ProjectReportEntry In reportList
                        If r.Billable Then
                            task_time.Item(r.TaskID) += r.TotalDuration
                        End If
                    Next
                    For Each p As Task In i_tasks.Values
                        If p.Billable Then
                            Select Case p.BillingType
                                Case Task.BillingTypeEnum.HourlyRate
                                    If task_time.Item(p.TaskID) > 0 Then
                                        time = task_time.Item(p.TaskID)
                                        duration = p.Amount
                                        amount = time * duration
                                        entries.Add(New BillingListEntry("", p.Title & " (" & FromDate & "&nbsp;-&nbsp;" & ToDate & ")", "", time, duration, amount))
                                        sum = sum + amount
                                    End If
                                Case Task.BillingTypeEnum.FixedCost
                                    amount = p.Amount
                                    sum = sum + amount
                                    entries.Add(New BillingListEntry("", p.Title, "", "-", "Fixed Rate", amount))
                            End Select
                        End If
                    Next
                Else
                    Dim task_time As New Hashtable
                    For Each p As Task In i_tasks.Values
                        task_time.Item(p.TaskID) = 0D
                    Next

                    ' Entries are grouped by adjacent EntryDate, without checking each entry's
                    ' Billable flag; AddTasksTimesToList checks only the task. For example, Mon T1
                    ' 2h, Mon T2 1h, Tue T1 3h give Monday rows for T1 and T2, then a Tuesday T1
                    ' row.
                    Dim la As ProjectReportEntry
                    If reportList.Count > 0 Then

                        For Each p As ProjectReportEntry In reportList
                            If la Is Nothing Then la = p
                            If p.EntryDate = la.EntryDate Then
                                task_time.Item(p.TaskID) += p.TotalDuration
                            Else
                                ' Flushing a date resets every counter to zero, so the current
                                ' entry's hours can simply be assigned to its task afterwards.
                                AddTasksTimesToList(entries, i_tasks, task_time, sum, la.EntryDate())
                                la = p
                                task_time.Item(la.TaskID) = la.TotalDuration
                            End If
                        Next
                        ' Flushes the last date's totals.
                        If Not la Is Nothing Then
                            AddTasksTimesToList(entries, i_tasks, task_time, sum, la.EntryDate())
                        End If
                    End If
                    ' Fixed-cost rows come after all dated rows, with the title in the task field
                    ' and no date.
                    For Each p As Task In i_tasks.Values()
                        If p.Billable And p.BillingType = Task.BillingTypeEnum.FixedCost Then
                            amount = p.Amount
                            sum = sum + amount
                            entries.Add(New BillingListEntry("", "", p.Title, "-", "Fixed Rate", amount))
                        End If
                    Next
                End If
        End Select
        Return entries
    End Function

    ''' <summary>
    ''' Writes one row, dated _date, for each task ID whose task is billable and hourly and has
    ''' hours above zero; the amount is hours times the task's Amount and is added to sum. IDs
    ''' missing from tasks are skipped, and rows follow Hashtable key order. All counters for known
    ''' tasks are then zeroed so the next date starts fresh.
    ''' </summary>
    Private Shared Sub AddTasksTimesToList(ByRef ListItems As ArrayList, ByRef tasks As Hashtable, ByRef tasks_time As Hashtable, ByRef sum As Decimal, ByVal _date As Date)
        Dim id As Integer
        Dim amount, sampl, duration As Decimal
        Dim t As Task
        For Each id In tasks_time.Keys
            If Not tasks(id) Is Nothing Then
                If tasks_time.Item(id) > 0 And tasks(id).Billable And tasks(id).billingType = Task.BillingTypeEnum.HourlyRate Then
                    t = CType(tasks(id), Task)
                    sampl = t.Amount
                    duration = CType(tasks_time.Item(id), Decimal)
                    amount = duration * sampl
                    ListItems.Add(New BillingListEntry(_date, "", t.Title, duration, sampl, amount))
                    sum = sum + amount
                End If
            End If
        Next
        For Each t In tasks.Values
            tasks_time.Item(t.TaskID) = 0D
        Next
    End Sub

End Class
