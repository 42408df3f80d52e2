Partial Public Class BugReps

    '''<summary>
    '''gridBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gridBugs As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''labelFor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelFor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''labelReportTypeTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelReportTypeTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''hlPrintReport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlPrintReport As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlExport control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlExport As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''PrinterIcon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PrinterIcon As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ExportIcon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ExportIcon As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''buttonRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonRefresh As Global.SharedControls.MyImageButton

    '''<summary>
    '''fromDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fromDate As Global.JSCalendar.JSCalendarControl

    '''<summary>
    '''toDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents toDate As Global.JSCalendar.JSCalendarControl

    '''<summary>
    '''projectList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents projectList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''radioButtonReportTypeTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents radioButtonReportTypeTime As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''radioButtonReportTypeAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents radioButtonReportTypeAllBugs As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''vsSumm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vsSumm As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''RequiredFieldValidator1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
End Class
