Option Strict Off
Option Explicit On

Partial Public Class EditSecurity

    '''<summary>
    '''lblUserName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUserName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblProjName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProjName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tdProjInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdProjInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdRoleInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdRoleInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''lblRoleName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRoleName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tdUserInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdUserInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''lblQUserName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblQUserName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chbViewAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewAllProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewAllTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewAllBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewAllReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewAllTEs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewAllTEs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewOwnProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewOwnProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewOwnTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewOwnBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewOwnReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbViewOwnTEs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbViewOwnTEs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''spanViewOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanViewOwnTasks As Global.System.Web.UI.HtmlControls.HtmlContainerControl

    '''<summary>
    '''spanViewOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanViewOwnBugs As Global.System.Web.UI.HtmlControls.HtmlContainerControl

    '''<summary>
    '''spanViewOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanViewOwnReqs As Global.System.Web.UI.HtmlControls.HtmlContainerControl

    '''<summary>
    '''chbEditAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditAllProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditAllTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditAllBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditAllReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditOwnProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditOwnProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditOwnTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbAddTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbAddTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditOwnBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbEditOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbEditOwnReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbAddProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbAddProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbAddBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbAddBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbAddReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbAddReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbAddTEs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbAddTEs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteAllProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteAllTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteAllBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteAllReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteOwnProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteOwnProjs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteOwnTasks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteOwnBugs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbDeleteOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbDeleteOwnReqs As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbCustRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbCustRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbSummRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbSummRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbBugRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbBugRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbReqRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbReqRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbResRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbResRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbCanAssign control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbCanAssign As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbUsers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chbProjRep control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chbProjRep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ViewAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewAllTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewAllBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewAllReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewAllTes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewAllTes As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewOwnTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewOwnBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewOwnReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewOwnTes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewOwnTes As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditAllTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditAllBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditAllReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditOwnTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditOwnBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditOwnReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''AddTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''AddBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''AddReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''AddTes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddTes As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteAllTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteAllTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteAllBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteAllBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteAllReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteAllReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteOwnTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteOwnTasks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteOwnBugs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteOwnBugs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteOwnReqs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteOwnReqs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''ViewCanAssign control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewCanAssign As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''Banner1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Banner1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''hlClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlClose As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ResetBtn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResetBtn1 As Global.SharedControls.MyImageButton

    '''<summary>
    '''ResetBtn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResetBtn2 As Global.SharedControls.MyImageButton

    '''<summary>
    '''EditOwn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditOwn As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''DeleteOwn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteOwn As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ViewOwn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewOwn As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ReportsHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportsHeader As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ViewReports control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewReports As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ReportsFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportsFooter As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''EditHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditHeader As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''EditBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditBody As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''EditFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditFooter As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''DeleteHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteHeader As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''DeleteBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteBody As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''DeleteFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteFooter As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Footer1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Footer1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''AddHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddHeader As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''AddBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddBody As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''AddFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddFooter As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ViewAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ViewAllProjs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''EditAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditAllProjs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''AddProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddProjs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''DeleteAllProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DeleteAllProjs As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trHintForRole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHintForRole As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''trHintForUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHintForUser As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''trHintForPM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHintForPM As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Image1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Label3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Image2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''SaveNCloseBtn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveNCloseBtn1 As Global.SharedControls.MyImageButton

    '''<summary>
    '''SaveBtn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveBtn1 As Global.SharedControls.MyImageButton

    '''<summary>
    '''CancelBtn1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CancelBtn1 As Global.SharedControls.MyImageButton

    '''<summary>
    '''SaveNCloseBtn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveNCloseBtn2 As Global.SharedControls.MyImageButton

    '''<summary>
    '''SaveBtn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveBtn2 As Global.SharedControls.MyImageButton

    '''<summary>
    '''CancelBtn2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CancelBtn2 As Global.SharedControls.MyImageButton

    '''<summary>
    '''Image3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Image3 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Label4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Image4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Image4 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Mypanel1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Mypanel1 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''Mypanel3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Mypanel3 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''center control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents center As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''right control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents right As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''labelRoleT control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelRoleT As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''labelProjManT control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelProjManT As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblErr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblErr As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rightPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rightPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''labelTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CheckPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckPanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
