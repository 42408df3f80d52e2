Option Strict On
Option Explicit On

Partial Public Class CustomFieldsCtrl
    
    '''<summary>
    '''ValidationSummary1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    
    '''<summary>
    '''dgFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgFields As System.Web.UI.WebControls.DataGrid
End Class
