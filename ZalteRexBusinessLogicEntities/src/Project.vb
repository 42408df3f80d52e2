' Models one project row of TT_Projects with its billing, scheduling, status and auto-assignment
' settings. The related lists (tasks, members, managers, expenses, payments, attachments,
' categories) are declared by DataCommandReference attributes. Each attribute pairs a name with a
' stored procedure and a parameter method. The collection properties pass that name to
' Load1toNReference along with the array built by default_GetParameters or
' default_GetAttachParameters. AutoAssignConfig holds an XML string that GetAutoAssignUserID and
' SetAutoAssignUserID parse on every call, and BugAssigneeID and ReqAssigneeID read through it.
' Status details come from a Status lookup keyed by StatusNumber.
Option Explicit On 
Imports Solvetix.Core
Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping
Imports ZalteRex.PermissionService
Imports System.Xml

<DataCommandReference(GetType(Task), "ProjectTasks", "ZalteRex.DataFacade.MySQLStorage.sp_GetProjectTasks,ZalteRex.DataFacade", "default_GetParameters")> _
<DataCommandReference(GetType(ProjectMember), "ProjectMembers", "ZalteRex.DataFacade.MySQLStorage.sp_GetProjectUsersList,ZalteRex.DataFacade", "default_GetParameters")> _
<DataCommandReference(GetType(ProjectMember), "ProjectManagers", "ZalteRex.DataFacade.MySQLStorage.sp_GetProjectManagers,ZalteRex.DataFacade", "default_GetParameters")> _
<TableMapping("TT_Projects")> _
<DataCommandReference(GetType(Expense), "ProjectExpenses", "ZalteRex.DataFacade.MySQLStorage.sp_GetProjectExpenses,ZalteRex.DataFacade", "default_GetParameters")> _
<DataCommandReference(GetType(Payment), "ProjectPayments", "ZalteRex.DataFacade.MySQLStorage.sp_GetProjectPayments,ZalteRex.DataFacade", "default_GetParameters")> _
<DataCommandReference(GetType(Attachment), "ProjectAttachments", "ZalteRex.DataFacade.MySQLStorage.sp_ReadObjectAttaches,ZalteRex.DataFacade", "default_GetAttachParameters")> _
<DataCommandReference(GetType(Category), "ProjectCategories", "ZalteRex.DataFacade.MySQLStorage.TT_ListCategories,ZalteRex.DataFacade", "default_GetParameters")> _
Public Class Project
    Inherits Entity
    Implements ICloneable

#Region "Billing"
    Public Enum BillingTypeEnum
        ResourceHourly = 1
        CustomerHourly = 2
        ProjectHourly = 3
        ProjectFixedCost = 4
        TaskRate = 5

    End Enum

    Private _billType As BillingTypeEnum
    ''' <summary>
    ''' The enum runs from 1 (ResourceHourly) to 5 (TaskRate), so the default 0 of a new Project
    ''' matches none of its members.
    ''' </summary>
    <SimpleFieldMapping("BillingType")> _
    Public Property BillingType() As BillingTypeEnum
        Get
            Return Me._billType
        End Get
        Set(ByVal Value As BillingTypeEnum)
            Me._billType = Value
        End Set
    End Property

    Private _amount As Decimal
    <SimpleFieldMapping("Amount")> _
    Public Property Amount() As Decimal
        Get
            Return Me._amount
        End Get
        Set(ByVal Value As Decimal)
            Me._amount = Value
        End Set
    End Property

    Private _includeTax As Boolean
    <SimpleFieldMapping("IncludeTax")> _
    Public Property IncludeTax() As Boolean
        Get
            Return Me._includeTax
        End Get
        Set(ByVal Value As Boolean)
            Me._includeTax = Value
        End Set
    End Property

    Private _taxAmount As Decimal
    <SimpleFieldMapping("TaxAmount")> _
        Public Property TaxAmount() As Decimal
        Get
            Return Me._taxAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._taxAmount = Value
        End Set
    End Property


#End Region
#Region "Billing Collections"
    Public ReadOnly Property Expenses() As ExpenseCollection
        Get
            ' Resolved through the ProjectExpenses entry, whose parameter method supplies
            ' {ProjectID}.
            Return DirectCast(Me.Load1toNReference("ProjectExpenses"), ExpenseCollection)
        End Get
    End Property

    Public ReadOnly Property Payments() As PaymentCollection
        Get
            ' Resolved through ProjectPayments, which also takes {ProjectID}.
            Return DirectCast(Me.Load1toNReference("ProjectPayments"), PaymentCollection)
        End Get

    End Property
#End Region

    ''' <summary>
    ''' Sets the key to 0 explicitly. Billing fields, priority, category IDs and CustomerID keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal description As String, ByVal estCompletionDate As DateTime, ByVal estDuration As Decimal, ByVal StatusNumber As Integer, ByVal AutoAssignConfig As String)

        Me._projectID = 0
        Me._name = name
        Me._description = description
        Me._estCompletionDate = estCompletionDate
        Me._estDuration = estDuration
        Me._projstatnum = StatusNumber
        Me._autoAssignConfig = AutoAssignConfig

    End Sub

    Public Sub New()

    End Sub

    Private _autoAssignConfig As String
    <SimpleFieldMapping("AutoAssignConfig")> _
         Public Property AutoAssignConfig() As String
        Get
            Return Me._autoAssignConfig
        End Get
        Set(ByVal Value As String)
            Me._autoAssignConfig = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the userID attribute of the first child named SettingName under the document's
    ''' root element. For example, &lt;cfg&gt;&lt;bugs userID="5"/&gt;&lt;requests
    ''' userID="7"/&gt;&lt;/cfg&gt; with "requests" gives "7". If no child matches, Nothing is
    ''' returned. A matching node without a userID attribute throws NullReferenceException.
    ''' </summary>
    Public Function GetAutoAssignUserID(ByVal SettingName As String) As String
        Dim xdoc As New XmlDocument
        Dim i As Integer = 0
        ' With the resolver turned off, LoadXml does not fetch external DTDs or entities named in
        ' the stored config.
        xdoc.XmlResolver = Nothing
        ' LoadXml throws XmlException when AutoAssignConfig is not well-formed XML, so every
        ' assignee read depends on a valid stored config.
        xdoc.LoadXml(Me._autoAssignConfig)
        Dim nd As XmlNode
        ' DocumentElement is the root element, so an XML declaration or a comment before it
        ' is skipped.
        Dim root As XmlNode = xdoc.DocumentElement
        nd = root.FirstChild
        ' The counter only limits the walk to the number of children, while nd moves from sibling
        ' to sibling. Text and comment nodes never match, because their Name is "#text" or
        ' "#comment". An empty root skips the loop entirely.
        For i = 1 To root.ChildNodes.Count
            If nd.Name = SettingName Then
                Return nd.Attributes("userID").Value
            End If
            nd = nd.NextSibling
        Next
    End Function

    ''' <summary>
    ''' Rewrites the userID attribute of every bugs and requests child of the root, not just the
    ''' first. With &lt;cfg&gt;&lt;bugs userID="5"/&gt;&lt;requests userID="7"/&gt;&lt;/cfg&gt; and
    ''' the arguments "9" and "3", the config becomes &lt;cfg&gt;&lt;bugs
    ''' userID="9"/&gt;&lt;requests userID="3"/&gt;&lt;/cfg&gt;. If neither child is present, the
    ''' config is left unchanged. A matching child without a userID attribute throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub SetAutoAssignUserID(ByVal UserIDForBug As String, ByVal USerIDForReq As String)
        Dim xdoc As New XmlDocument
        Dim i As Integer = 0
        xdoc.XmlResolver = Nothing
        xdoc.LoadXml(Me._autoAssignConfig)
        Dim nd As XmlNode
        Dim root As XmlNode = xdoc.DocumentElement
        nd = root.FirstChild
        For i = 1 To root.ChildNodes.Count
            If nd.Name = "bugs" Then
                nd.Attributes("userID").Value = UserIDForBug
                ' InnerXml re-serializes the whole document after each change, including any XML
                ' declaration, so the field reflects every edit made so far.
                Me._autoAssignConfig = xdoc.InnerXml
            End If
            If nd.Name = "requests" Then
                nd.Attributes("userID").Value = USerIDForReq
                Me._autoAssignConfig = xdoc.InnerXml
            End If
            nd = nd.NextSibling
        Next
    End Sub

    Public ReadOnly Property BugAssigneeID() As Integer
        Get
            ' Convert.ToInt32 turns a missing setting (Nothing) into 0, so a config without a bugs
            ' child gives 0. A non-numeric userID such as "x" throws FormatException.
            Return Convert.ToInt32(Me.GetAutoAssignUserID("bugs"))
        End Get
    End Property

    Public ReadOnly Property ReqAssigneeID() As Integer
        Get
            ' Uses the same conversion for the requests child, so <requests userID="7"/> gives 7.
            Return Convert.ToInt32(Me.GetAutoAssignUserID("requests"))
        End Get
    End Property


    ''' <summary>
    ''' Six of the seven DataCommandReference attributes above name this method by string, so a
    ''' rename must be mirrored there. Project 12 yields {12}.
    ''' </summary>
    Private Function default_GetParameters() As Object()
        Dim res(0) As Object
        res(0) = Me.ProjectID
        Return res

    End Function

    ''' <summary>
    ''' Only the attachment reference uses this method; its procedure takes the owner's ID and kind.
    ''' Project 12 yields {12, Attachment.ParentTypeEnum.Project}.
    ''' </summary>
    Private Function default_GetAttachParameters() As Object
        Dim res(1) As Object
        res(0) = Me.ProjectID
        res(1) = Attachment.ParentTypeEnum.Project
        Return res
    End Function

#Region "RealtionCollections"

    <DisplayName("Tasks", False)> _
         Public ReadOnly Property Tasks() As TaskCollection
        Get
            ' No field caches these lists. Every read of Tasks, Attachments, Categories, Members,
            ' Managers, Expenses or Payments calls Load1toNReference again with the current
            ' ProjectID.
            Return DirectCast(Me.Load1toNReference("ProjectTasks"), TaskCollection)

        End Get
    End Property

    <DisplayName("Attachments", False)> _
    Public ReadOnly Property Attachments() As AttachmentCollection
        Get
            Return DirectCast(Me.Load1toNReference("ProjectAttachments"), AttachmentCollection)
        End Get
    End Property

    <DisplayName("Categories", False)> _
         Public ReadOnly Property Categories() As CategoryCollection
        Get
            Return DirectCast(Me.Load1toNReference("ProjectCategories"), CategoryCollection)
        End Get
    End Property


    <DisplayName("Members", False)> _
         Public ReadOnly Property Members() As ProjectMemberCollection
        Get
            Return DirectCast(Me.Load1toNReference("ProjectMembers"), ProjectMemberCollection)
        End Get
    End Property

    <DisplayName("Managers", False)> _
    Public ReadOnly Property Managers() As ProjectMemberCollection
        Get
            Return DirectCast(Me.Load1toNReference("ProjectManagers"), ProjectMemberCollection)
        End Get
    End Property

#End Region

    Private _projectID As Integer
    Private _name As String
    Private _projstatnum As Integer
    Private _description As String

    Private _estCompletionDate As DateTime
    Private _estDuration As Decimal
    Private _percentCompleted As Integer

#Region "properties"

    <PrimaryKeyMapping("ProjectID"), DisplayName("ProjectID")> _
          Public Property ProjectID() As Integer
        Get
            Return Me._projectID
        End Get
        Set(ByVal Value As Integer)
            Me._projectID = Value
        End Set
    End Property

    <DisplayName("Name"), SimpleFieldMapping("Name")> _
    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            Me._name = Value
        End Set
    End Property

    <DisplayName("StatusNumber"), SimpleFieldMapping("Status")> _
    Public Property StatusNumber() As Integer
        Get
            Return Me._projstatnum
        End Get
        Set(ByVal Value As Integer)
            Me._projstatnum = Value
        End Set
    End Property


    <SimpleFieldMapping("Description"), DisplayName("Desciption")> _
    Public Property Description() As String
        Get
            Return Me._description
        End Get
        Set(ByVal Value As String)
            Me._description = Value
        End Set
    End Property

    <DisplayName("EstCompletionDate"), SimpleFieldMapping("EstCompletionDate")> _
    Public Property EstCompletionDate() As DateTime
        Get
            Return Me._estCompletionDate
        End Get
        Set(ByVal Value As DateTime)
            Me._estCompletionDate = Value
        End Set
    End Property

    <DisplayName("EstDuration"), SimpleFieldMapping("EstDuration")> _
    Public Property EstDuration() As Decimal
        Get
            Return Me._estDuration
        End Get
        Set(ByVal Value As Decimal)
            Me._estDuration = Value
        End Set
    End Property

    <SimpleFieldMapping("PercentCompleted"), DisplayName("PercentCompleted")> _
    Public Property PercentCompleted() As Integer
        Get
            Return Me._percentCompleted
        End Get
        Set(ByVal Value As Integer)
            Me._percentCompleted = Value
        End Set
    End Property

    Public Enum ProjectPriorityEnum
        Urgent = 1
        High = 2
        Medium = 3
        Low = 4
    End Enum

    Private _priority As ProjectPriorityEnum

    ''' <summary>
    ''' Like BillingType, a new Project starts at 0 here, outside the 1 to 4 range of
    ''' ProjectPriorityEnum, until the value is set or loaded.
    ''' </summary>
    <DisplayName("Priority"), SimpleFieldMapping("Priority")> _
    Public Property Priority() As ProjectPriorityEnum
        Get
            Return Me._priority
        End Get
        Set(ByVal Value As ProjectPriorityEnum)
            Me._priority = Value
        End Set
    End Property

    Private _bugCategoryID As Integer
    <DisplayName("BugCategoryID"), SimpleFieldMapping("BugCategoryID")> _
    Public Property BugCategoryID() As Integer
        Get
            Return Me._bugCategoryID
        End Get
        Set(ByVal Value As Integer)
            Me._bugCategoryID = Value
        End Set
    End Property

    Private _reqCategoryID As Integer
    <DisplayName("ReqCategoryID"), SimpleFieldMapping("ReqCategoryID")> _
    Public Property ReqCategoryID() As Integer
        Get
            Return Me._reqCategoryID
        End Get
        Set(ByVal Value As Integer)
            Me._reqCategoryID = Value
        End Set
    End Property


    Public Overrides Property ID() As Object
        Get
            Return Me.ProjectID
        End Get
        Set(ByVal Value As Object)
            ' CInt accepts numeric strings, so setting ID to "15" sets ProjectID to 15.
            Me.ProjectID = CInt(Value)
        End Set
    End Property

    Public Function IsOwner(ByVal queryUser As User) As Boolean
        ' queryUser must not be Nothing, because its UserID is read before the call is delegated.
        Return Me.IsOwner(queryUser.UserID)
    End Function

    Public Function IsOwner(ByVal queryUserID As Integer) As Boolean
        ' Here, being an owner means having an entry in Members with a matching user ID. Each call
        ' therefore reloads the member list through Members, and Managers plays no part.
        If Me.Members.FindByUserID(queryUserID) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    <DisplayName("Status", False)> _
    Public ReadOnly Property ProjectStatus() As Status
        Get
            ' Finds the Status whose StatusTypeDescriptor is "Project" and whose Number equals
            ' StatusNumber; for example, StatusNumber 2 picks the Project status numbered 2. The
            ' lookup repeats on every read, including each StatusName call.
            Return DirectCast(MyMapper.Find(GetType(Status), _
             New PropertyDescriptionEntry("StatusTypeDescriptor", "Project"), _
             New PropertyDescriptionEntry("Number", Me._projstatnum)), Status)

        End Get
    End Property

    Public ReadOnly Property StatusName() As String
        Get
            Return Me.ProjectStatus.Name
        End Get
    End Property

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy keeps ProjectID 0 from the default constructor. CustomerID, PercentCompleted,
        ' BugCategoryID and ReqCategoryID are not copied and stay at their defaults.
        Dim prj As New Project
        With prj
            .AutoAssignConfig = Me.AutoAssignConfig
            .Amount = Me.Amount
            .BillingType = Me.BillingType
            .Description = Me.Description
            .EstCompletionDate = Me.EstCompletionDate
            .EstDuration = Me.EstDuration
            .IncludeTax = Me.IncludeTax
            ' The clone's Managers getter resolves the ProjectManagers reference for the clone's
            ' own ProjectID of 0. This project's managers are then appended to the collection it
            ' returns.
            .Managers.AddRange(Me.Managers)
            .Name = Me.Name
            .StatusNumber = Me.StatusNumber
            .TaxAmount = TaxAmount
            .Priority = Me.Priority


        End With
        Return prj

    End Function

    Private _custId As Integer = 0
    <SimpleFieldMapping("CustomerID")> _
    Public Property CustomerID() As Integer
        Get
            Return _custId
        End Get
        Set(ByVal Value As Integer)
            _custId = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed at 1 for every Project instance.
    ''' </summary>
    Public Overrides ReadOnly Property MDEntityID() As Integer
        Get
            Return 1
        End Get
    End Property
End Class
