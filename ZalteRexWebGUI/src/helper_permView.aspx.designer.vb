Partial Public Class helper_permView

    '''<summary>
    '''PermEditor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PermEditor As Global.ZalteRex.Web.GUI.PermissionEditor
End Class
