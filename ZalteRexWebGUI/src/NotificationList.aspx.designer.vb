Option Strict On
Option Explicit On


Partial Public Class NotificationList

    '''<summary>
    '''gridNotif control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gridNotif As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''tableNoData control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tableNoData As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''buttonCreateNewNotification control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonCreateNewNotification As SharedControls.MyImageButton

    '''<summary>
    '''buttonGoBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonGoBack As SharedControls.MyImageButton

    '''<summary>
    '''nodataTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nodataTable As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''labelForProject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents labelForProject As Global.System.Web.UI.WebControls.Label
End Class
