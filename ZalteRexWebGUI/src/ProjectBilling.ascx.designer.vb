Partial Public Class ProjectBilling

    Protected WithEvents CompareValidator4 As System.Web.UI.WebControls.CompareValidator

    Protected WithEvents Requiredfieldvalidator10 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents Requiredfieldvalidator9 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents customvalidator_HourlyRate As System.Web.UI.WebControls.CustomValidator

    Protected WithEvents customValidator_FixedRate As System.Web.UI.WebControls.CustomValidator

    Protected WithEvents dgExps As System.Web.UI.WebControls.DataGrid

    Protected WithEvents billProjFixedCost As System.Web.UI.WebControls.TextBox

    Protected WithEvents rbtnBillProjFixed As System.Web.UI.WebControls.RadioButton

    Protected WithEvents billProjHourlyRate As System.Web.UI.WebControls.TextBox

    Protected WithEvents rbtnBillProjHourly As System.Web.UI.WebControls.RadioButton

    Protected WithEvents rbtnBillTaskRate As System.Web.UI.WebControls.RadioButton

    Protected WithEvents rbtnBillCustHourly As System.Web.UI.WebControls.RadioButton

    Protected WithEvents rbtnBillResHourly As System.Web.UI.WebControls.RadioButton

    Protected WithEvents lblNoExp As System.Web.UI.WebControls.Label

    Protected WithEvents lblNoPay As System.Web.UI.WebControls.Label

    Protected WithEvents dgPays As System.Web.UI.WebControls.DataGrid

    Protected WithEvents rblExpense As System.Web.UI.WebControls.RadioButtonList

    Protected WithEvents txtDescrAdd As System.Web.UI.WebControls.TextBox

    Protected WithEvents btnAdd As SharedControls.MyImageButton

    Protected WithEvents txtAmountAdd As System.Web.UI.WebControls.TextBox

    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator

    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator

    Protected WithEvents DateAdd As JSCalendar.JSCalendarControl

    Protected WithEvents rfvAmountAdd As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents cvAmountAdd As System.Web.UI.WebControls.CompareValidator

    Protected WithEvents rvAmountAdd As System.Web.UI.WebControls.RangeValidator

    Protected WithEvents cvDateAdd As System.Web.UI.WebControls.CustomValidator

    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents rfvDescriptionAdd As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents spanHourly As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents spanFixed As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents doRefresh As System.Web.UI.HtmlControls.HtmlInputHidden
End Class
