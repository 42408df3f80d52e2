''' <summary>
''' Status numbers (DD_Statuses.Number) that tasks take by default: Available is the first
''' status of every task type, Complete ends tasks and requests, Closed ends bugs.
''' </summary>
Public Class TaskStatus
    Public Enum DefaultStatuses
        Available = 1
        Complete = 4
        Closed = 6
    End Enum
End Class
