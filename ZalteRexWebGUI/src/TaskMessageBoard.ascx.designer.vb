Partial Public Class MessageBoardControl

    '''<summary>
    '''dgMessages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgMessages As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''msgValid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents msgValid As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''NewMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NewMessage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Post control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Post As Global.SharedControls.MyImageButton
End Class
