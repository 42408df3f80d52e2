#Region " Code from TimeTracker Professional"
''' <summary>
''' The capability set that FeatureProtector.Protector chooses from the serial type. Counts are
''' limits, the Allow flags gate features, and MaxCustomersStr may hold a placeholder token instead
''' of a number.
''' </summary>
Public Interface IProtector
    ReadOnly Property ProjectNumber() As Integer
    ReadOnly Property MaxUsers() As Integer
    ReadOnly Property MaxCustomers() As Integer
    ReadOnly Property MaxCustomersStr() As String
    ReadOnly Property AllowAttach() As Boolean
    ReadOnly Property AllowMsgBoard() As Boolean
    ReadOnly Property AllowEditStatus() As Boolean
    ReadOnly Property AllowNotifications() As Boolean
    ReadOnly Property AllowTimeTracker() As Boolean
    ReadOnly Property AllowReports() As Boolean
    ReadOnly Property AllowUpdates() As Boolean
    ReadOnly Property FeatureDescription() As String
    ReadOnly Property AllowEdit() As Boolean

End Interface
#End Region
