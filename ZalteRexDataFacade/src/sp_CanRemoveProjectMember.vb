''' <summary>
''' Declares a public class that has no members.
''' </summary>
Public Class sp_CanRemoveProjectMember

End Class
