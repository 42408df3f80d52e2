''' <summary>
''' DataSet of a user's object card: TT_Roles (filtered and read through its DefaultView) and the
''' tables merged in beside it (TT_Users, TT_CustomerDetails), which keep their own columns.
''' </summary>
<System.ComponentModel.DesignerCategoryAttribute("code")> _
Public Class UserSchema
    Inherits DataSet

    Public Sub New()
        MyBase.New("UserSchema")
        Tables.Add(New DataTable("TT_Roles"))
    End Sub

    Public ReadOnly Property TT_Roles() As DataTable
        Get
            Return Tables("TT_Roles")
        End Get
    End Property
End Class
