' Decides what a user may list, view, create, edit, delete or report on across projects, tasks,
' bugs, requests, time entries and users. It parses permission XML into PermissionSet objects and
' checks named User.Perm flags on them. Most per-project answers start from
' GetAllowedProjectsWithPermissions, which returns one table of ProjectID, Security XML and
' ProjectStatus rows for the user and may cache it; the Global, list and report methods scan those
' rows. The Project methods wrap one project's Security XML in a ProjectMember and pass it to the
' same checks that otherwise read a user's global XML. The shared DenyAll set is built once and
' stands in wherever the user has no row for a project.
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.Operations

Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic
Imports ZalteRex.Common
Imports ZalteRex.DataFacade

''' <summary>
''' Every member is Shared. The only state kept here is the DenyAll set; per-user project tables
''' live in the configured cache provider, when there is one.
''' </summary>
Public Class PermissionService

    ''' <summary>
    ''' Stays Nothing until DenyAll is first read, then holds that one instance for the rest of the
    ''' application's life.
    ''' </summary>
    Private Shared _denyAll As PermissionSet

#Region "API"

    ''' <summary>
    ''' Looks up the registered mapper on every read and casts it to the typed data-access class. If
    ''' the registry holds a mapper of another class, CType throws InvalidCastException.
    ''' </summary>
    Public Shared ReadOnly Property Projects() As DACProjects
        Get
            Return CType(MapperRegistry.GetMapper(GetType(Project)), DACProjects)
        End Get
    End Property
    Public Shared ReadOnly Property Users() As DACUsers
        Get
            Return CType(MapperRegistry.GetMapper(GetType(User)), DACUsers)
        End Get
    End Property
    Public Shared ReadOnly Property Tasks() As DACTasks
        Get
            Return CType(MapperRegistry.GetMapper(GetType(Task)), DACTasks)

        End Get
    End Property

    ''Permission set used when the user has no rights in a project
    Public Shared ReadOnly Property DenyAll() As PermissionSet
        Get
            ' Built only on the first read; every later read returns this same object. Any caller
            ' that changes the returned set therefore changes DenyAll for all later callers.
            If _denyAll Is Nothing Then
                ' Starts from the stored XML of the role with ID 1. Any permission not forced off
                ' below, such as PermViewAllProjects and PermManageUsers, keeps whatever value
                ' that role stores.
                Dim denyRole As Role = CType(MapperRegistry.GetMapper(GetType(Role)).Find(1), Role)
                _denyAll = New PermissionSet
                _denyAll.XmlText = denyRole.PermissionXML
                ' Each listed permission is forced to False after the XML load, so these stay off
                ' whatever the role's XML says.
                _denyAll.SetPermission(User.PermViewOwnProjects, False)
                _denyAll.SetPermission(User.PermViewAllTasks, False)
                _denyAll.SetPermission(User.PermViewAllBugs, False)
                _denyAll.SetPermission(User.PermViewAllRequests, False)
                _denyAll.SetPermission(User.PermViewAllTimeEntries, False)
                _denyAll.SetPermission(User.PermViewOwnTasks, False)
                _denyAll.SetPermission(User.PermViewOwnBugs, False)
                _denyAll.SetPermission(User.PermViewOwnRequests, False)
                _denyAll.SetPermission(User.PermViewOwnTimeEntries, False)
                _denyAll.SetPermission(User.PermEditAllProjects, False)
                _denyAll.SetPermission(User.PermEditAllTasks, False)
                _denyAll.SetPermission(User.PermEditAllBugs, False)
                _denyAll.SetPermission(User.PermEditAllRequests, False)
                _denyAll.SetPermission(User.PermEditOwnProjects, False)
                _denyAll.SetPermission(User.PermEditOwnTasks, False)
                _denyAll.SetPermission(User.PermEditOwnBugs, False)
                _denyAll.SetPermission(User.PermEditOwnRequests, False)
                _denyAll.SetPermission(User.PermDeleteAllProjects, False)
                _denyAll.SetPermission(User.PermDeleteAllTasks, False)
                _denyAll.SetPermission(User.PermDeleteAllBugs, False)
                _denyAll.SetPermission(User.PermDeleteAllRequests, False)
                _denyAll.SetPermission(User.PermDeleteOwnProjects, False)
                _denyAll.SetPermission(User.PermDeleteOwnTasks, False)
                _denyAll.SetPermission(User.PermDeleteOwnBugs, False)
                _denyAll.SetPermission(User.PermDeleteOwnRequests, False)
                _denyAll.SetPermission(User.PermAddProjects, False)
                _denyAll.SetPermission(User.PermAddTasks, False)
                _denyAll.SetPermission(User.PermAddBugs, False)
                _denyAll.SetPermission(User.PermAddRequests, False)
                _denyAll.SetPermission(User.PermAddTimeEntries, False)
                _denyAll.SetPermission(User.PermShowCustomerReport, False)
                _denyAll.SetPermission(User.PermShowSummaryReport, False)
                _denyAll.SetPermission(User.PermShowBugReport, False)
                _denyAll.SetPermission(User.PermShowRequestReport, False)
                _denyAll.SetPermission(User.PermShowResourceReport, False)
                _denyAll.SetPermission(User.PermShowProjectReport, False)
                _denyAll.SetPermission(User.PermAssign, False)
            End If
            Return _denyAll
        End Get
    End Property

#End Region

#Region "Security.Right Write functions"
    ''Checks if user can create an item of type aobjType
    ''any project
    ''
    Private Shared Function CanCreateRight(ByVal permissionXml As String, ByVal aObjectType As ObjectTypeEnum) As Boolean

        ' Parses the XML only inside the matching Case, so each call parses once. Creating users
        ' is tied to PermManageUsers rather than to an add permission. Types with no Case, such as
        ' Report, get False.
        Select Case aObjectType

            Case ObjectTypeEnum.Project
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermAddProjects)
            Case ObjectTypeEnum.Bug
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermAddBugs)
            Case ObjectTypeEnum.Task
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermAddTasks)
            Case ObjectTypeEnum.Request
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermAddRequests)
            Case ObjectTypeEnum.TimeEntry
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermAddTimeEntries)
            Case ObjectTypeEnum.User
                Return PermissionSet.FromXml(permissionXml).GetPermission(User.PermManageUsers)
            Case Else
                Return False
        End Select

    End Function

#End Region

#Region "Security.Right Write Functions based on permissionXML"
    ''Checks if current user has permission to modify the given object type
    ''(does not check access to individual objects)
    ''For the list of permissions, see User.PermDeleteProjects
    Public Shared Function CanEditRight(ByRef aobjUsr As User, ByVal aObjectType As ObjectTypeEnum) As SecurityDemandListResultEnum
        ' Passes the user's global PermissionXML to the private overload. When called from the
        ' Project methods, aobjUsr is a ProjectMember whose XML was just set to the project's
        ' Security value. The Finally closes the profiler item even if parsing throws.
        Try
            Profiler.StartItem("CanEditRight")
            Return CanEditRight(aobjUsr.PermissionXML, aObjectType)
        Finally
            Profiler.StopItem("CanEditRight")
        End Try
    End Function

    Private Shared Function CanEditRight(ByVal permXml As String, ByVal aObjectType As ObjectTypeEnum) As SecurityDemandListResultEnum
        ' Returns All, Own or Denied for each type. Example: a set holding only EditOwnBugs gives
        ' Own for Bug and Denied for Task. Users have no Own level, so they get All with
        ' PermManageUsers and Denied otherwise.
        Dim pset As PermissionSet = PermissionSet.FromXml(permXml)
        Select Case aObjectType
            Case ObjectTypeEnum.Project
                ' "All" is checked before "Own", so a set granting both reports All.
                If pset.GetPermission(User.PermEditAllProjects) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermEditOwnProjects) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Bug
                If pset.GetPermission(User.PermEditAllBugs) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermEditOwnBugs) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Task
                If pset.GetPermission(User.PermEditAllTasks) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermEditOwnTasks) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Request
                If pset.GetPermission(User.PermEditAllRequests) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermEditOwnRequests) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.User
                If pset.GetPermission(User.PermManageUsers) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case Else
                ' Time entries and reports fall here, so edit rights for them always come back
                ' as Denied.
                Return SecurityDemandListResultEnum.Denied
        End Select
    End Function

    Public Shared Function CanCreateRight(ByRef aobjUsr As User, ByVal aObjectType As ObjectTypeEnum) As Boolean
        ' Same wrapper pattern as CanEditRight; it reads aobjUsr.PermissionXML, which
        ' ProjectCanCreateRight fills with one project's XML.
        Try
            Profiler.StartItem("CanCreateRight")
            Return CanCreateRight(aobjUsr.PermissionXML, aObjectType)
        Finally
            Profiler.StopItem("CanCreateRight")
        End Try
    End Function

    Private Shared Function CanDeleteRight(ByVal permXml As String, ByVal aObjectType As ObjectTypeEnum) As SecurityDemandListResultEnum
        ' Same shape as CanEditRight but with the delete permissions. All is tested first, so a
        ' set granting both DeleteAll and DeleteOwn reports All.
        Dim pset As PermissionSet = PermissionSet.FromXml(permXml)
        Select Case aObjectType
            Case ObjectTypeEnum.Project
                If pset.GetPermission(User.PermDeleteAllProjects) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermDeleteOwnProjects) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Bug
                If pset.GetPermission(User.PermDeleteAllBugs) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermDeleteOwnBugs) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Task
                If pset.GetPermission(User.PermDeleteAllTasks) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermDeleteOwnTasks) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Request
                If pset.GetPermission(User.PermDeleteAllRequests) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermDeleteOwnRequests) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.User
                If pset.GetPermission(User.PermManageUsers) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case Else
                ' Time entries fall here, so delete rights for them always come back as
                ' Denied.
                Return SecurityDemandListResultEnum.Denied
        End Select
    End Function

    ''Check delete rights
    ''For the list of permissions, see User.PermDeleteAllProjects
    Public Shared Function CanDeleteRight(ByRef aobjUsr As User, ByVal aObjectType As ObjectTypeEnum) As SecurityDemandListResultEnum
        ' Uses the global XML of the object passed in. ProjectCanDeleteRight passes a
        ' ProjectMember, so there the project's XML is checked instead.
        Try
            Profiler.StartItem("CanDeleteRight")
            Return CanDeleteRight(aobjUsr.PermissionXML, aObjectType)
        Finally
            Profiler.StopItem("CanDeleteRight")
        End Try
    End Function

    ''Returns true if user has rights for given object
    ''In the case of projects, only OWNER can make FULL modifications,
    ''If the user is a PARTICIPANT, he can only make partial modifications.
    ''If the user doesn't participate in the project, read-only access is denied.
    Public Shared Function DemandObjectRight(ByRef aobjUsr As User, ByVal aObjectType As ObjectTypeEnum, ByRef aobj As Entity) As SecurityDemandObjectResultEnum
        ' Bug, Task and Request all arrive as Task entities and differ only in which permission
        ' family is checked. The cast follows the given type, so an entity of another class throws
        ' InvalidCastException. A User demand ignores aobj and looks only at PermManageUsers.
        Try
            Profiler.StartItem("DemandObjectRight")
            Select Case aObjectType
                Case ObjectTypeEnum.Project
                    Return DemandProjectRight(aobjUsr, CType(aobj, Project))
                Case ObjectTypeEnum.Bug
                    Return DemandBugRight(aobjUsr, CType(aobj, Task))
                Case ObjectTypeEnum.Task
                    Return DemandTaskRight(aobjUsr, CType(aobj, Task))
                Case ObjectTypeEnum.Request
                    Return DemandRequestRight(aobjUsr, CType(aobj, Task))
                Case ObjectTypeEnum.TimeEntry
                    Return DemandTimeEntryRight(aobjUsr, CType(aobj, TimeEntry))
                Case ObjectTypeEnum.User
                    Return DemandUserRight(aobjUsr)
            End Select
        Finally
            Profiler.StopItem("DemandObjectRight")
        End Try
    End Function
    Private Shared Function DemandTimeEntryRight(ByRef aobjUsr As User, ByVal entry As TimeEntry) As SecurityDemandObjectResultEnum
        ' The user is reloaded by ID for the project check. When a ProjectMember is passed in, the
        ' project rule runs on the stored User, while the view-all test further down still reads
        ' the object that was passed.
        Dim freshUser As User = CType(MapperRegistry.GetMapper(GetType(User)).Find(aobjUsr.UserID), User)
        ' Authorship alone grants Edit: when the entry's UserID matches, Edit is returned before
        ' any permission is read.
        If entry.UserID = aobjUsr.UserID Then Return SecurityDemandObjectResultEnum.Edit
        Dim project As Project = entry.Project
        ' Anyone who may edit the entry's project may edit every entry in it, including other
        ' users' entries.
        If DemandProjectRight(freshUser, project) = SecurityDemandObjectResultEnum.Edit Then
            Return SecurityDemandObjectResultEnum.Edit
        End If
        ' Another user's entry is read only with the view-all permission; view-own covers only
        ' the user's own entries, which returned above.
        If aobjUsr.PermissionSet.GetPermission(User.PermViewAllTimeEntries) Then
            Return SecurityDemandObjectResultEnum.Read
        End If
        Return SecurityDemandObjectResultEnum.Denied
    End Function

    Private Shared Function DemandProjectRight(ByRef aobjUsr As User, ByRef prj As Project) As SecurityDemandObjectResultEnum
        ' ViewAllProjects picks the outer branch; edit permissions then decide between Edit and
        ' Read. EditAllProjects is read only inside the view-all branch, so a set with EditAll but
        ' without ViewAll gets at most the own-project rules. Example: ViewAll plus EditOwn gives
        ' Read to a non-owner and Edit to the owner.
        Dim pset As PermissionSet = aobjUsr.PermissionSet

        If pset.GetPermission(User.PermViewAllProjects) Then
            If pset.GetPermission(User.PermEditAllProjects) Then Return SecurityDemandObjectResultEnum.Edit
            If pset.GetPermission(User.PermEditOwnProjects) Then
                ' Editeaza doar proiectele pe care le detine
                If prj.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Edit Else Return SecurityDemandObjectResultEnum.Read
            Else
                ' Without any edit permission, view-all alone gives read-only access only when
                ' view-own is also set. Otherwise the result is Denied.
                If pset.GetPermission(User.PermViewOwnProjects) Then Return SecurityDemandObjectResultEnum.Read
                Return SecurityDemandObjectResultEnum.Denied
            End If
        Else
            ' Without view-all, ViewOwnProjects is the gate. With EditOwn the owner edits and
            ' everyone else reads; without it every caller reads. Read here does not need
            ' ownership.
            If pset.GetPermission(User.PermViewOwnProjects) Then
                If pset.GetPermission(User.PermEditOwnProjects) Then
                    If prj.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Edit Else Return SecurityDemandObjectResultEnum.Read
                Else
                    Return SecurityDemandObjectResultEnum.Read
                End If
            Else
                Return SecurityDemandObjectResultEnum.Denied
            End If
        End If

    End Function
    ''O sarcina se editeaza daca  e owner si are permisia EditOwnTasks
    '' iar daca nu are permisia necesara, poate fi citit daca are permisia ViewTasks
    '' iar VIewProjects poate fi simulat de ViewOwnTasks
    Private Shared Function DemandTaskRight(ByRef aobjUsr As User, ByRef ts As Task) As SecurityDemandObjectResultEnum
        'Vizualizarea sarcinilor
        Dim pset As PermissionSet = aobjUsr.PermissionSet

        ' EditAllTasks grants Edit regardless of ownership or of any view permission.
        If pset.GetPermission(User.PermEditAllTasks) Then Return SecurityDemandObjectResultEnum.Edit

        If pset.GetPermission(User.PermEditOwnTasks) Then
            ' Under EditOwnTasks a non-owner gets Read only with ViewAllTasks. ViewOwnTasks is not
            ' consulted here, because the owner has already returned Edit.
            If ts.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Edit
            If pset.GetPermission(User.PermViewAllTasks) Then Return SecurityDemandObjectResultEnum.Read
            Return SecurityDemandObjectResultEnum.Denied
        End If

        'Can edit = false
        If pset.GetPermission(User.PermViewAllTasks) Then Return SecurityDemandObjectResultEnum.Read
        'permViewAllTasks = false
        If pset.GetPermission(User.PermViewOwnTasks) Then
            ' Here ViewAllTasks is known to be False, so ViewOwnTasks lets only the owner read.
            ' Example: a set with ViewOwnTasks only gives the owner Read and anyone else Denied.
            If ts.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Read
            Return SecurityDemandObjectResultEnum.Denied
        End If
        Return SecurityDemandObjectResultEnum.Denied
    End Function

    ''Se editeaza numai daca e owner si are v
    ''A bug could be viewable only if PermViewOwnBugs is TRUE
    Private Shared Function DemandBugRight(ByRef aobjUsr As User, ByRef bg As Task) As SecurityDemandObjectResultEnum
        'Vizualizarea sarcinilor
        Dim pset As PermissionSet = aobjUsr.PermissionSet
        ' EditAllBugs gives Edit to every holder, owner or not.
        If pset.GetPermission(User.PermEditAllBugs) Then Return SecurityDemandObjectResultEnum.Edit

        If pset.GetPermission(User.PermEditOwnBugs) Then
            If bg.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Edit
            ' A non-owner holding EditOwnBugs gets Read from either view permission, ViewOwnBugs
            ' included; task rights differ at this point.
            If pset.GetPermission(User.PermViewOwnBugs) Then Return SecurityDemandObjectResultEnum.Read
            If pset.GetPermission(User.PermViewAllBugs) Then Return SecurityDemandObjectResultEnum.Read
            Return SecurityDemandObjectResultEnum.Denied
        Else
            ' Without EditOwnBugs, ViewAllBugs reads any bug, while ViewOwnBugs reads only the
            ' owner's bugs.
            If pset.GetPermission(User.PermViewAllBugs) Then Return SecurityDemandObjectResultEnum.Read
            If pset.GetPermission(User.PermViewOwnBugs) Then
                If bg.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Read Else Return SecurityDemandObjectResultEnum.Denied
            Else
                Return SecurityDemandObjectResultEnum.Denied
            End If
        End If
    End Function

    Private Shared Function DemandRequestRight(ByRef aobjUsr As User, ByRef rq As Task) As SecurityDemandObjectResultEnum
        'Vizualizarea sarcinilor
        Dim pset As PermissionSet = aobjUsr.PermissionSet
        ' Follows the same decision order as DemandBugRight, applied to the request permissions.
        If pset.GetPermission(User.PermEditAllRequests) Then Return SecurityDemandObjectResultEnum.Edit

        If pset.GetPermission(User.PermEditOwnRequests) Then
            ' Under EditOwnRequests, the owner gets Edit; a non-owner falls to the view
            ' permissions below and reads with either one.
            If rq.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Edit
            If pset.GetPermission(User.PermViewOwnRequests) Then Return SecurityDemandObjectResultEnum.Read
            If pset.GetPermission(User.PermViewAllRequests) Then Return SecurityDemandObjectResultEnum.Read
            Return SecurityDemandObjectResultEnum.Denied
        Else
            If pset.GetPermission(User.PermViewAllRequests) Then Return SecurityDemandObjectResultEnum.Read
            If pset.GetPermission(User.PermViewOwnRequests) Then
                If rq.IsOwner(aobjUsr) Then Return SecurityDemandObjectResultEnum.Read Else Return SecurityDemandObjectResultEnum.Denied
            Else
                Return SecurityDemandObjectResultEnum.Denied
            End If
        End If
    End Function

    Private Shared Function DemandUserRight(ByRef aobjUsr As User) As SecurityDemandObjectResultEnum
        ' There is no Read level for users: PermManageUsers gives Edit and anything else gives
        ' Denied.
        If aobjUsr.PermissionSet.GetPermission(User.PermManageUsers) Then Return SecurityDemandObjectResultEnum.Edit Else Return SecurityDemandObjectResultEnum.Denied
    End Function

    ''Checks a single permission of the user in the given project
    Public Shared Function GetUserProjectPermission(ByVal queryUser As User, ByVal projectID As Integer, ByVal permissionName As String) As Boolean
        Try
            ' DataView.Find searches the column named in Sort, so the sort must be set before
            ' Find. Find returns -1 when no row has that ProjectID.
            Dim dv As DataView = GetAllowedProjectsWithPermissions(queryUser).Tables(0).DefaultView
            dv.Sort = "ProjectID"
            Dim index As Integer = dv.Find(projectID)
            ' A project missing from the list falls back to the global set, and only when the user
            ' also has ViewAllProjects. Example: global AddTasks True but ViewAllProjects False
            ' gives False for a missing project.
            If index < 0 Then Return queryUser.PermissionSet.GetPermission(permissionName) And queryUser.PermissionSet.GetPermission(User.PermViewAllProjects)
            ' A listed project is judged by its own Security XML alone; the global set is ignored.
            Return PermissionSet.FromXml(CStr(dv(index)("Security"))).GetPermission(permissionName)
        Finally
        End Try
    End Function

    Public Shared Function GetAllowedProjectsWithPermissions(ByVal queryUser As User) As DataSet
        Try
            ' With a cache provider set, a DataSet stored under the user's hash-code string is
            ' returned at once and every branch below is skipped. Changes to the user's rights are
            ' not seen while that entry stays cached.
            If Common.Configuration.CacheProvider IsNot Nothing Then
                GetAllowedProjectsWithPermissions = CType(Common.Configuration.CacheProvider.GetItem(queryUser.GetHashCode.ToString), DataSet)
                If GetAllowedProjectsWithPermissions IsNot Nothing Then Return GetAllowedProjectsWithPermissions
            End If

            ' The role name is tested before any permission. A user in this role always gets the
            ' own-projects query, with every Security value overwritten afterwards, whatever their
            ' own permissions say.
            If queryUser.RoleName = "Customer - Limited Access" Then
                Dim arr(1) As Object
                arr(0) = queryUser.UserID
                arr(1) = queryUser.UserOptions.ShowCompletedPjs
                GetAllowedProjectsWithPermissions = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetProjectsWithPermissions", arr), DataSet)
                setCustomerSecurity(GetAllowedProjectsWithPermissions.Tables(0), "Security")
            ElseIf queryUser.PermissionSet.GetPermission(User.PermViewAllProjects) Then

                ' Positional arguments: the user ID twice, then the show-completed-projects
                ' option. The array order must match what the procedure expects.
                Dim arr(2) As Object
                arr(0) = queryUser.UserID
                arr(1) = queryUser.UserID
                arr(2) = queryUser.UserOptions.ShowCompletedPjs
                GetAllowedProjectsWithPermissions = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetAllProjectsWithPermissions", arr), DataSet)

            ElseIf queryUser.PermissionSet.GetPermission(User.PermViewOwnProjects) Then

                ' Same procedure and argument order as the customer branch, but here the Security
                ' values are kept as returned.
                Dim arr(1) As Object
                arr(0) = queryUser.UserID
                arr(1) = queryUser.UserOptions.ShowCompletedPjs
                GetAllowedProjectsWithPermissions = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetProjectsWithPermissions", arr), DataSet)

            Else
                ' A user with neither project view permission gets a synthetic one-row table:
                ' ProjectID 0, the DenyAll XML and ProjectStatus 1. Its column names match those
                ' every caller reads, and scans of this table see DenyAll instead of no rows.
                Dim tbl As New DataTable
                tbl.Columns.Add("ProjectID", GetType(Integer))
                tbl.Columns.Add("Security", GetType(String))
                tbl.Columns.Add("ProjectStatus", GetType(Integer))
                Dim rw As DataRow = tbl.NewRow()
                rw(0) = 0
                rw(1) = DenyAll.XmlText
                rw(2) = 1
                tbl.Rows.Add(rw)
                GetAllowedProjectsWithPermissions = New DataSet
                GetAllowedProjectsWithPermissions.Tables.Add(tbl)
                ' Returns before the cache write, so this branch builds a new table on every call.
                Return GetAllowedProjectsWithPermissions
            End If


            ' Only the results of the three stored-procedure branches reach the cache, keyed the
            ' same way as the lookup above.
            If Common.Configuration.CacheProvider IsNot Nothing Then
                Common.Configuration.CacheProvider.AddItem(queryUser.GetHashCode.ToString, GetAllowedProjectsWithPermissions)
            End If
            Return GetAllowedProjectsWithPermissions
        Finally
        End Try

    End Function

    ''Returns a zero-terminated array with the project ID for the user specified
    ''The array is guaranteed to have at least one element
    Public Shared Function GetAuthorizedProjectList(ByRef queryUser As User) As Integer()
        Try
            Profiler.StartItem("GetAuthorizedProjectList")
            ' Rejects exactly the ProjectMember type; GetType.Equals does not match other
            ' subclasses of User.
            Dim tqds As DataSet = New DataSet
            If queryUser.GetType.Equals(GetType(ProjectMember)) Then
                Throw New PermissionException("Cannot get the authorized project list from this User type")
            End If
            Dim tds As DataSet = GetAllowedProjectsWithPermissions(queryUser)
            Dim tdr As DataRow
            Dim pset As PermissionSet
            ' Clone copies the table schema without any rows, which gives an empty table with the
            ' same columns to collect qualifying projects.
            tqds = tds.Clone
            If tds Is Nothing Then
                Dim emptyList(1) As Integer
                emptyList(0) = 0
                Return emptyList
            End If

            For Each tdr In tds.Tables(0).Rows
                pset = PermissionSet.FromXml(CStr(tdr("Security")))

                ' A project qualifies when any view permission for tasks, bugs, requests or time
                ' entries is set. Project view permissions and report permissions alone do not
                ' count.
                If pset.GetPermission(User.PermViewOwnTasks) Or _
                pset.GetPermission(User.PermViewAllTasks) Or _
                pset.GetPermission(User.PermViewOwnBugs) Or _
                pset.GetPermission(User.PermViewAllBugs) Or _
                pset.GetPermission(User.PermViewOwnRequests) Or _
                pset.GetPermission(User.PermViewAllRequests) Or _
                pset.GetPermission(User.PermViewOwnTimeEntries) Or _
                pset.GetPermission(User.PermViewAllTimeEntries) Then
                    Dim tdrq As DataRow
                    tdrq = tqds.Tables(0).NewRow
                    tdrq.Item("ProjectID") = tdr.Item("ProjectID")
                    tdrq.Item("Security") = tdr.Item("Security")
                    tdrq.Item("ProjectStatus") = tdr.Item("ProjectStatus")
                    tqds.Tables(0).Rows.Add(tdrq)
                End If
            Next
            ' The upper bound is Count, so the array holds Count+1 items and the last one stays 0
            ' as a terminator. Example: qualifying projects 4 and 7 give {4, 7, 0}; no qualifying
            ' project gives {0}.
            Dim qua(tqds.Tables(0).DefaultView.Count) As Integer
            Dim i As Integer = 0
            For Each tdrv As DataRowView In tqds.Tables(0).DefaultView
                qua(i) = CInt(tdrv.Item("ProjectID"))
                i += 1
            Next
            Return qua
        Finally
            Profiler.StopItem("GetAuthorizedProjectList")
        End Try
    End Function

    ''Returns a zero-terminated array with the request ID for the user specified
    ''If projid > 0 then the request list is filtered to only list requests for the specified project.
    ''The array is guaranteed to have at least one element
    Public Shared Function GetAuthorizedRequestList(ByVal loggedUser As User, Optional ByVal projID As Integer = 0) As Integer()
        Try
            Profiler.StartItem("GetAuthorizedRequestList")
            Dim tds As DataSet = GetAllowedProjectsWithPermissions(loggedUser)
            ' i and i1 start at 1, so each ReDim leaves one spare slot at the end and both project
            ' arrays end in 0. Example: view-all in projects 5 and 9 gives {5, 9, 0}.
            Dim i As Integer = 1
            Dim i1 As Integer = 1
            Dim arrPrVRq(), arrPrVORq() As Integer
            For Each tdr As DataRow In tds.Tables(0).Rows
                Dim pset As PermissionSet = PermissionSet.FromXml(CStr(tdr("Security")))
                If pset.GetPermission(User.PermViewAllRequests) Then
                    ReDim Preserve arrPrVRq(i)
                    arrPrVRq(i - 1) = CInt(tdr("ProjectID"))
                    i += 1
                End If
                ' Own-only projects leave out those with view-all, so the two arrays never share a
                ' project and each project is queried once.
                If pset.GetPermission(User.PermViewOwnRequests) And Not pset.GetPermission(User.PermViewAllRequests) Then
                    ReDim Preserve arrPrVORq(i1)
                    arrPrVORq(i1 - 1) = CInt(tdr("ProjectID"))
                    i1 += 1
                End If
            Next

            Dim ds1, ds2 As DataSet
            ' The two calls differ only in the third argument: 0 for the view-all projects and the
            ' user's ID for the own-only projects. Both pass projID and the show-completed-tasks
            ' option.
            If Not arrPrVRq Is Nothing Then ds1 = Tasks.permRequestRequestList(arrPrVRq, projID, 0, loggedUser.UserOptions.ShowCompletedTasks)
            If Not arrPrVORq Is Nothing Then ds2 = Tasks.permRequestRequestList(arrPrVORq, projID, loggedUser.UserID, loggedUser.UserOptions.ShowCompletedTasks)

            ' When both queries ran, ds2's rows are merged into ds1. When only the own query ran,
            ' ds2 becomes the result. If neither array was built, both stay Nothing.
            If Not ds1 Is Nothing And Not ds2 Is Nothing Then
                ds1.Merge(ds2)
            ElseIf ds1 Is Nothing Then
                ds1 = ds2
            End If

            If Not ds1 Is Nothing Then
                If Not ds1.Tables Is Nothing Then
                    ' An upper bound of Rows.Count again leaves one trailing 0 after the IDs read
                    ' from the TaskID column.
                    Dim authTaskList(ds1.Tables(0).Rows.Count) As Integer
                    i = 0
                    For Each tdr As DataRow In ds1.Tables(0).Rows
                        authTaskList(i) = CInt(tdr("TaskID"))
                        i += 1
                    Next
                    GetAuthorizedRequestList = authTaskList
                End If
            Else
                ' emptyList(1) has upper bound 1, so the empty answer is two zeros, {0, 0}.
                Dim emptyList(1) As Integer
                emptyList(0) = 0
                GetAuthorizedRequestList = emptyList
            End If
        Finally
            Profiler.StopItem("GetAuthorizedRequestList")
        End Try
    End Function

    ''Returns a zero-terminated array with the bug ID for the user specified
    ''If projid > 0 then the bug list is filtered to only list bugs for the specified project.
    ''The array is guaranteed to have at least one element
    Public Shared Function GetAuthorizedBugList(ByVal loggedUser As User, Optional ByVal projectID As Integer = 0) As Integer()


        'Creeaza DataSet-ul cu sarcini autorizate
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(loggedUser)
        ' Uses the same two-array scheme as GetAuthorizedRequestList, with the bug view
        ' permissions. It has no profiler calls.
        Dim i As Integer = 1
        Dim i1 As Integer = 1
        Dim arrPrVRq(), arrPrVORq() As Integer
        For Each tdr As DataRow In tds.Tables(0).Rows
            Dim pset As PermissionSet = PermissionSet.FromXml(CStr(tdr("Security")))
            If pset.GetPermission(User.PermViewAllBugs) Then
                ReDim Preserve arrPrVRq(i)
                arrPrVRq(i - 1) = CInt(tdr("ProjectID"))
                i += 1
            End If
            If pset.GetPermission(User.PermViewOwnBugs) And Not pset.GetPermission(User.PermViewAllBugs) Then
                ReDim Preserve arrPrVORq(i1)
                arrPrVORq(i1 - 1) = CInt(tdr("ProjectID"))
                i1 += 1
            End If


        Next

        Dim ds1, ds2 As DataSet
        ' Bugs are read through permRequestBugList with the same argument pattern: 0 for the
        ' view-all projects and the user's ID for the own-only projects.
        If Not arrPrVRq Is Nothing Then ds1 = Tasks.permRequestBugList(arrPrVRq, projectID, 0, loggedUser.UserOptions.ShowCompletedTasks)
        If Not arrPrVORq Is Nothing Then ds2 = Tasks.permRequestBugList(arrPrVORq, projectID, loggedUser.UserID, loggedUser.UserOptions.ShowCompletedTasks)

        If Not ds1 Is Nothing And Not ds2 Is Nothing Then
            ds1.Merge(ds2)
        ElseIf ds1 Is Nothing Then
            ds1 = ds2
        End If

        If Not ds1 Is Nothing Then
            If Not ds1.Tables Is Nothing Then
                ' Holds the merged bug IDs plus one trailing 0.
                Dim authTaskList(ds1.Tables(0).Rows.Count) As Integer
                i = 0
                For Each tdr As DataRow In ds1.Tables(0).Rows
                    authTaskList(i) = CInt(tdr("TaskID"))
                    i += 1
                Next
                Return authTaskList
            End If
        Else
            ' When no project grants any bug view permission, the result is {0, 0}.
            Dim emptyList(1) As Integer
            emptyList(0) = 0
            Return emptyList
        End If

    End Function

    ''Returns a zero-terminated array with the task ID for the user specified
    ''If projid > 0 then the task list is filtered to only list tasks for the specified project.
    ''The array is guaranteed to have at least one element
    Public Shared Function GetAuthorizedTaskList(ByVal loggedUser As User, Optional ByVal projID As Integer = 0) As Integer()
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(loggedUser)
        ' Uses the same two-array, zero-terminated scheme, this time with the task view
        ' permissions.
        Dim i As Integer = 1
        Dim i1 As Integer = 1
        Dim arrPrVRq(), arrPrVORq() As Integer
        For Each tdr As DataRow In tds.Tables(0).Rows
            Dim pset As PermissionSet = PermissionSet.FromXml(CStr(tdr("Security")))
            If pset.GetPermission(User.PermViewAllTasks) Then
                ReDim Preserve arrPrVRq(i)
                arrPrVRq(i - 1) = CInt(tdr("ProjectID"))
                i += 1
            End If
            If pset.GetPermission(User.PermViewOwnTasks) And Not pset.GetPermission(User.PermViewAllTasks) Then
                ReDim Preserve arrPrVORq(i1)
                arrPrVORq(i1 - 1) = CInt(tdr("ProjectID"))
                i1 += 1
            End If


        Next

        Dim ds1, ds2 As DataSet
        ' Tasks go straight to stored procedures. The own procedure takes the user ID first, then
        ' the project array, projID and the show-completed flag, so the argument order differs
        ' between the two calls.
        If Not arrPrVRq Is Nothing Then ds1 = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetAllTasksForProjects", arrPrVRq, projID, loggedUser.UserOptions.ShowCompletedTasks), DataSet)
        If Not arrPrVORq Is Nothing Then ds2 = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetOwnTasksForProjects", loggedUser.UserID, arrPrVORq, projID, loggedUser.UserOptions.ShowCompletedTasks), DataSet)

        If Not ds1 Is Nothing And Not ds2 Is Nothing Then
            ds1.Merge(ds2)
        Else
            If ds1 Is Nothing Then
                ds1 = ds2
            End If
        End If

        If Not ds1 Is Nothing Then
            If Not ds1.Tables Is Nothing Then
                ' Holds the task IDs plus one trailing 0; with no qualifying project the result is
                ' {0, 0} below.
                Dim authTaskList(ds1.Tables(0).Rows.Count) As Integer
                i = 0
                For Each tdr As DataRow In ds1.Tables(0).Rows
                    authTaskList(i) = CInt(tdr("TaskID"))
                    i += 1
                Next
                Return authTaskList
            End If
        Else
            Dim emptyList(1) As Integer
            emptyList(0) = 0
            Return emptyList
        End If
    End Function

    Public Shared Function CheckPermissionInAllProjects(ByVal permission As String, ByVal queryUser As User) As Boolean
        ' The project table is fetched before the Try, so the profiler item times only the scan.
        ' The item name includes the user name, so each user is timed under a separate name.
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(queryUser)
        Dim tdr As DataRow
        Dim pset As PermissionSet
        Try
            Profiler.StartItem("CheckPermissionInAllProjects_" & queryUser.UserName.ToString)
            If tds Is Nothing Then Return False

            For Each tdr In tds.Tables(0).Rows
                pset = PermissionSet.FromXml(CStr(tdr("Security")))

                ' Returns True as soon as any project row grants the permission. For a user with
                ' no project view, the only row holds the DenyAll set.
                If pset.GetPermission(permission) Then Return True
            Next
            Return False
        Finally
            Profiler.StopItem("CheckPermissionInAllProjects_" & queryUser.UserName.ToString)
        End Try
    End Function

    'For each sec request right, this is the minimal projrect list right needed
    Public Shared Function CanList(ByRef aobjUser As User, ByVal aListType As ObjectTypeEnum) As Boolean
        ' Fetches the project table before the profiler item starts, as in
        ' CheckPermissionInAllProjects.
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(aobjUser)
        Dim tdr As DataRow
        Try
            Profiler.StartItem("CanList_" & aListType.ToString)
            If tds Is Nothing Then Return False
            ' User and Project listing are judged on the global XML; other types need a grant in
            ' at least one project row. Example: ViewOwnBugs in one project out of three makes Bug
            ' listable.
            If aListType = ObjectTypeEnum.User Or aListType = ObjectTypeEnum.Project Then
                Return CanList(aListType, aobjUser.PermissionXML) <> SecurityDemandListResultEnum.Denied
            Else
                For Each tdr In tds.Tables(0).Rows
                    If CanList(aListType, CStr(tdr("Security"))) <> SecurityDemandListResultEnum.Denied Then
                        Return True
                    End If
                Next
            End If
            Return False
        Finally
            Profiler.StopItem("CanList_" & aListType.ToString)
        End Try
    End Function
    Private Shared Function CanList(ByVal aListType As ObjectTypeEnum, ByVal permXml As String) As SecurityDemandListResultEnum
        ' Unlike DemandListRight, item view permissions count here even without any project view
        ' permission.
        Dim pset As PermissionSet = PermissionSet.FromXml(permXml)
        Select Case aListType
            Case ObjectTypeEnum.Project
                If pset.GetPermission(User.PermViewAllProjects) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnProjects) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.User
                If pset.GetPermission(User.PermManageUsers) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Bug
                If pset.GetPermission(User.PermViewAllBugs) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnBugs) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Request
                If pset.GetPermission(User.PermViewAllRequests) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnRequests) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Task
                If pset.GetPermission(User.PermViewAllTasks) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnTasks) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.TimeEntry
                If pset.GetPermission(User.PermViewAllTimeEntries) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnTimeEntries) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Report
                ' Reports have no Own level: any one of the six report permissions gives All.
                If pset.GetPermission(User.PermShowCustomerReport) Or pset.GetPermission(User.PermShowSummaryReport) _
                Or pset.GetPermission(User.PermShowRequestReport) Or pset.GetPermission(User.PermShowBugReport) _
                Or pset.GetPermission(User.PermShowProjectReport) Or pset.GetPermission(User.PermShowResourceReport) Then Return SecurityDemandListResultEnum.All
                Return SecurityDemandListResultEnum.Denied
            Case Else
                Return SecurityDemandListResultEnum.Denied
        End Select
    End Function
    ''Use this for security demand constraints from card views
    Public Shared Function DemandListRight(ByRef aobjUser As User, _
                                               ByVal aListType As ObjectTypeEnum) As SecurityDemandListResultEnum
        Try
            Profiler.StartItem("DemandListRight")
            ' Passes aobjUser.PermissionXML, so ProjectDemandListRight gets the project-scoped
            ' answer by handing in a ProjectMember.
            Return DemandListRight(aobjUser.PermissionXML, aListType)
        Finally
            Profiler.StopItem("DemandListRight")
        End Try
    End Function
    Private Shared Function DemandListRight(ByVal permXml As String, _
                                    ByVal aListType As ObjectTypeEnum) As SecurityDemandListResultEnum
        ' Every item type is gated by a project view permission as well as an item view
        ' permission, while Project and User are judged alone.
        Dim pset As PermissionSet = PermissionSet.FromXml(permXml)
        Select Case aListType
            Case ObjectTypeEnum.Project
                If pset.GetPermission(User.PermViewAllProjects) Then Return SecurityDemandListResultEnum.All
                If pset.GetPermission(User.PermViewOwnProjects) Then Return SecurityDemandListResultEnum.Own
                Return SecurityDemandListResultEnum.Denied

            Case ObjectTypeEnum.Bug
                ' Listing items needs a project view permission as well as an item view
                ' permission. Without either ViewAllProjects or ViewOwnProjects, the result is
                ' Denied even when item view permissions are set.
                If pset.GetPermission(User.PermViewAllProjects) Then
                    ' With ViewAllProjects set, the item view permissions decide. If neither is
                    ' set, control falls to Denied at the end of the Case.
                    If pset.GetPermission(User.PermViewAllBugs) Then Return SecurityDemandListResultEnum.All
                    If pset.GetPermission(User.PermViewOwnBugs) Then Return SecurityDemandListResultEnum.Own
                Else
                    If pset.GetPermission(User.PermViewOwnProjects) Then
                        ' With only ViewOwnProjects the same All/Own split applies, so both
                        ' project permissions lead to the same results and act only as a gate.
                        If pset.GetPermission(User.PermViewAllBugs) Then

                            Return SecurityDemandListResultEnum.All
                        End If
                        If pset.GetPermission(User.PermViewOwnBugs) Then
                            Return SecurityDemandListResultEnum.Own
                        End If
                    End If
                End If
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Request
                If pset.GetPermission(User.PermViewAllProjects) Then
                    If pset.GetPermission(User.PermViewAllRequests) Then Return SecurityDemandListResultEnum.All
                    If pset.GetPermission(User.PermViewOwnRequests) Then Return SecurityDemandListResultEnum.Own
                Else
                    If pset.GetPermission(User.PermViewOwnProjects) Then
                        If pset.GetPermission(User.PermViewAllRequests) Then

                            Return SecurityDemandListResultEnum.All
                        End If
                        If pset.GetPermission(User.PermViewOwnRequests) Then
                            Return SecurityDemandListResultEnum.Own
                        End If
                    End If
                End If
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.Task
                If pset.GetPermission(User.PermViewAllProjects) Then
                    If pset.GetPermission(User.PermViewAllTasks) Then Return SecurityDemandListResultEnum.All
                    If pset.GetPermission(User.PermViewOwnTasks) Then Return SecurityDemandListResultEnum.Own
                Else
                    If pset.GetPermission(User.PermViewOwnProjects) Then
                        If pset.GetPermission(User.PermViewAllTasks) Then

                            Return SecurityDemandListResultEnum.All
                        End If
                        If pset.GetPermission(User.PermViewOwnTasks) Then
                            Return SecurityDemandListResultEnum.Own
                        End If
                    End If
                End If
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.TimeEntry
                ' Time entries follow the same gate: a project view permission first, then the
                ' view-all or view-own time-entry permission.
                If pset.GetPermission(User.PermViewAllProjects) Then
                    If pset.GetPermission(User.PermViewAllTimeEntries) Then Return SecurityDemandListResultEnum.All
                    If pset.GetPermission(User.PermViewOwnTimeEntries) Then Return SecurityDemandListResultEnum.Own

                Else
                    If pset.GetPermission(User.PermViewOwnProjects) Then
                        If pset.GetPermission(User.PermViewAllTimeEntries) Then

                            Return SecurityDemandListResultEnum.All
                        End If
                        If pset.GetPermission(User.PermViewOwnTimeEntries) Then
                            Return SecurityDemandListResultEnum.Own
                        End If
                    End If
                End If
                Return SecurityDemandListResultEnum.Denied
            Case ObjectTypeEnum.User
                ' Listing users has no project gate; only PermManageUsers counts.
                If pset.GetPermission(User.PermManageUsers) Then Return SecurityDemandListResultEnum.All
                Return SecurityDemandListResultEnum.Denied
            Case Else
                Return SecurityDemandListResultEnum.Denied
        End Select
    End Function
#End Region

#Region "Security filters, typically used to hide UI elements (less secure)"
    '/// <summary>
    '/// Gets the user's permission set for this project. If the user doesn't
    '/// participate in the project, the DenyAll permission set
    '/// is returned, which basically means he cannot do ANYTHING
    '/// in this project.
    '/// </summary>
    Public Shared Function GetRawPermissionSetForProject(ByRef queryUser As User, ByRef queryProject As Project) As String
        Try
            Profiler.StartItem("GetRawPermissionSetForProject")
            ' Scans the user's project rows in order; the first row whose ProjectID equals the
            ' project's ID supplies its Security XML.
            Dim tdsur As DataSet = GetAllowedProjectsWithPermissions(queryUser)
            For Each tdr As DataRow In tdsur.Tables(0).Rows
                If tdr.Item("ProjectID") = queryProject.ProjectID Then
                    Return CStr(tdr("Security"))
                End If
            Next
            ' No matching row yields the DenyAll XML. For a user with no project view, the only
            ' row has ProjectID 0 and the DenyAll XML, so the result is DenyAll either way.
            Return DenyAll.XmlText
        Finally
            Profiler.StopItem("GetRawPermissionSetForProject")
        End Try
    End Function
    ''Verifica drepturile de nivelul 2 (ExtPrjMember)
    ''Asta se intampla cand se acceseaza o clasa inrudita cu Projects
    ''(Task, Bug, Request, Timeentry)
    ''Meant to be used in the rights checks for an object
    ''Uses the project membership to retrieve user access rights.
    Public Shared Function ProjectDemandObjectRight(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum, ByRef queryObject As Entity, ByVal queryProject As Project) As SecurityDemandObjectResultEnum
        ' Builds a ProjectMember holding the project-scoped XML and passes it to DemandObjectRight
        ' in place of the user. The per-object checks then read their permissions from this
        ' member, and ownership tests receive the member, which carries the same UserID.
        Dim tdp As New ProjectMember
        tdp.UserID = queryUser.UserID
        tdp.ProjectID = queryProject.ProjectID
        tdp.PermissionXML = GetRawPermissionSetForProject(queryUser, queryProject)
        Return DemandObjectRight(tdp, aobjType, queryObject)

    End Function

    ''Checks management of the specified project
    Public Shared Function ProjectCanAssignRight(ByRef queryUser As User, ByRef queryProject As Project) As Boolean
        Dim pset As PermissionSet
        ' PermAssign is read from this project's XML only, falling back to DenyAll when the user
        ' has no row for the project.
        pset = PermissionSet.FromXml(GetRawPermissionSetForProject(queryUser, queryProject))
        Return pset.GetPermission(User.PermAssign)
    End Function

    Public Shared Function ProjectCanCreateRight(ByRef queryUser As User, _
                                ByVal aobjType As ObjectTypeEnum, _
                                ByRef queryProject As Project) As Boolean
        ' Wraps the project's XML in a ProjectMember so that CanCreateRight reads that XML instead
        ' of the user's global one.
        Dim tdp As New ProjectMember
        tdp.UserID = queryUser.UserID
        tdp.ProjectID = queryProject.ProjectID
        tdp.PermissionXML = GetRawPermissionSetForProject(queryUser, queryProject)
        Return CanCreateRight(tdp, aobjType)
    End Function

    Public Shared Function ProjectCanDeleteRight(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum, _
                              ByRef queryProject As Project, ByVal queryObject As Entity) As Boolean
        ' Same member wrapping. CanDeleteRight reads the XML assigned to it, so the answer
        ' reflects this project only.
        Dim tdp As New ProjectMember
        tdp.UserID = queryUser.UserID
        tdp.ProjectID = queryProject.ProjectID
        tdp.PermissionXML = GetRawPermissionSetForProject(queryUser, queryProject)
        ' All and Denied settle the answer straight away. Only Own goes
        ' on to the per-object ownership check below.
        Dim sr As SecurityDemandListResultEnum = CanDeleteRight(tdp, aobjType)
        If sr = SecurityDemandListResultEnum.All Then Return True
        If sr = SecurityDemandListResultEnum.Denied Then Return False
        Dim ts As Task
        Select Case aobjType
            Case ObjectTypeEnum.Task, ObjectTypeEnum.Bug, ObjectTypeEnum.Request
                ts = CType(queryObject, Task)
                ' A task not yet saved (TaskID 0) cannot be deleted under Own rights, while
                ' ProjectCanEditRight allows editing it.
                If ts.TaskID = 0 Then Return False
                ' Being an assignee is enough. Otherwise the creator is read from the extended
                ' task data.
                If ts.Assignees.Contains(queryUser) Then Return True
                Dim dt As DataTable = CType(MapperRegistry.GetMapper(GetType(Task)), DACTasks).GetExtentedTaskData(ts.TaskID)
                ' Rows(0) needs at least one row in the extended data; an empty table throws here.
                ' CreatedBy must equal the user's ID.
                Return (dt.Rows(0).Item("CreatedBy") = queryUser.UserID)
            Case Else
                ' Own rights on any other type, a project included, return True with no per-object
                ' check.
                Return True

        End Select
    End Function

    Public Shared Function ProjectCanEditRight(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum, _
                               ByRef queryProject As Project, ByVal queryObject As Entity) As Boolean
        Dim tdp As New ProjectMember
        tdp.UserID = queryUser.UserID
        tdp.ProjectID = queryProject.ProjectID
        ' Same member wrapping as delete; CanEditRight reads the XML assigned here.
        tdp.PermissionXML = GetRawPermissionSetForProject(queryUser, queryProject)
        ' Same three-way split as delete: only Own needs the object itself.
        Dim sr As SecurityDemandListResultEnum = CanEditRight(tdp, aobjType)

        If sr = SecurityDemandListResultEnum.All Then Return True
        If sr = SecurityDemandListResultEnum.Denied Then Return False
        Dim ts As Task
        Select Case aobjType
            Case ObjectTypeEnum.Task, ObjectTypeEnum.Bug, ObjectTypeEnum.Request

                ts = CType(queryObject, Task)
                ' Own rights let a task that is not yet saved (TaskID 0) be edited without an
                ' ownership test.
                If ts.TaskID = 0 Then Return True
                'check permissions if task is not new
                If ts.Assignees.Contains(queryUser) Then Return True

                ' For a saved task with no assignment, the creator decides, taken from the first
                ' row of the extended data.
                Dim dt As DataTable = CType(MapperRegistry.GetMapper(GetType(Task)), DACTasks).GetExtentedTaskData(ts.TaskID)
                Return (dt.Rows(0).Item("CreatedBy") = queryUser.UserID)
            Case Else
                ' Own rights on non-task types return True without looking at the object.
                Return True

        End Select
    End Function

    Public Shared Function ProjectDemandListRight(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum, ByRef queryProject As Project) As SecurityDemandListResultEnum
        Dim tdp As New ProjectMember
        tdp.UserID = queryUser.UserID
        tdp.ProjectID = queryProject.ProjectID
        tdp.PermissionXML = GetRawPermissionSetForProject(queryUser, queryProject)
        ' DemandListRight reads the XML just assigned, so item listing here is gated by the
        ' project-scoped view permissions.
        Return DemandListRight(tdp, aobjType)
    End Function



    ''The user has at least one project where he can assign - left menu refers tothis.
    Public Shared Function GlobalCanAssign(ByRef queryUser As User) As Boolean
        ' Returns True when any project row grants PermAssign; the DenyAll row never does, since
        ' DenyAll forces PermAssign off.
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(queryUser)
        Dim tdr As DataRow
        Dim pset As PermissionSet
        For Each tdr In tds.Tables(0).Rows
            pset = PermissionSet.FromXml(CStr(tdr("Security")))
            If pset.GetPermission(User.PermAssign) Then Return True
        Next
        Return False
    End Function
    ''The user can create an object of this type somewhere.
    ''Card view by default should return all objects visible to the user - including the ones where the is CREATE permission.
    Public Shared Function GlobalCanCreate(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum) As Boolean
        ' Any project row granting the matching add permission, or PermManageUsers for users,
        ' makes this True.
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(queryUser)
        Dim tdr As DataRow
        For Each tdr In tds.Tables(0).Rows
            If CanCreateRight(CStr(tdr("Security")), aobjType) Then Return True
        Next
        Return False
    End Function
    ''The user has at least one rights to see one object of that type somewhere.
    Public Shared Function GlobalCanList(ByRef queryUser As User, ByVal aobjType As ObjectTypeEnum) As Boolean
        Dim tds As DataSet = GetAllowedProjectsWithPermissions(queryUser)
        Dim tdr As DataRow
        ' Rows are checked with DemandListRight, so each row also needs a project view permission
        ' in its own XML. The fallback to the global XML through CanList runs only on an empty
        ' table; the no-view branch always supplies one DenyAll row.
        If tds.Tables(0).Rows.Count > 0 Then
            For Each tdr In tds.Tables(0).Rows
                If DemandListRight(CStr(tdr("Security")), aobjType) <> SecurityDemandListResultEnum.Denied Then Return True
            Next

            Return False
        Else
            Return CanList(aobjType, queryUser.PermissionXML) <> SecurityDemandListResultEnum.Denied
        End If
    End Function
#End Region

#Region "Security.Right Write Functions determined in the context of a project, based on permissionXML"
    ''For security report
    Public Shared Function SafeGetUserSecurityForProject(ByVal aobjUsr As User, ByVal queryProject As Project) As PermissionSet

        ' Non-members get their global set only when they may list all projects, and DenyAll
        ' otherwise. Members get the set held on their entry in the project's member collection.
        Dim reqSeclr As SecurityDemandListResultEnum
        Try
            Profiler.StartItem("SafeGetUserSecurityForProject")
            ''Read.Forbidden if not participant
            If Not CType(queryProject.Members, UserCollection).Exists(aobjUsr) Then
                ''Check if the user has at least one project where he can "see" projects
                reqSeclr = DemandListRight(aobjUsr, ObjectTypeEnum.Project)
                ' DemandListRight is called with the global XML here, so Own (ViewOwnProjects
                ' without ViewAll) still leads to DenyAll.
                If reqSeclr = SecurityDemandListResultEnum.All Then
                    Return aobjUsr.PermissionSet
                Else
                    Return DenyAll
                End If
            Else
                ' A member's set comes from their entry in the member collection, not from the
                ' user's global XML.
                Return CType(queryProject.Members, UserCollection).Item(aobjUsr).PermissionSet
            End If
        Finally
            Profiler.StopItem("SafeGetUserSecurityForProject")
        End Try
    End Function
    ''Called by the reports to check if the user can see a certain report type in a certain project.
    ''The requirement for reports is that an user can see the project's own report.
    Public Shared Function ProjectDemandListReportRight(ByRef aobjUsr As User, ByVal aListType As ReportTypeEnum, _
                                                   ByVal queryProject As Project) As SecurityDemandListResultEnum


        ' Each report type maps to one Show permission, read from the set chosen by
        ' SafeGetUserSecurityForProject; there is no Own level.
        Dim pset As PermissionSet = SafeGetUserSecurityForProject(aobjUsr, queryProject)
        Select Case aListType
            Case ReportTypeEnum.BugReport
                If pset.GetPermission(User.PermShowBugReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.CustomerReport
                If pset.GetPermission(User.PermShowCustomerReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.ProjectReport
                If pset.GetPermission(User.PermShowProjectReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.RequestReport
                If pset.GetPermission(User.PermShowRequestReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.ResourceReport
                If pset.GetPermission(User.PermShowResourceReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.SummaryReport
                If pset.GetPermission(User.PermShowSummaryReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
        End Select

    End Function
#End Region

#Region "Reports permissions"

    ''Returns a list of object IDs from a list of entities
    Public Shared Function GetIDsArray(ByVal col As EntityCollection) As Object()
        ' An upper bound of Count - 1 gives exactly Count items with no terminator, and an empty
        ' collection yields a zero-length array. Each item is cast to Entity, so the collection
        ' must hold entities.
        Dim res(col.Count - 1) As Object
        Dim i As Integer
        For i = 0 To col.Count - 1
            res(i) = CType(col(i), Entity).ID
        Next
        Return res
    End Function

    ''Returns a ProjectCollection containing the projects marked for reports.
    Public Shared Function GetProjectsForReport(ByVal queryUser As User, _
                                                ByVal reportType As ReportTypeEnum) As ProjectCollection
        Dim dt, ad As DataTable
        Dim ids() As Integer
        ' The per-project rows come from the same table the other checks use; the report type
        ' picks which Show permission a row must grant.
        dt = GetAllowedProjectsWithPermissions(queryUser).Tables(0)
        Dim arr As New ArrayList
        Dim dr As DataRow, pset As PermissionSet, idr As DataRow
        For Each dr In dt.Rows
            pset = PermissionSet.FromXml(CStr(dr("Security")))
            Select Case reportType
                Case ReportTypeEnum.BugReport
                    If pset.GetPermission(User.PermShowBugReport) Then arr.Add(dr("ProjectID"))
                Case ReportTypeEnum.CustomerReport
                    If pset.GetPermission(User.PermShowCustomerReport) Then arr.Add(dr("ProjectID"))
                Case ReportTypeEnum.ProjectReport
                    If pset.GetPermission(User.PermShowProjectReport) Then arr.Add(dr("ProjectID"))
                Case ReportTypeEnum.RequestReport
                    If pset.GetPermission(User.PermShowRequestReport) Then arr.Add(dr("ProjectID"))
                Case ReportTypeEnum.ResourceReport
                    If pset.GetPermission(User.PermShowResourceReport) Then arr.Add(dr("ProjectID"))
                Case ReportTypeEnum.SummaryReport
                    If pset.GetPermission(User.PermShowSummaryReport) Then arr.Add(dr("ProjectID"))
            End Select
        Next
        ' ReDim to upper bound arr.Count leaves one extra slot, so ids ends with 0 after the
        ' copied project IDs. Example: matches 3 and 8 give {3, 8, 0}.
        ReDim ids(arr.Count)
        ' ArrayList.CopyTo into an Integer array needs every stored ProjectID value to convert to
        ' Integer; any other type throws.
        arr.CopyTo(ids, 0)
        ad = CType(MapperRegistry.GetMapper(GetType(Project)), DACProjects).GetFilteredProjectList(ids)
        GetProjectsForReport = New ProjectCollection
        For Each idr In ad.Rows
            ' Each row of the filtered list becomes a Project through the Projects mapper, in the
            ' order the rows were returned.
            GetProjectsForReport.Add(Projects.CreateObject(idr))
        Next
    End Function
    Public Shared Function ProjectDemandListReportRight(ByRef aobjUsr As User, ByVal aListType As ReportTypeEnum, _
                                          ByVal queryProjectList As ProjectCollection) As SecurityDemandListResultEnum
        ' An empty list means there is no project context, so the global report permission
        ' decides. Otherwise one project granting the report is enough for All.
        If queryProjectList.Count = 0 Then Return DemandListReportRight(aobjUsr, aListType)
        Dim pr As Project
        For Each pr In queryProjectList
            If ProjectDemandListReportRight(aobjUsr, aListType, pr) <> SecurityDemandListResultEnum.Denied Then
                Return SecurityDemandListResultEnum.All
            End If
        Next
        Return SecurityDemandListResultEnum.Denied
    End Function
    Public Shared Function DemandListReportRight(ByRef aobjUsr As User, ByVal aListType As ReportTypeEnum) As SecurityDemandListResultEnum

        ' Reads the user's global set only, with the same one-permission-per-report mapping as the
        ' per-project overload.
        Dim pset As PermissionSet = aobjUsr.PermissionSet
        Select Case aListType
            Case ReportTypeEnum.BugReport
                If pset.GetPermission(User.PermShowBugReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.CustomerReport
                If pset.GetPermission(User.PermShowCustomerReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.ProjectReport
                If pset.GetPermission(User.PermShowProjectReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.RequestReport
                If pset.GetPermission(User.PermShowRequestReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.ResourceReport
                If pset.GetPermission(User.PermShowResourceReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
            Case ReportTypeEnum.SummaryReport
                If pset.GetPermission(User.PermShowSummaryReport) Then Return SecurityDemandListResultEnum.All Else Return SecurityDemandListResultEnum.Denied
        End Select
    End Function


    Public Shared Function DemandBillingListRight(ByVal us As User, ByVal prjs As ProjectCollection) As Boolean
        ' Global EditAllProjects answers True at once. EditOwnProjects needs ownership of at least
        ' one project in the collection, so an empty collection with only EditOwn gives False.
        Dim ps As PermissionSet = us.PermissionSet
        Dim pr As Project
        If ps.GetPermission(User.PermEditAllProjects) Then Return True
        If ps.GetPermission(User.PermEditOwnProjects) Then
            For Each pr In prjs

                If pr.IsOwner(us) Then Return True
            Next
        End If

        Return False
    End Function

    'Set Customer Role in Security column
    Private Shared Function setCustomerSecurity(ByVal dt As DataTable, ByVal rowName As String) As Object

        ' Replaces the named column in every row with Role.ViewerRole, so each project of a
        ' limited customer carries that same value whatever the procedure returned. The DataTable
        ' is changed in place.
        Dim dr As DataRow
        For Each dr In dt.Rows
            dr.Item(rowName) = Role.ViewerRole
        Next

    End Function

#End Region

End Class
