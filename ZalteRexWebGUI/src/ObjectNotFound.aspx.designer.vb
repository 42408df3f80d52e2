Option Strict On
Option Explicit On

Partial Public Class ObjectNotFound

    '''<summary>
    '''EntityLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EntityLbl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''IDlbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IDlbl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''mapperLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mapperLbl As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''moreInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents moreInfo As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''stackLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents stackLbl As Global.System.Web.UI.WebControls.Label
End Class
