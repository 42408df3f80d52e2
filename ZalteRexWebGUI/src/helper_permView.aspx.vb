Imports ZalteRex.PermissionSystem
Imports ZalteRex.Common

Partial Public Class helper_permView
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private _type, _id, _prID As Integer
    Dim editedSecurity As PermissionSet
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request("type") Is Nothing Or Request("id") Is Nothing Then
            Exit Sub
        End If

        _type = CInt(Request("type"))
        _id = CInt(Request("id"))

        Select Case _type
            Case 1  'Group Security 
                Dim oRl As ZalteRex.BusinessLogic.Entities.Role = ZalteRex.BusinessLogic.Operations.RoleService.Mapper.Find(_id)

                editedSecurity = oRl.PermissionSet
            Case 2 'User Security 

                Dim u As ZalteRex.BusinessLogic.Entities.User = ZalteRex.BusinessLogic.Operations.UserService.Mapper.Find(_id)

                editedSecurity = u.PermissionSet
            Case Else
                Exit Sub
        End Select

        PermEditor.ControlMode = PermissionEditor.ControlModeEnum.Viewer
        PermEditor.PermissionMode = PermissionEditor.PermissionModeEnum.Role

        PermEditor.BindPermissionSet(editedSecurity)
        Session("_permissionSet") = editedSecurity
    End Sub

End Class
