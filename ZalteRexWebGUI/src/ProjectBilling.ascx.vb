' Provides the billing section of a project editor. Radio buttons choose how the project is
' billed, text boxes hold a fixed cost and an hourly rate, and two DataGrids list project expenses
' and payments that can be added, edited, deleted and sorted. The expense and payment collections
' live in session state: Page_Load reads them into fields, the add, edit, update and delete
' handlers change those fields, and Page_PreRender writes them back, so session is the store
' across postbacks. The sort field and direction for each grid are also kept in session. The host
' sets ControlMode, and Project for edit mode, before Load runs.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ZalteRex.Common.Configuration
Imports ZalteRex.Web.Common
Imports ZalteRex.Web.Security
Imports ZalteRex.BusinessLogic
Imports ZalteRex.BusinessLogic.Entities

Partial Public Class ProjectBilling
    Inherits ZalteRex.Common.LocalizedControl

#Region " Web Form Designer Generated Code "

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


    ''' <summary>
    ''' Supplied by the host page. It is required in edit mode; when adding it is optional and only
    ''' contributes a project ID to new items.
    ''' </summary>
    Private _proj As Project

    Public Property Project() As Project
        Get
            Return _proj
        End Get
        Set(ByVal Value As Project)
            _proj = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Add, the first enum member, when the host never sets it.
    ''' </summary>
    Private _mode As ControlModeEnum

    Public Property ControlMode() As ControlModeEnum
        Get
            Return _mode
        End Get
        Set(ByVal Value As ControlModeEnum)
            _mode = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored under a session key shared by every instance of this control in the session. It
    ''' defaults to ascending when nothing is stored.
    ''' </summary>
    Public Property ExpSortAscending() As Boolean
        Get

            Dim obj As Object = Session("_expSortAscending")
            If obj Is Nothing Then
                Return True
            Else
                Return CBool(obj)
            End If

        End Get
        Set(ByVal Value As Boolean)
            Session("_expSortAscending") = Value
        End Set
    End Property

    Public Property ExpSortField() As ExpenseCollection.ExpenseFields
        Get

            Dim obj As Object = Session("_expSortField")
            If obj Is Nothing Then
                Return ExpenseCollection.ExpenseFields.Description
            Else
                ' The session may hold the enum or its number, so the value goes through text to
                ' an integer before the cast. With nothing stored, sorting is by Description, ascending.
                Return CType(CInt(CStr(obj)), ExpenseCollection.ExpenseFields)
            End If

        End Get
        Set(ByVal Value As ExpenseCollection.ExpenseFields)

            ' Choosing the field already in use flips the direction, while choosing another field
            ' keeps the current direction. For example, with Description ascending, a Description
            ' click gives descending, and a following click on another field sorts that field
            ' descending too.
            If Value = ExpSortField Then ExpSortAscending = Not ExpSortAscending
            Session("_expSortField") = Value

        End Set
    End Property

    Public Property PaySortAscending() As Boolean
        Get

            Dim obj As Object = Session("_paySortAscending")
            If obj Is Nothing Then
                Return True
            Else
                Return CBool(obj)
            End If

        End Get
        Set(ByVal Value As Boolean)
            Session("_paySortAscending") = Value
        End Set
    End Property

    ''' <summary>
    ''' Works like ExpSortField but with its own session keys, so the payment grid's order is
    ''' independent of the expense grid's.
    ''' </summary>
    Public Property PaySortField() As PaymentCollection.PaymentFields
        Get

            Dim obj As Object = Session("_paySortField")
            If obj Is Nothing Then
                Return PaymentCollection.PaymentFields.Description
            Else
                Return CType(CInt(CStr(obj)), PaymentCollection.PaymentFields)
            End If

        End Get
        Set(ByVal Value As PaymentCollection.PaymentFields)

            If Value = PaySortField Then PaySortAscending = Not PaySortAscending
            Session("_paySortField") = Value

        End Set
    End Property


    ''' <summary>
    ''' Reads and writes the radio buttons directly, so it reflects the posted selection rather than
    ''' Project. With no button checked the getter returns the enum's default value.
    ''' </summary>
    Public Property BillingType() As Project.BillingTypeEnum
        Get

            Dim _type As Project.BillingTypeEnum

            If rbtnBillProjHourly.Checked Then
                _type = Project.BillingTypeEnum.ProjectHourly
            ElseIf rbtnBillResHourly.Checked Then
                _type = Project.BillingTypeEnum.ResourceHourly
            ElseIf rbtnBillCustHourly.Checked Then
                _type = Project.BillingTypeEnum.CustomerHourly
            ElseIf rbtnBillTaskRate.Checked Then
                _type = Project.BillingTypeEnum.TaskRate
            ElseIf rbtnBillProjFixed.Checked Then
                _type = Project.BillingTypeEnum.ProjectFixedCost
            End If

            Return _type

        End Get
        Set(ByVal Value As Project.BillingTypeEnum)

            ' Values not listed leave the radio buttons as they are, and the setter never unchecks
            ' a button.
            Select Case Value

                Case Project.BillingTypeEnum.ProjectHourly
                    rbtnBillProjHourly.Checked = True
                Case Project.BillingTypeEnum.ResourceHourly
                    rbtnBillResHourly.Checked = True
                Case Project.BillingTypeEnum.CustomerHourly
                    rbtnBillCustHourly.Checked = True
                Case Project.BillingTypeEnum.TaskRate
                    rbtnBillTaskRate.Checked = True
                Case Project.BillingTypeEnum.ProjectFixedCost
                    rbtnBillProjFixed.Checked = True

            End Select

        End Set
    End Property

    ''' <summary>
    ''' Blank or whitespace text reads as 0. Other text is parsed with currency style under the
    ''' current culture, so a currency symbol and group separators are accepted, and text that does
    ''' not parse throws FormatException.
    ''' </summary>
    Public Property ProjectFixedCost() As Decimal
        Get

            If billProjFixedCost.Text.Trim = "" Then Return 0D
            Return Decimal.Parse(billProjFixedCost.Text, NumberStyles.Currency)

        End Get
        Set(ByVal Value As Decimal)
            ' Written with the current culture's default decimal format, which the getter can
            ' parse back.
            billProjFixedCost.Text = Value.ToString
        End Set
    End Property

    Public Property ProjectHourlyRate() As Decimal
        Get

            If billProjHourlyRate.Text.Trim = "" Then Return 0D
            Return Decimal.Parse(billProjHourlyRate.Text, NumberStyles.Currency)

        End Get
        Set(ByVal Value As Decimal)
            billProjHourlyRate.Text = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' IsSubclassOf excludes the type itself, so a page whose type is exactly ProjectDetails yields
    ''' Nothing, as does any unrelated page.
    ''' </summary>
    Private ReadOnly Property ProjectPage() As ProjectDetails
        Get

            If Me.Page.GetType.IsSubclassOf(GetType(ProjectDetails)) Then
                Return CType(Me.Page, ProjectDetails)
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Runs on every Load so each billing radio carries a client onclick calling BillingEnabler.
    ''' The argument is 2 for project hourly, 3 for project fixed cost and 1 for the other three.
    ''' The attribute is written only when it is missing or different.
    ''' </summary>
    Protected Sub BindJScriptHandlers()

        If rbtnBillProjHourly.Attributes("onclick") Is Nothing _
                Or rbtnBillProjHourly.Attributes("onclick") <> "BillingEnabler(2)" Then
            rbtnBillProjHourly.Attributes.Add("onclick", "BillingEnabler(2)")
        End If

        If rbtnBillProjFixed.Attributes("onclick") Is Nothing _
                Or rbtnBillProjFixed.Attributes("onclick") <> "BillingEnabler(3)" Then
            rbtnBillProjFixed.Attributes.Add("onclick", "BillingEnabler(3)")
        End If

        If rbtnBillCustHourly.Attributes("onclick") Is Nothing _
                Or rbtnBillCustHourly.Attributes("onclick") <> "BillingEnabler(1)" Then
            rbtnBillCustHourly.Attributes.Add("onclick", "BillingEnabler(1)")
        End If
        If rbtnBillResHourly.Attributes("onclick") Is Nothing _
                Or rbtnBillResHourly.Attributes("onclick") <> "BillingEnabler(1)" Then
            rbtnBillResHourly.Attributes.Add("onclick", "BillingEnabler(1)")
        End If
        If rbtnBillTaskRate.Attributes("onclick") Is Nothing _
                Or rbtnBillTaskRate.Attributes("onclick") <> "BillingEnabler(1)" Then
            rbtnBillTaskRate.Attributes.Add("onclick", "BillingEnabler(1)")
        End If

    End Sub



    ''' <summary>
    ''' Add mode starts with resource hourly billing selected.
    ''' </summary>
    Protected Sub BindDefaultValues()
        rbtnBillResHourly.Checked = True
    End Sub

    ''' <summary>
    ''' Clears every radio first so that only the one matching Project.BillingType stays checked. A
    ''' billing type outside the five cases leaves none checked, and ProjectNotSpecifiedException is
    ''' thrown when Project is Nothing.
    ''' </summary>
    Protected Sub BindEditValues()

        If Not Project Is Nothing Then

            rbtnBillProjHourly.Checked = False
            rbtnBillResHourly.Checked = False
            rbtnBillCustHourly.Checked = False
            rbtnBillProjFixed.Checked = False
            rbtnBillTaskRate.Checked = False

            Select Case Project.BillingType

                Case Project.BillingTypeEnum.ProjectHourly
                    rbtnBillProjHourly.Checked = True
                Case Project.BillingTypeEnum.ResourceHourly
                    rbtnBillResHourly.Checked = True
                Case Project.BillingTypeEnum.CustomerHourly
                    rbtnBillCustHourly.Checked = True
                Case Project.BillingTypeEnum.TaskRate
                    rbtnBillTaskRate.Checked = True
                Case Project.BillingTypeEnum.ProjectFixedCost
                    rbtnBillProjFixed.Checked = True

            End Select

        Else

            Throw New ProjectNotSpecifiedException

        End If

    End Sub

    ''' <summary>
    ''' Raised by BindEditValues when edit mode is used without a Project.
    ''' </summary>
    Public Class ProjectNotSpecifiedException
        Inherits System.ApplicationException

        Public Sub New()
            MyBase.New("Project was not specified for project billing editor")
        End Sub
    End Class

    Public Enum ControlModeEnum
        Add
        Edit
    End Enum


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Form values are set from the mode only on the first request. On postbacks the posted
        ' radio and text values stand.
        If Not Me.IsPostBack Then

            Select Case ControlMode

                Case ControlModeEnum.Add

                    Me.BindDefaultValues()

                Case ControlModeEnum.Edit

                    BindEditValues()

            End Select


        End If

        ' Restored on every request. The field is Nothing when the session holds no collection,
        ' and the binding methods then show the empty label.
        _expenses = CType(Session("_expenses"), ExpenseCollection)
        _payments = CType(Session("_payments"), PaymentCollection)

        BindJScriptHandlers()


        ' These handlers have no Handles clause, so they are attached on each Load. The payment
        ' grid uses the same four handlers, which pick the collection by the sender grid's ID.
        AddHandler dgExps.CancelCommand, AddressOf dgExps_CancelCommand
        AddHandler dgExps.DeleteCommand, AddressOf dgExps_DeleteCommand
        AddHandler dgExps.EditCommand, AddressOf dgExps_EditCommand
        AddHandler dgExps.UpdateCommand, AddressOf dgExps_UpdateCommand

        AddHandler dgPays.CancelCommand, AddressOf dgExps_CancelCommand
        AddHandler dgPays.DeleteCommand, AddressOf dgExps_DeleteCommand
        AddHandler dgPays.EditCommand, AddressOf dgExps_EditCommand
        AddHandler dgPays.UpdateCommand, AddressOf dgExps_UpdateCommand

        ' On postbacks the grids rely on their view state unless an event handler rebinds them.
        If Not IsPostBack Then BindGrids()

    End Sub

    Private Sub BindGrids()
        BindExpensesGrid()
        BindPaymentsGrid()
    End Sub

    ''' <summary>
    ''' Binds a copy holding only items not flagged IsRemoved, sorted by the stored field and
    ''' direction and keyed by ExpID. The empty label follows the stored collection's count, and the
    ''' grid is shown exactly when the label is hidden.
    ''' </summary>
    Private Sub BindExpensesGrid()

        If Not _expenses Is Nothing Then

            Dim col As New ExpenseCollection
            Dim expItem As Expense

            For Each expItem In _expenses
                If Not expItem.IsRemoved Then col.Add(expItem)
            Next

            col.Sort(ExpSortField, ExpSortAscending)

            dgExps.DataSource = col
            dgExps.DataKeyField = "ExpID"
            dgExps.DataBind()

            lblNoExp.Visible = _expenses.Count = 0

        Else

            lblNoExp.Visible = True

        End If

        dgExps.Visible = Not lblNoExp.Visible

    End Sub

    ''' <summary>
    ''' Follows the same steps as BindExpensesGrid, for payments keyed by PayID.
    ''' </summary>
    Private Sub BindPaymentsGrid()

        If Not _payments Is Nothing Then

            Dim col As New PaymentCollection
            Dim paymentItem As Payment

            For Each paymentItem In _payments
                If Not paymentItem.IsRemoved Then col.Add(paymentItem)
            Next

            col.Sort(PaySortField, PaySortAscending)

            dgPays.DataSource = col
            dgPays.DataKeyField = "PayID"
            dgPays.DataBind()

            lblNoPay.Visible = _payments.Count = 0

        Else

            lblNoPay.Visible = True

        End If

        dgPays.Visible = Not lblNoPay.Visible

    End Sub

    ''' <summary>
    ''' Maps a grid ID to its bind method; any other ID binds nothing.
    ''' </summary>
    Private Sub ConditionalBindGrid(ByVal gridID As String)

        Select Case gridID
            Case "dgExps" : BindExpensesGrid()
            Case "dgPays" : BindPaymentsGrid()
        End Select

    End Sub

    ''' <summary>
    ''' Reset to False on each request and set by btnAdd_Click, which runs after Load and before
    ''' PreRender.
    ''' </summary>
    Private _addWasClicked As Boolean = False
    Private _expenses As ExpenseCollection
    Private _payments As PaymentCollection

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        ' When this postback did not come from the add button, the add form's validators are
        ' forced valid so no stale messages show. The duplicate guard string is also cleared, so
        ' the next add is accepted.
        If Not _addWasClicked Then

            cvAmountAdd.IsValid = True
            rvAmountAdd.IsValid = True
            rfvAmountAdd.IsValid = True
            rfvDescriptionAdd.IsValid = True
            CompareValidator1.IsValid = True
            CompareValidator2.IsValid = True
            Session("pestr") = Nothing

        End If

        ' Saved last so every change made by this request's handlers reaches the next request.
        Session("_expenses") = _expenses
        Session("_payments") = _payments

        ' Server-side counterpart of the client script: each rate area is disabled unless its
        ' billing radio is checked.
        spanFixed.Disabled = Not rbtnBillProjFixed.Checked
        spanHourly.Disabled = Not rbtnBillProjHourly.Checked

    End Sub

    ''' <summary>
    ''' Validators are run by hand here. The two rate validators run so their messages can appear,
    ''' but adding is gated only on the description, amount, compare and date checks.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAdd.Click

        cvAmountAdd.Validate()
        rvAmountAdd.Validate()
        rfvAmountAdd.Validate()
        rfvDescriptionAdd.Validate()
        CompareValidator1.Validate()
        CompareValidator2.Validate()
        customValidator_FixedRate.Validate()
        customvalidator_HourlyRate.Validate()
        _addWasClicked = True

        ' An empty date text marks the date validator invalid.
        If DateAdd.Date = "" Then cvDateAdd.IsValid = False

        If Not (rfvDescriptionAdd.IsValid _
                    And cvAmountAdd.IsValid _
                    And rfvAmountAdd.IsValid _
                    And rvAmountAdd.IsValid _
                    And CompareValidator1.IsValid _
                    And CompareValidator2.IsValid _
                    And cvDateAdd.IsValid) Then

            Return

        End If

        ' Builds a fingerprint of the submission from the type, amount, description, date text and
        ' project ID. If it equals the one stored in session, the same add was posted twice, as on
        ' a refresh, and nothing is added. For example, type 1, amount 25 and description Taxi
        ' start the string with 125Taxi.
        Dim s As String = rblExpense.SelectedValue + txtAmountAdd.Text + txtDescrAdd.Text + DateAdd.Date
        If Not Project Is Nothing Then s += CStr(Project.ProjectID)

        If Session("pestr") Is Nothing OrElse Session("pestr") <> s Then

            ' SelectedValue is text compared with numbers: 1 adds an expense, 2 adds a payment,
            ' and any other value adds nothing.
            Select Case rblExpense.SelectedValue

                Case 1 '-----expense

                    Dim exp As New Expense

                    With exp

                        .Amount = System.Convert.ToDecimal(txtAmountAdd.Text)
                        .Description = txtDescrAdd.Text
                        .ExpenseDate = DateAdd.Date
                        .ExpenseType = RelatedObjectEnum.Project
                        If Not Project Is Nothing Then .ProjectID = Project.ProjectID

                    End With

                    _expenses.Add(exp)

                Case 2 '-----payment

                    Dim p As New Payment

                    With p

                        .Amount = Convert.ToDecimal(txtAmountAdd.Text)
                        .Description = txtDescrAdd.Text
                        .PaymentDate = DateAdd.Date
                        .PaymentType = RelatedObjectEnum.Project
                        If Not Project Is Nothing Then .ProjectID = Project.ProjectID

                    End With

                    _payments.Add(p)

            End Select

        End If

        ' Stored even when the add was skipped, so repeats keep being ignored. The amount and
        ' description boxes are cleared, but the date is kept.
        Session("pestr") = s

        txtAmountAdd.Text = ""
        txtDescrAdd.Text = ""

        BindGrids()

    End Sub

    ''' <summary>
    ''' Shared by both grids, this puts the clicked row into edit mode and rebinds only that grid.
    ''' </summary>
    Private Sub dgExps_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        With CType(source, DataGrid)
            .EditItemIndex = e.Item.ItemIndex
            ConditionalBindGrid(.ID)
        End With

    End Sub

    ''' <summary>
    ''' Setting EditItemIndex to -1 leaves edit mode without changing data.
    ''' </summary>
    Private Sub dgExps_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        With CType(source, DataGrid)
            .EditItemIndex = -1
            ConditionalBindGrid(.ID)
        End With

    End Sub

    ''' <summary>
    ''' Reads the edit row's text boxes, whose IDs end in _p for payments, passes each through
    ''' TTSecurity.CleanStringRegex and converts the date and amount. An empty description, or a
    ''' date or amount that fails to convert, throws into the empty Catch. That skips the reset and
    ''' rebind, so the row stays in edit mode with the entered text.
    ''' </summary>
    Private Sub dgExps_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        Dim dg As DataGrid = CType(source, DataGrid)

        Try

            With dg

                Select Case .ID

                    Case "dgExps" '---------------------------------------------------------------------------------------------------------'

                        ' The row's ItemIndex is used as the index into the stored collection.
                        Dim exp As Expense = _expenses(e.Item.ItemIndex)

                        Dim d_desc As String = TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtDescr"), TextBox).Text)

                        If d_desc = "" Then Throw New Exception

                        exp.ExpenseDate = Convert.ToDateTime(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtDate"), TextBox).Text))
                        exp.Description = d_desc
                        exp.Amount = Convert.ToDecimal(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtAmount"), TextBox).Text))
                        _expenses(e.Item.ItemIndex) = exp

                    Case "dgPays" '--------------------------------------------------------------------------------------------------------'

                        Dim p As Payment = _payments(e.Item.ItemIndex)

                        Dim p_desc As String = TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtDescr_p"), TextBox).Text)

                        If p_desc = "" Then Throw New Exception

                        p.PaymentDate = Convert.ToDateTime(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtDate_p"), TextBox).Text))
                        p.Description = p_desc
                        p.Amount = Convert.ToDecimal(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("txtAmount_p"), TextBox).Text))
                        ' The write-back is skipped when the cleaned description holds only
                        ' whitespace.
                        If p.Description.Trim <> "" Then _payments(e.Item.ItemIndex) = p

                End Select

                .EditItemIndex = -1
                ConditionalBindGrid(.ID)

            End With

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes the item from the stored collection at the row's index, after checking the index
    ''' against Count, then rebinds the sender grid.
    ''' </summary>
    Private Sub dgExps_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        With CType(source, DataGrid)

            Select Case .ID
                Case "dgExps" : If e.Item.ItemIndex < _expenses.Count Then _expenses.RemoveAt(e.Item.ItemIndex)
                Case "dgPays" : If e.Item.ItemIndex < _payments.Count Then _payments.RemoveAt(e.Item.ItemIndex)
            End Select
            ConditionalBindGrid(.ID)
        End With

    End Sub

    ''' <summary>
    ''' For data rows only, the fourth cell's fourth control is cast to ImageButton and given a
    ''' localized confirm prompt. The grid templates must therefore keep that button at that
    ''' position, or the cast fails.
    ''' </summary>
    Private Sub dgExps_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPays.ItemCreated, dgExps.ItemCreated

        If e.Item.ItemType = ListItemType.AlternatingItem _
                Or e.Item.ItemType = ListItemType.Item Then

            With CType(CType(e.Item, TableRow).Cells(3).Controls(3), ImageButton)
                If sender Is dgPays Then
                    .Attributes.Add("onclick", "return confirm('" + ResourceProvider.GetResourceString("msgDelPayConfirm") + "');")
                ElseIf sender Is dgExps Then
                    .Attributes.Add("onclick", "return confirm('" + ResourceProvider.GetResourceString("msgDelExpConfirm") + "');")
                End If
            End With

        End If

    End Sub

    ''' <summary>
    ''' SortExpression must hold the integer value of an ExpenseFields member. Assigning it through
    ''' ExpSortField toggles the direction when the same column is clicked again.
    ''' </summary>
    Private Sub dgExps_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgExps.SortCommand

        ExpSortField = CInt(e.SortExpression)
        BindExpensesGrid()

    End Sub

    ''' <summary>
    ''' Works like the expense sort, using PaymentFields and the payment sort state.
    ''' </summary>
    Private Sub dgPays_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgPays.SortCommand

        PaySortField = CInt(e.SortExpression)
        BindPaymentsGrid()

    End Sub

    ''' <summary>
    ''' Server validation for currency text boxes, looking up the validator's ControlToValidate
    ''' inside this control. A disabled box always passes, and an enabled box passes only if its
    ''' value parses with currency style. A failed parse makes it invalid, as does a target that is
    ''' not found, because reading Enabled then throws.
    ''' </summary>
    Public Sub Currency_Validate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)


        Try

            With CType(Me.FindControl(CType(source, System.Web.UI.WebControls.CustomValidator).ControlToValidate), System.Web.UI.WebControls.TextBox)
                If .Enabled Then Decimal.Parse(args.Value, NumberStyles.Currency)
            End With

        Catch ex As Exception

            args.IsValid = False
            Return

        End Try

        args.IsValid = True

    End Sub


End Class
