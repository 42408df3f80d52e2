' Shows which named permissions a PermissionSet grants as a grid of checkboxes, for a role, a user
' or a project member. The host sets PermissionMode and ControlMode and then calls
' BindPermissionSet, which queries GetPermission by name and checks boxes so that broader rights
' imply narrower ones: view-all implies view-own, and add implies view-own. Page_Load attaches a
' client-side onclick call to each permission checkbox on every request. Page_PreRender disables
' every checkbox when the control is in Viewer mode. Both mode properties are kept only in private
' fields, so they must be set again on each request before binding.
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PermissionEditor
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Each checkbox here stands for one named permission read in BindPermissionSet. Projects,
    ''' tasks, bugs and requests each have Own/All variants of view, edit and delete plus an add
    ''' box, while time entries have only view own, view all and add.
    ''' </summary>
    Protected WithEvents chbUsers As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbCanAssign As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbProjRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbResRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbReqRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbBugRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbSummRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbCustRep As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteOwnReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteOwnBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteOwnTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteOwnProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteAllReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteAllBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteAllTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbDeleteAllProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbAddTEs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbAddReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbAddBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbAddTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbAddProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditOwnReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditOwnBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditOwnTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditOwnProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditAllReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditAllBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditAllTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbEditAllProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewOwnTEs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewOwnReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewOwnBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewOwnTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewOwnProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewAllTEs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewAllReqs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewAllBugs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewAllTasks As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chbViewAllProjs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblRoleName As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Public constants"
    ''' <summary>
    ''' Chooses which rules BindPermissionSet applies. Role and User read the project permissions
    ''' from the set, while ProjectMember clears every project box and locks user management off. No
    ''' member has the value 0, which is what the backing field holds until the property is
    ''' assigned.
    ''' </summary>
    Public Enum PermissionModeEnum As Integer
        Role = 1
        User = 2
        ProjectMember = 3
    End Enum

    ''' <summary>
    ''' Editor leaves checkboxes as bound, while Viewer makes Page_PreRender disable every checkbox.
    ''' Editor is 0, so it is also the state before ControlMode is assigned.
    ''' </summary>
    Public Enum ControlModeEnum As Integer
        Editor = 0
        Viewer = 1
    End Enum
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' If this stays at 0, BindPermissionSet matches neither the User/Role branch nor the
    ''' ProjectMember branch, so the project view, edit and delete boxes are neither read from the
    ''' set nor cleared.
    ''' </summary>
    Private _currentPermMode As PermissionModeEnum
    Private _currentControlMode As ControlModeEnum
    Private editedProject As Project
    ''' <summary>
    ''' BindPermissionSet takes a parameter with this same name, which hides this field inside that
    ''' method.
    ''' </summary>
    Private editedSecurity As ZalteRex.PermissionSystem.PermissionSet
    ''' <summary>
    ''' Created with New when the control is constructed. BindPermissionSet reads its UserName and
    ''' RoleID to detect the administrator case.
    ''' </summary>
    Private editedUser As New User
    Private r As New Role
#End Region

#Region "Public properties"
    ''' <summary>
    ''' Must be assigned before BindPermissionSet runs, because the binding branches on it; the
    ''' value lasts only for the current request.
    ''' </summary>
    Public Property PermissionMode() As PermissionModeEnum
        Get
            Return _currentPermMode
        End Get
        Set(ByVal Value As PermissionModeEnum)
            _currentPermMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only in Page_PreRender, so it may be set at any point before rendering, including after
    ''' BindPermissionSet has run.
    ''' </summary>
    Public Property ControlMode() As ControlModeEnum
        Get
            Return _currentControlMode
        End Get
        Set(ByVal Value As ControlModeEnum)
            _currentControlMode = Value
        End Set
    End Property
#End Region

#Region "Page Events"

    ''' <summary>
    ''' Runs on every request, postbacks included, and gives each permission checkbox except
    ''' chbUsers an onclick call to a client-side function. Each call passes the checkbox's server
    ''' ID as a string; checkOthers_PE also receives an area name of Bugs, Reqs or Tasks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ' correct permission checks
        chbViewAllBugs.Attributes.Add("onclick", "checkOthers_PE('chbViewAllBugs', 'Bugs')")
        ' Every project box, Add included, calls checkProjects_PE, and every time-entry box calls
        ' checkTEs_PE.
        chbViewAllProjs.Attributes.Add("onclick", "checkProjects_PE('chbViewAllProjs')")
        chbViewAllReqs.Attributes.Add("onclick", "checkOthers_PE('chbViewAllReqs', 'Reqs')")
        chbViewAllTasks.Attributes.Add("onclick", "checkOthers_PE('chbViewAllTasks', 'Tasks')")
        chbViewAllTEs.Attributes.Add("onclick", "checkTEs_PE('chbViewAllTEs')")
        chbViewOwnBugs.Attributes.Add("onclick", "checkOthers_PE('chbViewOwnBugs', 'Bugs')")
        chbViewOwnProjs.Attributes.Add("onclick", "checkProjects_PE('chbViewOwnProjs')")
        chbViewOwnReqs.Attributes.Add("onclick", "checkOthers_PE('chbViewOwnReqs', 'Reqs')")
        chbViewOwnTasks.Attributes.Add("onclick", "checkOthers_PE('chbViewOwnTasks', 'Tasks')")
        chbViewOwnTEs.Attributes.Add("onclick", "checkTEs_PE('chbViewOwnTEs')")
        chbEditAllBugs.Attributes.Add("onclick", "checkOthers_PE('chbEditAllBugs', 'Bugs')")
        chbEditAllProjs.Attributes.Add("onclick", "checkProjects_PE('chbEditAllProjs')")
        chbEditAllReqs.Attributes.Add("onclick", "checkOthers_PE('chbEditAllReqs', 'Reqs')")
        chbEditAllTasks.Attributes.Add("onclick", "checkOthers_PE('chbEditAllTasks', 'Tasks')")
        chbEditOwnBugs.Attributes.Add("onclick", "checkOthers_PE('chbEditOwnBugs', 'Bugs')")
        chbEditOwnProjs.Attributes.Add("onclick", "checkProjects_PE('chbEditOwnProjs')")
        chbEditOwnReqs.Attributes.Add("onclick", "checkOthers_PE('chbEditOwnReqs', 'Reqs')")
        chbEditOwnTasks.Attributes.Add("onclick", "checkOthers_PE('chbEditOwnTasks', 'Tasks')")
        chbDeleteAllBugs.Attributes.Add("onclick", "checkOthers_PE('chbDeleteAllBugs', 'Bugs')")
        chbDeleteAllProjs.Attributes.Add("onclick", "checkProjects_PE('chbDeleteAllProjs')")
        chbDeleteAllReqs.Attributes.Add("onclick", "checkOthers_PE('chbDeleteAllReqs', 'Reqs')")
        chbDeleteAllTasks.Attributes.Add("onclick", "checkOthers_PE('chbDeleteAllTasks', 'Tasks')")
        chbDeleteOwnBugs.Attributes.Add("onclick", "checkOthers_PE('chbDeleteOwnBugs', 'Bugs')")
        chbDeleteOwnProjs.Attributes.Add("onclick", "checkProjects_PE('chbDeleteOwnProjs')")
        chbDeleteOwnReqs.Attributes.Add("onclick", "checkOthers_PE('chbDeleteOwnReqs', 'Reqs')")
        chbDeleteOwnTasks.Attributes.Add("onclick", "checkOthers_PE('chbDeleteOwnTasks', 'Tasks')")

        ' The report boxes and the assign box share checkOwnProject_PE, which receives only the
        ' box ID.
        chbCustRep.Attributes.Add("onclick", "checkOwnProject_PE('chbCustRep')")
        chbProjRep.Attributes.Add("onclick", "checkOwnProject_PE('chbProjRep')")
        chbReqRep.Attributes.Add("onclick", "checkOwnProject_PE('chbReqRep')")
        chbResRep.Attributes.Add("onclick", "checkOwnProject_PE('chbResRep')")
        chbSummRep.Attributes.Add("onclick", "checkOwnProject_PE('chbSummRep')")
        chbBugRep.Attributes.Add("onclick", "checkOwnProject_PE('chbBugRep')")
        chbCanAssign.Attributes.Add("onclick", "checkOwnProject_PE('chbCanAssign')")
        chbAddProjs.Attributes.Add("onclick", "checkProjects_PE('chbAddProjs')")
        chbAddBugs.Attributes.Add("onclick", "checkOthers_PE('chbAddBugs', 'Bugs')")
        chbAddReqs.Attributes.Add("onclick", "checkOthers_PE('chbAddReqs', 'Reqs')")
        chbAddTasks.Attributes.Add("onclick", "checkOthers_PE('chbAddTasks', 'Tasks')")
        chbAddTEs.Attributes.Add("onclick", "checkTEs_PE('chbAddTEs')")
    End Sub

#End Region

#Region "Bind PermissionSet"
    ''' <summary>
    ''' Sets every box from GetPermission calls by permission name, in a fixed order of sections:
    ''' user management, projects, tasks, bugs, requests, time entries, add rights, reports and
    ''' assign, then the project-member override. A later section may check a box that an earlier
    ''' one cleared, so the order matters. The parameter hides the field of the same name, so the
    ''' field is neither read nor changed here.
    ''' </summary>
    Public Sub BindPermissionSet(ByVal editedSecurity As PermissionSet)
        ' If the set is Nothing, no checkbox changes and every box keeps whatever state it already
        ' had.
        If Not editedUser Is Nothing And Not editedSecurity Is Nothing Then
            ' A user named Administrator with role ID 1 shows user management checked and locked
            ' whatever the set says. ProjectMember mode below still unchecks it.
            If editedUser.UserName = "Administrator" And editedUser.RoleID = 1 Then
                chbUsers.Checked = True
                chbUsers.Enabled = False
            Else
                ' Enabled is reset explicitly, so a box locked by an earlier binding on the same
                ' instance is unlocked for ordinary users and roles.
                chbUsers.Enabled = True
                ' For everyone but the administrator case, the box simply mirrors ManageUsers.
                If editedSecurity.GetPermission("ManageUsers") Then chbUsers.Checked = True Else chbUsers.Checked = False
            End If
            ' In ProjectMember mode the box is forced unchecked and locked, overriding both
            ' branches above, including the administrator case.
            If Me.PermissionMode = PermissionModeEnum.ProjectMember Then
                chbUsers.Checked = False
                chbUsers.Enabled = False
            End If

            ' Project permissions are read only in User and Role modes. Project members skip this
            ' block and have every project box cleared in the last section.
            If PermissionMode = PermissionModeEnum.User Or PermissionMode = PermissionModeEnum.Role Then
                ' Rights form a chain: Edit is read only when some View right is held, and Delete
                ' only when the matching Edit is held. For example, ViewAllProjects true,
                ' EditAllProjects false, EditOwnProjects true and DeleteOwnProjects false give
                ' View All, View Own and Edit Own checked, with Edit All, Delete All and Delete
                ' Own cleared.
                If editedSecurity.GetPermission("ViewAllProjects") Then
                    chbViewAllProjs.Checked = True
                    ' A View All right always checks View Own as well, so the boxes never show All
                    ' without Own.
                    chbViewOwnProjs.Checked = True
                    If editedSecurity.GetPermission("EditAllProjects") Then
                        chbEditAllProjs.Checked = True
                        chbEditOwnProjs.Checked = True
                        ' DeleteAllProjects is consulted only under EditAllProjects, so a stored
                        ' DeleteAllProjects without EditAllProjects shows as cleared.
                        If editedSecurity.GetPermission("DeleteAllProjects") Then
                            chbDeleteAllProjs.Checked = True
                            chbDeleteOwnProjs.Checked = True
                        Else
                            chbDeleteAllProjs.Checked = False
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        End If
                    Else
                        chbEditAllProjs.Checked = False
                        chbDeleteAllProjs.Checked = False
                        If editedSecurity.GetPermission("EditOwnProjects") Then
                            chbEditOwnProjs.Checked = True
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        Else
                            chbEditOwnProjs.Checked = False
                            chbDeleteOwnProjs.Checked = False
                        End If
                    End If
                Else
                    chbViewAllProjs.Checked = False
                    chbEditAllProjs.Checked = False
                    chbDeleteAllProjs.Checked = False
                    ' Without ViewAllProjects, all three All boxes are cleared first and the Own
                    ' chain decides the rest.
                    If editedSecurity.GetPermission("ViewOwnProjects") Then
                        chbViewOwnProjs.Checked = True
                        If editedSecurity.GetPermission("EditOwnProjects") Then
                            chbEditOwnProjs.Checked = True
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        Else
                            chbEditOwnProjs.Checked = False
                            chbDeleteOwnProjs.Checked = False
                        End If
                    Else
                        ' With neither project view right, every permission box except user
                        ' management is cleared and the method returns at once. The task, bug,
                        ' request, time-entry, add, report and assign sections then never run, so
                        ' a role holding AddTasks but no project view right shows AddTasks
                        ' unchecked.
                        chbViewAllBugs.Checked = False
                        chbViewAllProjs.Checked = False
                        chbViewAllReqs.Checked = False
                        chbViewAllTasks.Checked = False
                        chbViewAllTEs.Checked = False
                        chbViewOwnBugs.Checked = False
                        chbViewOwnProjs.Checked = False
                        chbViewOwnReqs.Checked = False
                        chbViewOwnTasks.Checked = False
                        chbViewOwnTEs.Checked = False
                        chbEditAllBugs.Checked = False
                        chbEditAllProjs.Checked = False
                        chbEditAllReqs.Checked = False
                        chbEditAllTasks.Checked = False
                        chbEditOwnBugs.Checked = False
                        chbEditOwnProjs.Checked = False
                        chbEditOwnReqs.Checked = False
                        chbEditOwnTasks.Checked = False
                        chbDeleteAllBugs.Checked = False
                        chbDeleteAllProjs.Checked = False
                        chbDeleteAllReqs.Checked = False
                        chbDeleteAllTasks.Checked = False
                        chbDeleteOwnBugs.Checked = False
                        chbDeleteOwnProjs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                        chbDeleteOwnTasks.Checked = False
                        chbCustRep.Checked = False
                        chbProjRep.Checked = False
                        chbReqRep.Checked = False
                        chbResRep.Checked = False
                        chbSummRep.Checked = False
                        chbBugRep.Checked = False
                        chbAddProjs.Checked = False
                        chbAddBugs.Checked = False
                        chbAddReqs.Checked = False
                        chbAddTasks.Checked = False
                        chbAddTEs.Checked = False
                        chbCanAssign.Checked = False
                        Exit Sub
                    End If
                End If
            End If

            ' Tasks follow the same View, Edit and Delete chain as projects. Holding no task view
            ' right only clears the three Own task boxes, and binding carries on.
            If editedSecurity.GetPermission("ViewAllTasks") Then
                chbViewAllTasks.Checked = True
                chbViewOwnTasks.Checked = True
                If editedSecurity.GetPermission("EditAllTasks") Then
                    chbEditAllTasks.Checked = True
                    chbEditOwnTasks.Checked = True
                    If editedSecurity.GetPermission("DeleteAllTasks") Then
                        chbDeleteAllTasks.Checked = True
                        chbDeleteOwnTasks.Checked = True
                    Else
                        chbDeleteAllTasks.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    End If
                Else
                    chbEditAllTasks.Checked = False
                    chbDeleteAllTasks.Checked = False
                    If editedSecurity.GetPermission("EditOwnTasks") Then
                        chbEditOwnTasks.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    Else
                        chbEditOwnTasks.Checked = False
                        chbDeleteOwnTasks.Checked = False
                    End If
                End If
            Else
                chbViewAllTasks.Checked = False
                chbEditAllTasks.Checked = False
                chbDeleteAllTasks.Checked = False
                If editedSecurity.GetPermission("ViewOwnTasks") Then
                    chbViewOwnTasks.Checked = True
                    If editedSecurity.GetPermission("EditOwnTasks") Then
                        chbEditOwnTasks.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    Else
                        chbEditOwnTasks.Checked = False
                        chbDeleteOwnTasks.Checked = False
                    End If
                Else
                    chbViewOwnTasks.Checked = False
                    chbEditOwnTasks.Checked = False
                    chbDeleteOwnTasks.Checked = False
                End If
            End If

            ' Bugs use the same chain, keyed by the permission names ending in Bugs.
            If editedSecurity.GetPermission("ViewAllBugs") Then
                chbViewAllBugs.Checked = True
                chbViewOwnBugs.Checked = True
                If editedSecurity.GetPermission("EditAllBugs") Then
                    chbEditAllBugs.Checked = True
                    chbEditOwnBugs.Checked = True
                    If editedSecurity.GetPermission("DeleteAllBugs") Then
                        chbDeleteAllBugs.Checked = True
                        chbDeleteOwnBugs.Checked = True
                    Else
                        chbDeleteAllBugs.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    End If
                Else
                    chbEditAllBugs.Checked = False
                    chbDeleteAllBugs.Checked = False
                    If editedSecurity.GetPermission("EditOwnBugs") Then
                        chbEditOwnBugs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    Else
                        chbEditOwnBugs.Checked = False
                        chbDeleteOwnBugs.Checked = False
                    End If
                End If
            Else
                chbViewAllBugs.Checked = False
                chbEditAllBugs.Checked = False
                chbDeleteAllBugs.Checked = False
                If editedSecurity.GetPermission("ViewOwnBugs") Then
                    chbViewOwnBugs.Checked = True
                    If editedSecurity.GetPermission("EditOwnBugs") Then
                        chbEditOwnBugs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    Else
                        chbEditOwnBugs.Checked = False
                        chbDeleteOwnBugs.Checked = False
                    End If
                Else
                    chbViewOwnBugs.Checked = False
                    chbEditOwnBugs.Checked = False
                    chbDeleteOwnBugs.Checked = False
                End If
            End If

            ' Requests use the same chain; the permission names end in Requests while the box
            ' names use the Reqs abbreviation.
            If editedSecurity.GetPermission("ViewAllRequests") Then
                chbViewAllReqs.Checked = True
                chbViewOwnReqs.Checked = True
                If editedSecurity.GetPermission("EditAllRequests") Then
                    chbEditAllReqs.Checked = True
                    chbEditOwnReqs.Checked = True
                    If editedSecurity.GetPermission("DeleteAllRequests") Then
                        chbDeleteAllReqs.Checked = True
                        chbDeleteOwnReqs.Checked = True
                    Else
                        chbDeleteAllReqs.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    End If
                Else
                    chbEditAllReqs.Checked = False
                    chbDeleteAllReqs.Checked = False
                    If editedSecurity.GetPermission("EditOwnRequests") Then
                        chbEditOwnReqs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    Else
                        chbEditOwnReqs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                    End If
                End If
            Else
                chbViewAllReqs.Checked = False
                chbEditAllReqs.Checked = False
                chbDeleteAllReqs.Checked = False
                If editedSecurity.GetPermission("ViewOwnRequests") Then
                    chbViewOwnReqs.Checked = True
                    If editedSecurity.GetPermission("EditOwnRequests") Then
                        chbEditOwnReqs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    Else
                        chbEditOwnReqs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                    End If
                Else
                    chbViewOwnReqs.Checked = False
                    chbEditOwnReqs.Checked = False
                    chbDeleteOwnReqs.Checked = False
                End If
            End If

            ' Time entries have only view rights here, and View All implies View Own. View Own may
            ' be checked again by AddTimeEntries below.
            If editedSecurity.GetPermission("ViewAllTimeEntries") Then
                chbViewAllTEs.Checked = True
                chbViewOwnTEs.Checked = True
            Else
                chbViewAllTEs.Checked = False
                If editedSecurity.GetPermission("ViewOwnTimeEntries") Then
                    chbViewOwnTEs.Checked = True
                Else
                    chbViewOwnTEs.Checked = False
                End If
            End If


            ' Each Add right also checks the matching View Own box. This runs after the view
            ' sections, so it wins: AddTasks true with both task view rights false ends with View
            ' Own Tasks checked, while View All and the task edit and delete boxes stay cleared.
            If editedSecurity.GetPermission("AddProjects") Then
                chbAddProjs.Checked = True
                ' In ProjectMember mode this box is checked here and then cleared again by the
                ' final section, which therefore has to stay last.
                chbViewOwnProjs.Checked = True
            Else
                chbAddProjs.Checked = False
            End If

            If editedSecurity.GetPermission("AddTasks") Then
                chbAddTasks.Checked = True
                chbViewOwnTasks.Checked = True
            Else
                chbAddTasks.Checked = False
            End If

            If editedSecurity.GetPermission("AddBugs") Then
                chbAddBugs.Checked = True
                chbViewOwnBugs.Checked = True
            Else
                chbAddBugs.Checked = False
            End If

            If editedSecurity.GetPermission("AddRequests") Then
                chbAddReqs.Checked = True
                chbViewOwnReqs.Checked = True
            Else
                chbAddReqs.Checked = False
            End If

            If editedSecurity.GetPermission("AddTimeEntries") Then
                chbAddTEs.Checked = True
                chbViewOwnTEs.Checked = True
            Else
                chbAddTEs.Checked = False
            End If

            ' Report and assign rights map one to one onto their boxes, with no implied rights.
            If editedSecurity.GetPermission("ShowCustomerReport") Then chbCustRep.Checked = True Else chbCustRep.Checked = False
            If editedSecurity.GetPermission("ShowSummaryReport") Then chbSummRep.Checked = True Else chbSummRep.Checked = False
            If editedSecurity.GetPermission("ShowBugReport") Then chbBugRep.Checked = True Else chbBugRep.Checked = False
            If editedSecurity.GetPermission("ShowRequestReport") Then chbReqRep.Checked = True Else chbReqRep.Checked = False
            If editedSecurity.GetPermission("ShowResourceReport") Then chbResRep.Checked = True Else chbResRep.Checked = False
            If editedSecurity.GetPermission("ShowProjectReport") Then chbProjRep.Checked = True Else chbProjRep.Checked = False
            If editedSecurity.GetPermission("Assign") Then chbCanAssign.Checked = True Else chbCanAssign.Checked = False

            ' Project members never show project rights: every project box, including any checked
            ' by AddProjects above, is cleared after all other sections. Their task, bug, request,
            ' time-entry, report and assign boxes are still bound from the set.
            If PermissionMode = PermissionModeEnum.ProjectMember Then
                chbViewAllProjs.Checked = False
                chbViewOwnProjs.Checked = False
                chbEditAllProjs.Checked = False
                chbEditOwnProjs.Checked = False
                chbDeleteAllProjs.Checked = False
                chbDeleteOwnProjs.Checked = False
                chbAddProjs.Checked = False
            End If

        End If
    End Sub

#End Region

    ' disable all checkboxes
    Private Sub DisableCheckBoxes(ByVal startControl As Control)
        ' Walks the control tree depth-first from startControl and disables each control whose
        ' runtime type is exactly CheckBox. Because the test matches the type exactly, subclasses
        ' such as RadioButton, which derives from CheckBox, stay enabled.
        Dim cContrl As Control
        For Each cContrl In startControl.Controls
            If cContrl.GetType.Equals(GetType(CheckBox)) Then DirectCast(cContrl, CheckBox).Enabled = False
            ' The recursion reaches checkboxes nested inside panels, tables or other containers at
            ' any depth, and stops at controls with no children.
            If cContrl.Controls.Count > 0 Then Me.DisableCheckBoxes(cContrl)
        Next
    End Sub

    ' event for certain control mode
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Done in PreRender rather than Load, so it comes after any BindPermissionSet call made
        ' during load or postback events, which can re-enable chbUsers. In Viewer mode every
        ' checkbox therefore renders disabled.
        If Me.ControlMode = ControlModeEnum.Viewer Then
            DisableCheckBoxes(Me)
        End If
    End Sub
End Class
