' Code-behind for a role card page that adds a new role or edits an existing one, depending on
' PageMode. On each load it sets up the base card with the role mapper and wires the previous/next
' links. On the first load it binds the form: in Edit mode it reads the role row into the typed
' RoleSchema dataset. Validation then checks that the description is filled in and that the name
' is unique. Save copies the form fields onto the Role and leaves persistence to the base class.
' Delete is enabled only when the service reports that the role can be removed.
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.DataFacade
Imports ZalteRex.Web.Security
Imports Solvetix.Core

Partial Public Class RoleDetails
    Inherits ObjectCardPage

    Private designerPlaceholderDeclaration As System.Object

    Private _currentRole As New Role
    Public ReadOnly Property CurrentRole() As Role
        Get
            ' IIf returns an Object, so the result is converted to Role. Edit mode yields the base
            ' class's loaded entity. Add mode yields the Role created with this page instance.
            Return IIf(PageMode = ObjectCardPageMode.Edit, entity, _currentRole)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.entryRec = New ZalteRex.Common.RoleSchema
        CType(Me.entryRec, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.entryRec.DataSetName = "RoleSchema"
        Me.entryRec.Locale = New System.Globalization.CultureInfo("en-US")
        CType(Me.entryRec, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Protected WithEvents topButtons As ObjectCardMenu '{Delete}
    Protected WithEvents bottomButtons As ObjectCardMenu '{Cancel}
    Private Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Must run before the iterator setup and before Bind, which rely on the base card being
        ' created with the role mapper.
        Create(ZalteRex.BusinessLogic.Operations.RoleService.Mapper)
        Me.InitObjectCardIterator(IteratedPage.PageTypeEnum.Role, _
            New HyperLink() {topButtons.PrevHL, bottomButtons.PrevHL}, _
            New HyperLink() {topButtons.NextHL, bottomButtons.NextHL})

        If Not Me.IsPostBack Then
            Bind()
            ' DataBind runs only for an existing role on first load, after Bind has merged its row
            ' into entryRec. On postbacks the controls keep their posted values instead.
            If PageMode = ObjectCardPageMode.Edit Then DataBind()
        End If
        Dim validator As New RangeValidator()

        ' If the user dismisses the confirm box, the handler returns false and the delete postback
        ' is cancelled.
        topButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('" + Common.Configuration.ResourceProvider.GetResourceString("msgRemoveRole") + "');")
        bottomButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('" + Common.Configuration.ResourceProvider.GetResourceString("msgRemoveRole") + "');")

    End Sub
    Public Overrides Sub Bind()
        MyBase.Bind()
        If PageMode = ObjectCardPageMode.Edit Then
            ' The ? placeholder is filled from the second array, so objectId is passed as a
            ' parameter rather than spliced into the SQL text.
            Dim ds As DataSet = StorageProxy.Storage.ExecuteCommand("TextCommand", _
            New Object() {"SELECT * FROM TT_Roles WHERE RoleID = ?", New Object() {objectId}})
            ' DataSet.Merge matches tables by name. Renaming the table lets the row land in the
            ' schema's TT_Roles table instead of being added as a separate table.
            ds.Tables(0).TableName = "TT_Roles"
            entryRec.Merge(ds)
            Me.objectCard = entryRec
        End If
        bindRoles()
        trCantRemoveBuiltin.Visible = False
        trCantRemoveHasUsers.Visible = False
        trNewRoleInfo.Visible = False

        If PageMode = ObjectCardPageMode.Add Then
            trNewRoleInfo.Visible = True
            trCopyPerm.Visible = True
            ddlCopyPerm.Attributes.Add("onchange", "onChangeRole()")
        ElseIf PageMode = ObjectCardPageMode.Edit Then
            Dim removalAbility As RoleService.RoleRemovalAbilityEnum = RoleService.CheckRoleRemovalAbility(objectId)

            ' Delete stays enabled only when the removal check returns zero.
            topButtons.ButtonEnabled(ObjectCardMenu.ButtonType.Delete) = (removalAbility = 0)
            bottomButtons.ButtonEnabled(ObjectCardMenu.ButtonType.Delete) = (removalAbility = 0)

            If removalAbility = RoleService.RoleRemovalAbilityEnum.RoleHasUsers Then
                trCantRemoveHasUsers.Visible = True
            End If

            If removalAbility = RoleService.RoleRemovalAbilityEnum.RoleIsBuiltin Then
                trCantRemoveBuiltin.Visible = True
            End If

            trCopyPerm.Visible = False
        End If

        ' The info table is shown when at least one of its rows is visible. In Add mode
        ' trNewRoleInfo is visible, so the table is always shown there.
        assigneeTable.Visible = (trCantRemoveBuiltin.Visible Or trCantRemoveHasUsers.Visible Or trNewRoleInfo.Visible)
    End Sub

    Private Sub bindRoles()
        ' The dropdown lists the roles returned for the current user. Its values are RoleIDs,
        ' which SaveObject uses to choose the role whose permissions are copied.
        ddlCopyPerm.DataSource = RoleService.RequestList(Me.CurrentUser)
        ddlCopyPerm.DataTextField = "Name"
        ddlCopyPerm.DataValueField = "RoleID"
        ddlCopyPerm.DataBind()
    End Sub

    Private Sub customValidator_Description_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles customValidator_Description.ServerValidate
        ' Only an empty string fails this check; a description made only of spaces passes.
        args.IsValid = (description.Text <> "")
    End Sub

    Private Sub buttons_ButtonClicked(ByVal sender As Object, ByVal e As ObjectCardMenu.ButtonClickedEventArgs) Handles topButtons.ButtonClicked, bottomButtons.ButtonClicked
        Select Case e.Button
            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.Apply
                ' Validate runs all of the page's validators, including the name-uniqueness check,
                ' before anything is saved.
                Me.Validate()
                If Not Me.IsValid Then
                    Exit Sub
                End If
                SaveObject()
            Case ObjectCardMenu.ButtonType.Delete
                DeleteObject()
                ' The history entry is built from this role's id, so the deleted card is removed
                ' from the history that GoBack uses.
                RemovePageFromHistory(Me.Page.Request.Url.AbsolutePath, "?id=" & CurrentRole.RoleID)
        End Select
        ' Apply keeps the user on the page. SaveAndClose, Delete and Cancel go back. A failed
        ' validator exits earlier, so the page stays open with the validator message.
        Select Case e.Button
            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.Delete, ObjectCardMenu.ButtonType.Cancel
                GoBack()
        End Select
    End Sub

    Protected Overrides Sub SaveObject()
        Dim r As Role = CurrentRole
        Select Case PageMode
            Case ObjectCardPageMode.Add
                ' The new role is assigned to _entity before the base save runs.
                _entity = CurrentRole
                r.RoleID = 0
                ' A new role starts with the permission XML of the role selected in ddlCopyPerm,
                ' found by its RoleID.
                r.PermissionXML = CType(DirectCast(RoleService.Mapper, Mapping.MapperBase).Find(ddlCopyPerm.SelectedValue), Role).PermissionXML
            Case ObjectCardPageMode.Edit
                r.RoleID = objectId
        End Select
        r.Name = roleName.Text
        r.Description = description.Text
        ' Decimal.Parse uses the current culture and throws on text it cannot parse, such as an
        ' empty field.
        r.HourlyRate = Decimal.Parse(HourlyRate.Text)
        r = Nothing
        MyBase.SaveObject()

    End Sub

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Select Case PageMode
            Case ObjectCardPageMode.Add
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
            Case ObjectCardPageMode.Edit
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
        End Select

        ' The permission pane is collapsed on the client each time the page loads.
        Me.pageBody.Attributes.Add("onload", "hidePanel('permissionPane')")
    End Sub

    '
    ' Check whether a role with such a name exists
    '
    Private Sub validateRoleName_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles validateRoleName.ServerValidate
        Try
            ' The name is trimmed before the lookup, so "Admin " is checked as "Admin".
            Dim existingRole As Role = RoleService.SafeGetRoleByName(roleName.Text.Trim())
            If Not existingRole Is Nothing Then
                If PageMode = ObjectCardPageMode.Add Then
                    args.IsValid = False
                ElseIf PageMode = ObjectCardPageMode.Edit Then
                    ' When editing, a match is accepted only if it is the role being edited, so
                    ' saving an unchanged name passes.
                    If CurrentRole.RoleID <> existingRole.RoleID Then
                        args.IsValid = False
                    Else
                        args.IsValid = True
                    End If
                End If
            Else
                args.IsValid = True
            End If
        Catch ex As ObjectNotFoundException
            ' If the lookup throws ObjectNotFoundException, the name is treated as free.
            args.IsValid = True
        End Try
    End Sub
End Class
