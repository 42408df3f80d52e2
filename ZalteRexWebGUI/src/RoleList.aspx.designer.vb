Option Strict On
Option Explicit On

Partial Public Class RoleList

    '''<summary>
    '''lblErr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label

    '''<summary>
    '''RolesGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RolesGrid As System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''tdNewRole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdNewRole As System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdRoleList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdRoleList As System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''nodataTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''buttonNewRole control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents buttonNewRole As SharedControls.MyImageButton

    '''<summary>
    '''RichGridPagers2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RichGridPagers2 As ZalteRex.Web.GUI.RichGridPagers
End Class
