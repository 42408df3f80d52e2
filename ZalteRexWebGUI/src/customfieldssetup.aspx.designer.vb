Option Strict On
Option Explicit On

Partial Public Class CustomFieldsSetup

    '''<summary>
    '''ValidationSummary1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''MyTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyTable As System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''ddlEntity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlEntity As System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dgFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgFields As System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''cvOperationError control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cvOperationError As System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tbName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbName As System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cvFieldNameRequired control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cvFieldNameRequired As System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''cvDuplicateFieldName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cvDuplicateFieldName As System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''ddlType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlType As System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnFieldAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnFieldAdd As System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''RichGridPagersFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RichGridPagersFields As RichGridPagers
End Class
