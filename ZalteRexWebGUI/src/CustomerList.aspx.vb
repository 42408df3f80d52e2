Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

' Customers (companies): the list with company name and status, a form that adds or edits one,
' and a button per row that enables or disables it; disabling a customer disables its users.
Public Class CustomerList
    Inherits LocalizedPage

    Protected WithEvents dgCustomers As DataGrid
    Protected WithEvents nodataTable As HtmlTable
    Protected WithEvents CompanyName As TextBox
    Protected WithEvents Address1 As TextBox
    Protected WithEvents Address2 As TextBox
    Protected WithEvents City As TextBox
    Protected WithEvents State As TextBox
    Protected WithEvents ZIP As TextBox
    Protected WithEvents Country As TextBox
    Protected WithEvents Phone1 As TextBox
    Protected WithEvents Phone2 As TextBox
    Protected WithEvents Fax As TextBox
    Protected WithEvents HourlyRate As TextBox
    Protected WithEvents Notes As TextBox
    Protected WithEvents buttonSave As SharedControls.MyImageButton
    Protected WithEvents buttonNew As SharedControls.MyImageButton

    ' The customer the form edits; 0 while it adds a new one.
    Private Property EditedID() As Integer
        Get
            If ViewState("EditedID") Is Nothing Then Return 0
            Return CInt(ViewState("EditedID"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("EditedID") = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.User) Then
            Response.Redirect("AccessDenied.aspx", True)
        End If
    End Sub

    Private Sub dgCustomers_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgCustomers.ItemCommand
        Dim cust As CustomerDetails = CType(CustomerService.CustomerMapper.Find(dgCustomers.DataKeys(e.Item.ItemIndex)), CustomerDetails)
        Select Case e.CommandName
            Case "Edit"
                EditedID = cust.CustomerID
                CompanyName.Text = cust.CompanyName
                Address1.Text = cust.Address1
                Address2.Text = cust.Address2
                City.Text = cust.City
                State.Text = cust.State
                ZIP.Text = cust.ZIP
                Country.Text = cust.Country
                Phone1.Text = cust.Phone1
                Phone2.Text = cust.Phone2
                Fax.Text = cust.Fax
                HourlyRate.Text = cust.HourlyRate.ToString
                Notes.Text = cust.Notes
            Case "Status"
                ' Saving goes through the mapper's Update, which gives the customer's users its status.
                cust.Status = Not cust.Status
                CustomerService.CustomerMapper.Save(cust)
        End Select
    End Sub

    Private Sub buttonSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSave.Click
        If Not IsValid Then Return
        Dim rate As Decimal = 0
        If HourlyRate.Text.Trim <> "" Then rate = Decimal.Parse(HourlyRate.Text)
        If EditedID = 0 Then
            ' AddCustomerDetails leaves Status unset; a new customer starts enabled.
            Dim cust As CustomerDetails = UserService.AddCustomerDetails(CompanyName.Text, Address1.Text, Address2.Text, City.Text, Country.Text, Fax.Text, _
                rate, Notes.Text, Phone1.Text, Phone2.Text, ZIP.Text, CurrentUser.UserID, State.Text)
            cust.Status = True
            CustomerService.CustomerMapper.Save(cust)
        Else
            UserService.UpdateCustomerDetails(CompanyName.Text, Address1.Text, Address2.Text, City.Text, Country.Text, Fax.Text, _
                rate, Notes.Text, Phone1.Text, Phone2.Text, ZIP.Text, CurrentUser.UserID, EditedID, State.Text)
        End If
        ClearForm()
    End Sub

    Private Sub buttonNew_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonNew.Click
        ClearForm()
    End Sub

    Private Sub ClearForm()
        EditedID = 0
        For Each box As TextBox In New TextBox() {CompanyName, Address1, Address2, City, State, ZIP, Country, Phone1, Phone2, Fax, HourlyRate, Notes}
            box.Text = ""
        Next
    End Sub

    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Bound after the click handlers, so the list shows what they stored.
        Dim table As DataTable = CustomerService.CustomerMapper.RequestFullList()
        dgCustomers.DataSource = table
        dgCustomers.DataBind()
        dgCustomers.Visible = table.Rows.Count > 0
        nodataTable.Visible = Not dgCustomers.Visible
    End Sub

End Class
