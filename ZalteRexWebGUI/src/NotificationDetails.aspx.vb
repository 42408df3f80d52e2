Imports System.Collections.Generic
Imports System
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Operations
Imports SharedControls
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Edits one notification: its title, its enabled flag, who receives it (project members, assigned
''' users, or a hand-picked user list) and which target/operation actions trigger it. Every lazy
''' property hangs off CurrentNotification, which is loaded from the "id" query value or created for
''' "projectid" when id is "0", and is cached for the request. On the first GET, Page_Load fills the
''' controls and data-binds them, and binding calls CheckedBox, SetEnable, SetChecked and
''' SetRowColor. On save, DoSave copies raw posted form fields into the notification in a fixed
''' order, then adds or updates it through NotificationService.
''' </summary>
Public Class NotificationDetails
    Inherits LocalizedPage

#Region "Web controls definitions"
    Protected WithEvents listBoxAddedUsers As ListBox
    Protected WithEvents listBoxBrowseUsers As ListBox
    Protected WithEvents textBoxTitle As TextBox
    Protected WithEvents requiredFiledValidatorTitle As RequiredFieldValidator
    Protected WithEvents checkBoxDisable As CheckBox
    Protected WithEvents placeHolder4Bind As PlaceHolder
    Protected WithEvents repeaterTask As Repeater
    Protected WithEvents buttonReset As MyImageButton
    Protected WithEvents buttonAddNew As MyImageButton
    Protected WithEvents labelOptions As Label

    Protected WithEvents buttonApply_1 As MyImageButton
    Protected WithEvents buttonSave_1 As MyImageButton
    Protected WithEvents buttonCancel_1 As MyImageButton
    Protected WithEvents buttonDelete_1 As MyImageButton

    Protected WithEvents buttonApply_2 As MyImageButton
    Protected WithEvents buttonSave_2 As MyImageButton
    Protected WithEvents buttonCancel_2 As MyImageButton
    Protected WithEvents buttonDelete_2 As MyImageButton
#End Region

#Region " Web Form Designer Generated Code "

    '    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    '    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private _currentProject As Project = Nothing
    Protected ReadOnly Property CurrentProject() As Project
        Get
            ' Any exception from the lookup is swallowed, so the property returns Nothing and the
            ' lookup is tried again on the next access.
            If _currentProject Is Nothing Then
                Try
                    _currentProject = CType(ProjectService.Mapper.Find(CurrentNotification.ProjectID), Project)
                Catch ex As Exception
                End Try
            End If
            Return _currentProject
        End Get
    End Property

    Private _currentNotification As Notification = Nothing
    Public Property CurrentNotification() As Notification
        Get
            ' Failures are swallowed here too and retried on the next access. If "id" is missing,
            ' it still differs from "0", so it takes the Find branch, and Convert.ToInt32 of a
            ' null string gives 0.
            If _currentNotification Is Nothing Then
                Try
                    If Request.QueryString("id") <> "0" Then
                        _currentNotification = CType(NotificationService.Mapper.Find(Convert.ToInt32(Request("id"))), Notification)
                    Else
                        _currentNotification = New Notification()
                        _currentNotification.ProjectID = CInt(Request.QueryString("projectid"))
                    End If
                Catch ex As Exception
                End Try
            End If
            Return _currentNotification
        End Get
        Set(ByVal Value As Notification)
            _currentNotification = Value
        End Set
    End Property
    ''' <summary>
    ''' Only CheckedBox changes this, so it reflects the most recent CheckedBox call for a type
    ''' other than PM, AU or U.
    ''' </summary>
    Protected spanStyle As String = "DISPLAY: none"
    ''' <summary>
    ''' PM and AU return the matching flag, and U returns True only when neither flag is set. Any
    ''' other type checks the respondent list: a non-empty list returns True and switches spanStyle
    ''' to inline, while Nothing or an empty list hides it.
    ''' </summary>
    Protected Function CheckedBox(ByVal type As String) As Boolean
        If type = "PM" Then
            Return CurrentNotification.ProjectMembers
        ElseIf type = "AU" Then
            Return CurrentNotification.AssignedUsers
        ElseIf type = "U" Then
            Return Not (CurrentNotification.AssignedUsers Or CurrentNotification.ProjectMembers)
        Else
            If CurrentNotification.Respondents Is Nothing Then
                spanStyle = "DISPLAY: none"
                Return False
            Else
                If CurrentNotification.Respondents.Count < 1 Then
                    spanStyle = "DISPLAY: none"
                    Return False
                Else
                    If CurrentNotification.Respondents.Count > 0 Then
                        spanStyle = "DISPLAY: inline"
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    Private _listAllUsers As UserCollection = Nothing
    Public ReadOnly Property ListAllUsers() As UserCollection
        Get
            ' Only enabled users are kept, so a user ID that is disabled or unknown is not found
            ' here when respondents are added.
            If _listAllUsers Is Nothing Then
                _listAllUsers = New UserCollection()
                Dim allUsers As UserCollection = CType(UserService.Mapper.GetList(), UserCollection)
                For Each item As User In allUsers
                    If item.Enabled Then _listAllUsers.Add(item)
                Next
            End If
            Return _listAllUsers
        End Get
    End Property
    Private _listAditionalUsers As UserCollection = Nothing
    Public Property ListAditionalUsers() As UserCollection
        Get
            ' Defaults to the notification's own Respondents, which may be Nothing;
            ' BindAdditionalUsers checks for that before binding.
            If _listAditionalUsers Is Nothing Then _listAditionalUsers = CurrentNotification.Respondents
            Return _listAditionalUsers
        End Get
        Set(ByVal Value As UserCollection)
            _listAditionalUsers = Value
        End Set
    End Property
    Private Sub BindAllUsers()
        If listBoxBrowseUsers IsNot Nothing Then
            listBoxBrowseUsers.DataBind()
        End If
    End Sub
    Private Sub BindAdditionalUsers()
        ' And evaluates both sides, so the ListAditionalUsers getter, and through it
        ' CurrentNotification, runs even when the list box is Nothing.
        If Not (listBoxAddedUsers Is Nothing) And Not (ListAditionalUsers Is Nothing) Then
            listBoxAddedUsers.DataBind()
        End If
    End Sub

    Private _allActions As ActionCollection = Nothing
    Protected ReadOnly Property AllActions() As ActionCollection
        Get
            If _allActions Is Nothing Then
                _allActions = NotificationService.Instance.GetAllActions
            End If
            Return _allActions
        End Get
    End Property
    ''' <summary>
    ''' A field initializer runs while the page object is built, before Init, so AllActions is
    ''' fetched for every request, postbacks included.
    ''' </summary>
    Protected ReadOnly taskTypes As ArrayList = BindTaskTypes()
    Private Function BindTaskTypes() As ArrayList
        Dim taskTypes As New ArrayList
        ' Collects distinct targets in order of first appearance; actions (Message,A),
        ' (Message,B), (Attachment,A) give [Message, Attachment].
        For Each actionItem As BusinessLogic.Entities.Action In AllActions
            If Not taskTypes.Contains(actionItem.Target) Then
                taskTypes.Add(actionItem.Target)
            End If
        Next
        Return taskTypes
    End Function
    Protected _taskAction As ActionCollection = Nothing
    Protected Property TaskAction() As ActionCollection
        Get
            If _taskAction Is Nothing Then
                ' A new notification (ID 0) has no stored actions, so it starts with the generated
                ' default set; an existing one shows its saved actions.
                If CurrentNotification.NotificationID = 0 Then
                    _taskAction = BindTaskActions()
                Else
                    _taskAction = CurrentNotification.Actions
                End If
            End If
            Return _taskAction
        End Get
        Set(ByVal Value As ActionCollection)
            _taskAction = Value
        End Set
    End Property

    Protected Function BindTaskActions() As ActionCollection

        ' Side effect: the reset button is hidden whenever defaults are generated, which happens
        ' only for a new notification.
        buttonReset.Visible = False
        Dim allOperations As Array
        Dim newListActions As New ActionCollection
        allOperations = [Enum].GetValues(GetType(Operation))
        ' Builds target × operation pairs, target-major, skipping the operation named "Delete"; 2
        ' targets and an enum of 5 values including Delete yield 8 actions.
        For i As Integer = 0 To taskTypes.Count - 1
            For Each operationValue As Object In allOperations
                If CType(operationValue, Operation).ToString() <> "Delete" Then
                    newListActions.Add(New BusinessLogic.Entities.Action(Convert.ToString(taskTypes(i)), CType(operationValue, Operation)))
                End If
            Next
        Next
        Return newListActions
    End Function
    ''' <summary>
    ''' Returns the literal attribute text "disabled=true" or Nothing (no attribute). Message allows
    ''' only the Operation values 0, 4 and 1, and Attachment only 0 and 4. Operations are compared
    ''' by enum name, so the action argument must be the name string.
    ''' </summary>
    Protected Function SetEnable(ByVal taskType As String, ByVal action As String) As String
        If taskType = "Message" Then
            If action <> CType(0, Operation).ToString() And action <> CType(4, Operation).ToString() And action <> CType(1, Operation).ToString() Then Return "disabled=true"
        End If
        If taskType = "Attachment" Then
            If action <> CType(0, Operation).ToString() And action <> CType(4, Operation).ToString() Then Return "disabled=true"
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Repeats SetEnable's limits so a disabled box is never checked. Otherwise the box is checked
    ''' when TaskAction holds an action with the same target and operation name.
    ''' </summary>
    Protected Function SetChecked(ByVal taskType As String, ByVal action As String) As Boolean
        If taskType = "Message" Then
            If action <> CType(0, Operation).ToString() And action <> CType(4, Operation).ToString() And action <> CType(1, Operation).ToString() Then Return False
        End If
        If taskType = "Attachment" Then
            If action <> CType(0, Operation).ToString() And action <> CType(4, Operation).ToString() Then Return False
        End If

        Dim taskActionItem As BusinessLogic.Entities.Action
        For Each taskActionItem In Me.TaskAction
            If (taskActionItem.Target = taskType And taskActionItem.Operation.ToString() = action) Then Return True
        Next
        Return False
    End Function
    Protected Function SetRowColor(ByVal action As String) As String
        ' The comparison ignores case, so "Request" or "MESSAGE" both give "e1edfb".
        If action.ToLower() = "task" Or action.ToLower() = "request" Or action.ToLower() = "message" Then
            Return "e1edfb"
        Else
            Return "ffffff"
        End If
    End Function
    Private Sub ResetOptions()
        repeaterTask.DataBind()
    End Sub
    Private Sub BindOptions()
        ' Binds the placeholder, then the added-users list, then the action grid. The grid is
        ' bound after the title and options, so its SetChecked calls read the loaded TaskAction.
        placeHolder4Bind.DataBind()
        BindAdditionalUsers()
        repeaterTask.DataBind()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Controls are filled only on the first GET. On postback they keep view state, and saving
        ' reads raw Request fields instead of these controls.
        If Not IsPostBack Then

            BindAllUsers()
            textBoxTitle.Text = CurrentNotification.Title
            BindOptions()
            checkBoxDisable.Checked = Not CurrentNotification.Enabled
        End If
    End Sub
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonCancel_1.Click, buttonCancel_2.Click
        GoBack()
    End Sub


    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles buttonSave_1.Click, buttonSave_2.Click
        ' GoBack runs only when DoSave reports success, so a failed title validation keeps the
        ' user on the page.
        If DoSave() Then GoBack()
    End Sub

    Private Function DoSave() As Boolean
        Try
            ' Only the title validator is run explicitly here; SetTitle then ignores a title that
            ' is blank after trimming.
            requiredFiledValidatorTitle.Validate()
            If requiredFiledValidatorTitle.IsValid Then
                SetTitle()
            Else
                Return False
            End If
            ' Steps run in this order, and then NotificationID 0 chooses AddNewNotification over
            ' UpdateNotification.
            SetRespondentsType()
            SetAdditionalRespondents()
            SetActions()
            CurrentNotification.Enabled = Not checkBoxDisable.Checked
            If CurrentNotification.NotificationID = 0 Then
                NotificationService.Instance.AddNewNotification(CurrentNotification)
            Else
                NotificationService.Instance.UpdateNotification(CurrentNotification)
            End If
            Return True
        Catch ex As Exception
            ' Rethrowing without handling lets the exception reach ButtonSave_Click, so GoBack is
            ' skipped.
            Throw
        End Try
    End Function
    Protected Sub SetRespondentsType()
        CurrentNotification.ProjectMembers = False
        CurrentNotification.AssignedUsers = False
        ' Any value other than PM or AU, including a missing field, leaves both flags False, which
        ' CheckedBox reports as "U".
        Dim respType As String = Request("radio")
        If respType = "PM" Then CurrentNotification.ProjectMembers = True
        If respType = "AU" Then CurrentNotification.AssignedUsers = True
    End Sub

    ''' <summary>
    ''' Each space-separated token in the added/removed fields has the form "a-b". b becomes the
    ''' hashtable key and "add-a" or "rem-a" becomes the entry, so the first token for a key wins
    ''' and added tokens beat removed ones. For example, added "5-0 7-1" gives {0:"add-5",
    ''' 1:"add-7"}, and the loop then adds users 5 and 7 if they are absent.
    ''' </summary>
    Protected Sub SetAdditionalRespondents()
        Dim ManageUsersStatus As String = Request("checkBoxManageUsers")
        Dim AddedUsers As String = Request("inputAddedUsers")
        Dim RemovedUsers As String = Request("inputRemovedUsers")
        Dim respondentsList As New Hashtable
        Dim respondentsID As New ArrayList()

        If Not ManageUsersStatus Is Nothing Then
            ' And binds tighter than OrElse, so this returns only when both fields are Nothing or
            ' both are empty.
            If AddedUsers Is Nothing And RemovedUsers Is Nothing OrElse AddedUsers = "" And RemovedUsers = "" Then
                Return
            End If
            If Not AddedUsers Is Nothing Then
                Dim arrUsersToAdd() As String = AddedUsers.Split(" "c)
                Dim i, nID, respID As Integer
                Dim arrUserToAdd As String()
                Dim entryUserToAdd As String
                For i = 0 To arrUsersToAdd.Length - 1
                    If Not arrUsersToAdd(i) = "" Then
                        arrUserToAdd = arrUsersToAdd(i).Trim().Split("-"c)
                        ' A token without "-" or with non-numeric parts throws here, and the
                        ' exception propagates out through DoSave.
                        nID = CInt(arrUserToAdd(0))
                        respID = CInt(arrUserToAdd(1))
                        entryUserToAdd = "add-" + CType(nID, String)
                        If Not respondentsList.ContainsKey(respID) Then
                            respondentsList.Add(respID, entryUserToAdd)
                        End If
                    End If
                Next
            End If
            If Not RemovedUsers Is Nothing Then
                Dim arrUsersToRem() As String = RemovedUsers.Split(" "c)
                Dim i, nID, respID As Integer
                Dim arrUserToRem As String()
                Dim entryUserToRem As String
                For i = 0 To arrUsersToRem.Length - 1
                    If Not arrUsersToRem(i) = "" Then
                        arrUserToRem = arrUsersToRem(i).Trim().Split("-"c)
                        nID = CType(arrUserToRem(0), Integer)
                        respID = CType(arrUserToRem(1), Integer)
                        entryUserToRem = "rem-" + CType(nID, String)
                        If Not respondentsList.ContainsKey(respID) Then
                            respondentsList.Add(respID, entryUserToRem)
                        End If
                    End If
                Next

            End If

            Dim u As Integer
            Dim UserID As Integer
            Dim entryValue As String
            Dim arrInstructions() As String
            Dim operationType As String
            ' Only entries whose key lies between 0 and Count-1 are applied; the user ID comes
            ' from the entry text, not from the key.
            For u = 0 To respondentsList.Count - 1
                If respondentsList.ContainsKey(u) Then
                    entryValue = CType(respondentsList(u), String)
                    arrInstructions = entryValue.Split("-"c)
                    operationType = arrInstructions(0)
                    UserID = CInt(arrInstructions(1))
                    If operationType = "add" Then
                        If CurrentNotification.Respondents.FindByID(UserID) Is Nothing Then
                            CurrentNotification.Respondents.Add(CType(ListAllUsers.FindByID(UserID), User))
                        End If
                    Else
                        If Not CurrentNotification.Respondents.FindByID(UserID) Is Nothing Then
                            CurrentNotification.Respondents.Remove(CType(CurrentNotification.Respondents.FindByID(UserID), User))
                        End If
                    End If
                End If
            Next
        Else
            ' The checkbox is absent from the post when unchecked, and then every respondent is
            ' removed.
            CurrentNotification.Respondents.Clear()
        End If
    End Sub

    Private Sub SetActions()
        Dim listActions As New ActionCollection()

        Try
            For Each actionItem As BusinessLogic.Entities.Action In AllActions
                ' A checkbox counts as ticked when a field named "checkBox" + operation name +
                ' target was posted. Only actions that exist in AllActions can be selected.
                If Not Request("checkBox" + actionItem.Operation.ToString() + actionItem.Target) Is Nothing Then
                    listActions.Add(actionItem)
                End If
            Next
            ' The selection replaces TaskAction's contents and is then assigned to the
            ' notification. Any exception in this block is swallowed, leaving whatever was reached
            ' so far.
            TaskAction.Clear()
            TaskAction.AddRange(listActions)
            CurrentNotification.Actions = TaskAction
        Catch ex As Exception

        End Try
    End Sub
    Private Sub SetTitle()
        ' A blank or whitespace-only title leaves the notification's existing title unchanged.
        If textBoxTitle.Text.Trim() <> "" Then
            CurrentNotification.Title = textBoxTitle.Text.Trim()

        End If
    End Sub
End Class
