Partial Public Class TaskDetails

    '''<summary>
    '''dgAss control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgAss As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''taskTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''projectList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents projectList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''parentTask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents parentTask As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''catList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents catList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''statusList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents statusList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''priorityList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents priorityList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''startDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents startDate As Global.JSCalendar.JSCalendarControl

    '''<summary>
    '''endDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents endDate As Global.JSCalendar.JSCalendarControl

    '''<summary>
    '''estDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents estDuration As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''taskProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskProgress As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents description As Global.DescriptionEditor.Editor

    '''<summary>
    '''viewMsgBoard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents viewMsgBoard As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''viewMsgBoard_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents viewMsgBoard_2 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ValidationSummary1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValidationSummary1 As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''RequiredFieldValidator1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''customValidator_Description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents customValidator_Description As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''RequiredFieldValidator3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RequiredFieldValidator3 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''doSaveStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents doSaveStatus As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Uploader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Uploader As Global.ZalteRex.Web.GUI.UploadControl

    '''<summary>
    '''wflHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents wflHistory As Global.ZalteRex.Web.GUI.WflHistory

    '''<summary>
    '''chkBillable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkBillable As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''rbtnHourly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbtnHourly As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rbtnFixed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbtnFixed As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rfvAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rfvAmount As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''cvAmount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cvAmount As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''Amount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Amount As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''regexpValidatorDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents regexpValidatorDuration As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''DurationCompareValidator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DurationCompareValidator As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''rvPercentCompl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rvPercentCompl As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''cvPercentCompl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cvPercentCompl As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''taskID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskID As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''taskIDLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskIDLbl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tblCompleted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblCompleted As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''completeReason control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents completeReason As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''taskSchema control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskSchema As Global.ZalteRex.Common.TaskSchema

    '''<summary>
    '''pgTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pgTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''infoMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents infoMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''elementParentTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementParentTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementParent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementParent As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementCategoryTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementCategoryTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementCategory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementCategory As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementStartDateTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementStartDateTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementEndDateTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementEndDateTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementStartDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementStartDate As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementEndDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementEndDate As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementEstDurTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementEstDurTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementProgressTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementProgressTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementEstDur control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementEstDur As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementProgress As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''bugType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bugType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''elementBugTypeTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementBugTypeTitle As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''elementBugType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents elementBugType As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''taskType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''customValidatorDates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents customValidatorDates As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''AssignedValidator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AssignedValidator As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''topButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents topButtons As Global.ZalteRex.Web.GUI.ObjectCardMenu

    '''<summary>
    '''bottomButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bottomButtons As Global.ZalteRex.Web.GUI.ObjectCardMenu

    '''<summary>
    '''tblBilling control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblBilling As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''taskDetailsTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents taskDetailsTable As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''mainPageTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mainPageTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''custFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custFields As Global.ZalteRex.Web.GUI.CustomFieldsCtrl

    '''<summary>
    '''plAssignees control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAssignees As Global.System.Web.UI.WebControls.PlaceHolder

End Class
