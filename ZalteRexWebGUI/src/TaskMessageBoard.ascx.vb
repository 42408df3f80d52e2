Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' A user control that lists the messages attached to one parent object, chosen by ParentID and
''' ParentType, in a data grid, and lets users post, edit and delete those messages. The host page
''' must set ParentID, ParentType, ProjectID and CurrentUser before Load, because Page_Load binds
''' the grid from them on the first request. Every grid action reloads the board through
''' GetMessagesData into the shared _msgbrd field before indexing it, so grid row indexes are
''' matched against a freshly loaded collection. In demo configuration, Page_Load disables the input
''' controls recursively.
''' </summary>
Public MustInherit Class MessageBoardControl
    Inherits LocalizedControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private _type As Message.ParentTypeEnum
    Private _prid As Integer

    Public ReadOnly Property PostButton() As SharedControls.MyImageButton
        Get
            Return Me.Post
        End Get
    End Property
    Public Property ParentID() As Integer
        Get
            Return _prid
        End Get
        Set(ByVal Value As Integer)
            _prid = Value
        End Set
    End Property

    Public Property ParentType() As Message.ParentTypeEnum
        Get
            Return _type
        End Get
        Set(ByVal Value As Message.ParentTypeEnum)
            _type = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the most recently loaded board. Edit and delete pick a message from it by grid row
    ''' index, so they depend on the board coming back in the same order it was rendered.
    ''' </summary>
    Private _msgbrd As MessageCollection
    Private _projID As Integer

    Public Property ProjectID() As Integer
        Get
            Return _projID
        End Get
        Set(ByVal Value As Integer)
            _projID = Value
        End Set
    End Property

    Private _curUser As User

    Public Property CurrentUser() As User
        Get
            Return _curUser
        End Get
        Set(ByVal Value As User)
            _curUser = value
        End Set
    End Property

    ''' <summary>
    ''' Page fields are not kept across postbacks, so this must run before any read of _msgbrd in a
    ''' request.
    ''' </summary>
    Private Sub GetMessagesData()
        _msgbrd = MessageService.Mapper.GetBoardMessages(Me.ParentID, Me.ParentType)
    End Sub

    Private Sub BindMessages()
        GetMessagesData()

        dgMessages.DataSource = _msgbrd
        dgMessages.DataBind()
    End Sub
    ''' <summary>
    ''' Walks the control tree depth-first. For buttons, image buttons, hyperlinks and text boxes it
    ''' sets Enabled to the opposite of demo mode, so outside demo mode it enables them. Other
    ''' control types are left unchanged, but their children are still visited.
    ''' </summary>
    Public Sub FixDemoMode(ByRef ct As Control)
        If TypeOf ct Is Button Then
            CType(ct, Button).Enabled = Not Configuration.IsDemo
        ElseIf TypeOf ct Is SharedControls.MyImageButton Then
            CType(ct, SharedControls.MyImageButton).Enabled = Not Configuration.IsDemo
        ElseIf TypeOf ct Is HyperLink Then
            CType(ct, HyperLink).Enabled = Not Configuration.IsDemo
            ' Clearing the URL as well makes a disabled link lead nowhere.
            If Configuration.IsDemo Then CType(ct, HyperLink).NavigateUrl = ""
        ElseIf TypeOf ct Is TextBox Then
            CType(ct, TextBox).Enabled = Not Configuration.IsDemo
        End If

        For Each ctr As Control In ct.Controls
            FixDemoMode(ctr)
        Next
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Configuration.IsDemo Then
            For Each ctr As Control In Me.Controls
                FixDemoMode(ctr)
            Next
        End If
        ' Binding happens only on the first request. On postbacks, each event handler rebinds
        ' after making its change.
        If Not Page.IsPostBack Then BindMessages()
    End Sub

    Private Sub Post_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Post.Click
        Dim oNewMsg As New Message

        ' If the new-message validator fails, nothing is posted and the grid is not rebound.
        Me.msgValid.Validate()

        If Not Me.msgValid.IsValid Then
            Exit Sub
        End If

        With oNewMsg
            .MessageText = Me.NewMessage.Text
            .ParentID = Me.ParentID
            .ParentObjectType = Me.ParentType
            .PostDate = Now
            ' The poster is the signed-in user, while the project comes from the host-set
            ' ProjectID.
            .PostedByID = TTSecurity.GetUserID
            .ProjectID = Me.ProjectID
        End With

        MessageService.PostMessage( _
            CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(TTSecurity.GetUserID), User), _
            oNewMsg)

        Dim t As ZalteRex.BusinessLogic.Entities.Task
        Select Case oNewMsg.ParentObjectType
            Case Message.ParentTypeEnum.Task
                t = TaskService.Mapper.Find(oNewMsg.ParentID)
            Case Else

        End Select

        ' The box is cleared before rebinding so the posted text does not remain in it.
        Me.NewMessage.Text = ""
        BindMessages()
    End Sub

    Private Sub cvDescrTag_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)
        args.IsValid = Not Tools.ValidateTags(args.Value)
    End Sub

    Private Sub dgMessages_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgMessages.ItemCommand
        Select Case e.CommandName
            Case "Edit"
                ' Example: clicking the second row sets EditItemIndex to 1, and the rebind renders
                ' that row with its edit template.
                Me.dgMessages.EditItemIndex = e.Item.ItemIndex
                Me.msgValid.EnableClientScript = False
                BindMessages()

            Case "Cancel"
                Me.dgMessages.EditItemIndex = -1
                BindMessages()

            Case "Update"


                Dim ftValid As RequiredFieldValidator = _
                    CType(e.Item.FindControl("rfvEdMessageText"), RequiredFieldValidator)

                ' Only this row's required-field validator is checked. If it fails, the grid is
                ' rebound with EditItemIndex unchanged, so the row stays in edit mode.
                If ftValid.IsValid Then
                    Dim strFname As String
                    Dim oMsg As Message
                    Dim oOldValueCopy As Message


                    GetMessagesData()
                    oMsg = CType(_msgbrd.Item(e.Item.ItemIndex), Message)

                    ' The clone is taken before the text changes, so UpdateMessage receives both
                    ' the edited message and its prior state.
                    oOldValueCopy = CType(oMsg.Clone(), Message)

                    strFname = CType(e.Item.FindControl("txbEdMessageText"), TextBox).Text

                    oMsg.MessageText = strFname

                    Dim u As User = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(TTSecurity.GetUserID), User)

                    MessageService.UpdateMessage(u, oMsg, oOldValueCopy)

                    Me.dgMessages.EditItemIndex = -1

                    ' The in-memory collection holding the edited message is bound directly,
                    ' without another reload.
                    Me.dgMessages.DataSource = _msgbrd
                    Me.dgMessages.DataBind()
                    Me.msgValid.IsValid = True

                Else
                    BindMessages()
                End If

            Case "Delete"

                Dim oEnt As Entity

                GetMessagesData()

                Dim oMsg As Message = CType(_msgbrd.Item(e.Item.ItemIndex), Message)


                ' For a message whose parent is a task, a delete workflow entry is recorded on
                ' that task and attributed to CurrentUser.UserID. Other parent types get no
                ' workflow entry.
                Select Case oMsg.ParentObjectType
                    Case Message.ParentTypeEnum.Task
                        oEnt = TaskService.Mapper.Find(oMsg.ParentID)
                        WorkflowService.AddWorkflowEntry(oEnt, WorkflowEntry.ActionEnum.Delete, 0, _
                                          RM.GetResourceString("wfl_MessageDelete"), _
                                          Me.CurrentUser.UserID, 0)

                End Select

                ' The deleting user is looked up from the security user ID, not taken from
                ' CurrentUser.
                MessageService.DeleteMessage(CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(TTSecurity.GetUserID), User), oMsg)
                BindMessages()

            Case Else
                BindMessages()
        End Select
    End Sub

    Private Sub dgMessages_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
        Handles dgMessages.ItemDataBound
        ' Header, footer and edit rows are skipped, so only display rows get the delete
        ' confirmation and the visibility rule.
        If e.Item.ItemType <> ListItemType.Item _
            And e.Item.ItemType <> ListItemType.AlternatingItem Then
            Exit Sub
        End If

        Dim dgi As DataGridItem = e.Item
        Dim btn As ImageButton = CType(e.Item.FindControl("btnDelete"), ImageButton)

        Dim oMsg As Message = CType(e.Item.DataItem, Message)

        ' Returning the result of confirm lets a click on Cancel stop the delete postback.
        btn.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("mes6") & "');")

        Dim bCreator As Boolean = (oMsg.PostedByID = TTSecurity.GetUserID)
        Dim oEnt As Entity
        Dim oUser As User = CType(UserService.Mapper.Find(TTSecurity.GetUserID), User)
        Dim objt As PermissionSystem.ObjectTypeEnum = PermissionSystem.ObjectTypeEnum.Project
        oEnt = CType(ProjectService.Mapper.Find(oMsg.ProjectID), Entity)

        ' Cell 1 is shown when the viewer posted the message or holds the Edit right on the
        ' message's project. Because Or evaluates both operands, the permission check runs even
        ' for the creator. Example: if user 7 views a message posted by user 7, the cell is
        ' visible whatever the permission result.
        If bCreator Or PermissionService.DemandObjectRight(oUser, _
                                                           objt, _
                                                           oEnt) = SecurityDemandObjectResultEnum.Edit _
        Then
            CType(e.Item.Cells(1), TableCell).Visible = True
        Else
            CType(e.Item.Cells(1), TableCell).Visible = False
        End If
    End Sub

End Class
