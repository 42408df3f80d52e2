Partial Public Class ErrorPage
    
    '''<summary>
    '''Descr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Descr As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblVer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVer As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''tdMoreInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdMoreInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell
End Class
