''' <summary>
''' Names the object and report kinds that security checks cover, plus their outcomes: edit, read or
''' denied for one object; all, own or denied for lists.
''' </summary>
Public Enum ObjectTypeEnum
    Project = 1
    Task = 2
    Bug = 3
    Request = 4
    TimeEntry = 5
    Report = 6
    User = 7
End Enum

Public Enum SecurityDemandObjectResultEnum
    Edit = 1
    Read = 2
    Denied = 3
End Enum

Public Enum SecurityDemandListResultEnum
    All = 1
    Own = 2
    Denied = 3
End Enum

Public Enum ReportTypeEnum
    CustomerReport = 0
    SummaryReport = 1
    BugReport = 2
    RequestReport = 3
    ResourceReport = 4
    ProjectReport = 5
End Enum
