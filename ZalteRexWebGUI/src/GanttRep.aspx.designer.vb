Partial Public Class GanttRep
    
    '''<summary>
    '''chart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chart As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''listProject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents listProject As Global.System.Web.UI.WebControls.DropDownList
    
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
    '''Validator1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Validator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    
    '''<summary>
    '''vsSumm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vsSumm As Global.System.Web.UI.WebControls.ValidationSummary
    
    '''<summary>
    '''rbGanttChart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbGanttChart As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''rbActivityByUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbActivityByUser As Global.System.Web.UI.WebControls.RadioButton
    
    '''<summary>
    '''buttonRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonRefresh As Global.SharedControls.MyImageButton
End Class
