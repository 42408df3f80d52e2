' Provides a base for XML project importers, plus plain holders used to build an imported project
' as a tree of tasks and users. XmlImporterBase keeps the project name, description and ID, and
' two callbacks that the host supplies through AttachMethods and that subclasses query during
' Import. ImportProject gathers resources and assignments first, then NormalizeTasks attaches each
' assigned user to its task and nests tasks by dotted outline numbers ("1", "1.2", "1.2.1"),
' removing each nested task from the project's own table. ImportTask keeps its directly assigned
' users apart from the users copied up from its child tasks.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Collections

Public MustInherit Class XmlImporterBase
    Implements IXmlProjectImporter

    Public MustOverride Function Import(ByVal performedBy As BusinessLogic.Entities.User) As Boolean Implements IXmlProjectImporter.Import


    ''' <summary>
    ''' Both callbacks stay Nothing until AttachMethods is called.
    ''' </summary>
    Private GetGetSelectedUserListMethod As GetSelectedUserListMethod
    Private GetGetTempProjectInfoMethod As GetTempProjectInfoMethod
    Private _projDescr As String = String.Empty
    Private _projName As String = String.Empty
    Private _projId As Integer = -1


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns Nothing when no callback is attached, so subclasses must handle that case.
    ''' </summary>
    Protected Function GetSelectedUserList() As Hashtable
        If Me.GetGetSelectedUserListMethod IsNot Nothing Then
            Return Me.GetGetSelectedUserListMethod.Invoke()
        Else
            Return Nothing
        End If
    End Function

    Protected Function GetTempProjectInfo() As Object
        If Me.GetGetTempProjectInfoMethod IsNot Nothing Then
            Return Me.GetGetTempProjectInfoMethod.Invoke()
        Else
            Return Nothing
        End If
    End Function

    Public Sub AttachMethods(ByVal selectedUsersMethod As GetSelectedUserListMethod, ByVal tempProjectInfoMethod As GetTempProjectInfoMethod) Implements IXmlProjectImporter.AttachMethods
        Me.GetGetSelectedUserListMethod = selectedUsersMethod
        Me.GetGetTempProjectInfoMethod = tempProjectInfoMethod

    End Sub

    ''' <summary>
    ''' Scans the embedded resource names case-insensitively for one containing
    ''' "autoassigntemplate.xml". If several match, the last one read wins, and the result is
    ''' Nothing if none match.
    ''' </summary>
    Protected Function GetAutoAssignTemplate() As String
        Dim currentAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim context As String = Nothing

        For Each resourceName As String In currentAssembly.GetManifestResourceNames()
            If InStr(resourceName.ToLower, "autoassigntemplate.xml") <> 0 Then
                Using myStream As IO.Stream = currentAssembly.GetManifestResourceStream(resourceName)
                    Using sReader As New IO.StreamReader(myStream)
                        ' Only the first line is read, so any later lines of the template are
                        ' ignored.
                        context = sReader.ReadLine()
                    End Using
                End Using
            End If
        Next

        Return context
    End Function

    Public Property ProjectDescription() As String Implements IXmlProjectImporter.ProjectDescription
        Get
            Return _projDescr
        End Get
        Set(ByVal Value As String)
            _projDescr = Value
        End Set
    End Property

    Public Property ProjectName() As String Implements IXmlProjectImporter.ProjectName
        Get
            Return _projName
        End Get
        Set(ByVal Value As String)
            _projName = Value
        End Set
    End Property

    Public Property ProjectID() As Integer Implements IXmlProjectImporter.ProjectID
        Get
            ' The default of -1, or any negative value, is reported as 0.
            If _projId < 0 Then Return 0
            Return _projId
        End Get
        Set(ByVal Value As Integer)
            _projId = Value
        End Set
    End Property
End Class


Public Class UserRow
    Private _List As UserCollection
    Private _MsUserName As String = "user"
    Private _Uid As Integer

    Public Property MsUserName() As String
        Get
            Return Me._MsUserName
        End Get
        Set(ByVal Value As String)
            Me._MsUserName = Value
        End Set
    End Property

    Public Property List() As UserCollection
        Get
            Return Me._List
        End Get
        Set(ByVal Value As UserCollection)
            Me._List = Value
        End Set
    End Property
    Public Property Uid() As Integer
        Get
            Return Me._Uid
        End Get
        Set(ByVal Value As Integer)
            Me._Uid = Value
        End Set
    End Property

End Class


Public Class ImportUser

    Private _Uid As Integer
    Private _Rate As Decimal
    Private _Name As String = "user"

    Public Property Uid() As Integer
        Get
            Return Me._Uid
        End Get
        Set(ByVal Value As Integer)
            Me._Uid = Value
        End Set
    End Property
    Public Property Rate() As Decimal
        Get
            Return Me._Rate
        End Get
        Set(ByVal Value As Decimal)
            Me._Rate = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets only the name and rate, leaving Uid untouched.
    ''' </summary>
    Public Sub Initialize(ByVal Name As String, ByVal Rate As Decimal)
        Me._Rate = Rate
        Me._Name = Name
    End Sub
End Class


Public Class ImportTask
    Private _Uid As Integer
    Private _Name As String = "No title"
    Private _Description As String = ""
    Private _StartDate As Date
    Private _EndDate As Date
    Private _Duration As Integer
    ''' <summary>
    ''' Users holds users assigned to this task, Tasks holds child tasks, and SubUsers holds users
    ''' copied from child tasks, all keyed by Uid.
    ''' </summary>
    Private _Users As New Hashtable
    Private _Tasks As New Hashtable
    Private _SubUsers As New Hashtable
    Private _OutlineNumber As String
    Private _OutlineLevel As Integer
    Private _isNull As Boolean = False

    Public Property IsNull() As Boolean
        Get
            Return Me._isNull
        End Get
        Set(ByVal Value As Boolean)
            Me._isNull = Value
        End Set
    End Property
    Public Property Uid() As Integer
        Get
            Return Me._Uid
        End Get
        Set(ByVal Value As Integer)
            Me._Uid = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal Value As String)
            Me._Description = Value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return Me._StartDate
        End Get
        Set(ByVal Value As Date)
            Me._StartDate = Value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return Me._EndDate
        End Get
        Set(ByVal Value As Date)
            Me._EndDate = Value
        End Set
    End Property
    Public Property Duration() As Integer
        Get
            Return Me._Duration
        End Get
        Set(ByVal Value As Integer)
            Me._Duration = Value
        End Set
    End Property
    Public ReadOnly Property Users() As Hashtable
        Get
            Return Me._Users
        End Get
    End Property
    Public ReadOnly Property Tasks() As Hashtable
        Get
            Return Me._Tasks
        End Get
    End Property
    Public ReadOnly Property SubUsers() As Hashtable
        Get
            Return Me._SubUsers
        End Get
    End Property
    Public Property OutlineNumber() As String
        Get
            Return Me._OutlineNumber
        End Get
        Set(ByVal Value As String)
            Me._OutlineNumber = Value
        End Set
    End Property
    Public Property OutlineLevel() As Integer
        Get
            Return Me._OutlineLevel
        End Get
        Set(ByVal Value As Integer)
            Me._OutlineLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' An existing entry with the same Uid is replaced, and the user is removed from SubUsers. For
    ''' example, if user 5 came in through a child task, AddUser(user 5) moves it into Users only.
    ''' </summary>
    Public Sub AddUser(ByRef NewUser As ImportUser)
        Me._Users.Item(NewUser.Uid) = NewUser
        If Me._SubUsers.Item(NewUser.Uid) IsNot Nothing Then
            Me._SubUsers.Remove(NewUser.Uid)
        End If
    End Sub

    ''' <summary>
    ''' The child's direct users and sub-users are copied into this task's SubUsers at the time of
    ''' the call, so users added to the child later are not carried up.
    ''' </summary>
    Public Sub AddTask(ByRef NewTask As ImportTask)
        Me._Tasks.Item(NewTask.Uid) = NewTask
        Me.AddNewTaskUsers(Me._SubUsers, NewTask)
    End Sub
    ''' <summary>
    ''' Sub-users are written first and direct users second, so when the same key appears in both,
    ''' the child's Users entry is the one stored.
    ''' </summary>
    Public Sub AddNewTaskUsers(ByRef Store As Hashtable, ByRef NewTask As ImportTask)
        Dim key As Object
        For Each key In NewTask._SubUsers.Keys
            Store(key) = NewTask._SubUsers(key)
        Next key
        For Each key In NewTask._Users.Keys
            Store(key) = NewTask._Users.Item(key)
        Next key
    End Sub
End Class


Public Class ImportProject
    Private _Name As String = "No Title"
    Private _Description As String = ""
    Private _Title As String = "No title"
    Private _CreationDate As Date
    Private _StartDate As Date
    Private _EndDate As Date
    Private _Duration As Decimal
    Private _Users As New Hashtable
    Private _Tasks As New Hashtable
    ''' <summary>
    ''' Resources holds every resource by Uid for assignment lookup, while Users collects each user
    ''' that ends up on a task.
    ''' </summary>
    Private _Resources As New Hashtable
    Private _Assignments As New ArrayList


    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal Value As String)
            Me._Description = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal Value As String)
            Me._Title = Value
        End Set
    End Property
    Public Property CreationDate() As Date
        Get
            Return Me._CreationDate
        End Get
        Set(ByVal Value As Date)
            Me._CreationDate = Value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return Me._StartDate
        End Get
        Set(ByVal Value As Date)
            Me._StartDate = Value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return Me._EndDate
        End Get
        Set(ByVal Value As Date)
            Me._EndDate = Value
        End Set
    End Property
    Public Property Duration() As Decimal
        Get
            Return Me._Duration
        End Get
        Set(ByVal Value As Decimal)
            Me._Duration = Value
        End Set
    End Property
    Public ReadOnly Property Users() As Hashtable
        Get
            Return Me._Users
        End Get
    End Property
    Public ReadOnly Property Tasks() As Hashtable
        Get
            Return Me._Tasks
        End Get
    End Property
    Public Sub AddTask(ByRef NewTask As ImportTask)
        Me._Tasks.Item(NewTask.Uid) = NewTask
        ' The task's direct users and sub-users are copied into the project-wide Users table.
        NewTask.AddNewTaskUsers(Me._Users, NewTask)
    End Sub
    ''' <summary>
    ''' Returns the first match in Hashtable enumeration order, which is not insertion order, or
    ''' Nothing if no task has that level.
    ''' </summary>
    Protected Function FindTaskWithLevel(ByVal level As Integer) As ImportTask
        Dim key As Object
        For Each key In Me._Tasks.Keys
            Dim task As ImportTask = DirectCast(Me._Tasks.Item(key), ImportTask)
            If task.OutlineLevel = level Then
                Return task
            End If
        Next key
        Return Nothing
    End Function

    Public Sub NormalizeTasks()
        Dim assign As Object
        For Each assign In Me._Assignments
            With DirectCast(assign, ImportAssignment)
                ' Both UIDs must be present in the tables; a missing task or resource gives
                ' Nothing and then a NullReferenceException.
                Dim Task As ImportTask = DirectCast(Me._Tasks.Item(.taskuid), ImportTask)
                Dim subuser As ImportUser = DirectCast(Me._Resources.Item(.useruid), ImportUser)
                Task.AddUser(subuser)
                Me._Users.Item(subuser.Uid) = subuser
            End With
        Next
        ' Sort tasks by outline
        Dim Outlines As New Hashtable
        Dim key As Object
        For Each key In Me._Tasks.Keys
            Dim NewTask As ImportTask = DirectCast(Me._Tasks.Item(key), ImportTask)
            ' Tasks that share an outline number overwrite one another here, and only the last one
            ' enumerated gets nested.
            Outlines.Item(NewTask.OutlineNumber) = NewTask
        Next key

        Dim j As Integer
        ' Remove reference to root task
        Dim tmp As ImportTask = DirectCast(Outlines.Item("0"), ImportTask)
        If tmp IsNot Nothing Then
            Me._Tasks.Remove(tmp.Uid)
        End If
        ' Top-level numbers are walked from "1" upward and stop at the first gap. With tasks 1, 2
        ' and 4, only 1 and 2 get their subtasks nested, while 4 and its children remain in the
        ' project's table.
        j = 1
        While Not (Outlines.Item(j.ToString) Is Nothing)
            AddSubTasks(Outlines, CStr(j))
            j += 1
        End While

    End Sub
    ''' <summary>
    ''' Looks up "parent.1", "parent.2" and so on until one is missing, attaching each child to the
    ''' parent and recursing depth-first. For 1, 1.1, 1.1.1 and 1.2, task 1.1 goes under 1, then
    ''' 1.1.1 under 1.1, then 1.2 under 1.
    ''' </summary>
    Protected Sub AddSubTasks(ByRef outlines As Hashtable, ByVal ParentOutlNum As String)
        Dim i As Integer = 1
        Dim is2nd As String = i.ToString
        Dim parentTask As ImportTask = DirectCast(outlines.Item(ParentOutlNum), ImportTask)
        Dim NewTask As ImportTask = DirectCast(outlines.Item(ParentOutlNum & "." & is2nd), ImportTask)
        While Not (outlines.Item(ParentOutlNum & "." & is2nd) Is Nothing)
            ' The child is attached before its own children are added, so users that reach the
            ' child through deeper nesting are not copied into this parent's SubUsers.
            parentTask.AddTask(NewTask)
            Me._Tasks.Remove(NewTask.Uid)
            AddSubTasks(outlines, ParentOutlNum & "." & is2nd)
            i += 1
            is2nd = i.ToString
            NewTask = DirectCast(outlines.Item(ParentOutlNum & "." & is2nd), ImportTask)
        End While
    End Sub
    Public Sub AddResource(ByRef NewRes As ImportUser)
        Me._Resources.Item(NewRes.Uid) = NewRes
    End Sub
    ''' <summary>
    ''' Assignments take effect only when NormalizeTasks runs.
    ''' </summary>
    Public Sub AddAssign(ByRef NewAs As ImportAssignment)
        Me._Assignments.Add(NewAs)
    End Sub
End Class


''' <summary>
''' Pairs a resource UID with a task UID; both are looked up in ImportProject during NormalizeTasks.
''' </summary>
Public Class ImportAssignment
    Public useruid As Integer
    Public taskuid As Integer
    Public Sub New()
    End Sub
End Class
