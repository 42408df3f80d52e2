' Runs a two-step web page that imports a project from an uploaded XML file. On the first postback
' the upload is parsed, the first parsed project is kept in session state, and a grid is bound
' with one row per imported user so each can be mapped to a user and a role. On the second
' postback the name and description are cleaned and checked, the name is checked against existing
' projects, and the import runs. The import reads the grid choices and the session project through
' two callbacks, which Page_Load attaches on every request, so Page_Load must run before
' acceptUsers_Click.
Imports System
Imports System.Collections
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports SharedControls
Imports Solvetix.core.Mapping


''' <summary>
''' Imports project description and users from XML file
''' Is able to create new user if it does not exist in db
''' Covering: case 4545
''' </summary>
''' <remarks></remarks>
Public Class ProjectImportFile
	Inherits LocalizedPage


#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents tblCopyCat As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents StatusName As System.Web.UI.WebControls.TextBox
	Protected WithEvents btnAddStat As System.Web.UI.WebControls.Button
	Protected WithEvents dgStatus As System.Web.UI.WebControls.DataGrid
	Protected WithEvents tblStatus As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents revStat As System.Web.UI.WebControls.RegularExpressionValidator
	Protected WithEvents cvStat As System.Web.UI.WebControls.CustomValidator
	Protected WithEvents StatusErrorMessage As System.Web.UI.WebControls.Label
	Protected WithEvents hlProjPermissions As System.Web.UI.WebControls.HyperLink
	Protected WithEvents bodyControl As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
	Protected WithEvents Image12 As System.Web.UI.WebControls.Image
	Protected WithEvents Image11 As System.Web.UI.WebControls.Image
	Protected WithEvents RequiredFieldValidator8 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents Image1 As System.Web.UI.WebControls.Image
	Protected WithEvents Image2 As System.Web.UI.WebControls.Image
	Protected WithEvents cvDescrTag As System.Web.UI.WebControls.CustomValidator
	Protected WithEvents dgProjectUsers As System.Web.UI.WebControls.DataGrid
	Protected WithEvents AttachedXML As System.Web.UI.HtmlControls.HtmlInputFile
	Protected WithEvents lSelFile As System.Web.UI.WebControls.Label
	Protected WithEvents lProjName As System.Web.UI.WebControls.Label
	Protected WithEvents lProjDesc As System.Web.UI.WebControls.Label
	Protected WithEvents tbProjName As System.Web.UI.WebControls.TextBox
	Protected WithEvents tbProjDesc As System.Web.UI.WebControls.TextBox
	Protected WithEvents submitXML As SharedControls.MyImageButton
	Protected WithEvents acceptUsers As SharedControls.MyImageButton
	Protected WithEvents ErrorMessageProjName As System.Web.UI.WebControls.Label
	Protected WithEvents DescRuquired As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents ErrorMessageProjDesc As System.Web.UI.WebControls.Label
	Protected WithEvents ErrorFile As System.Web.UI.WebControls.Label
	Protected WithEvents userMappingTable As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents doDuplicate As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hProjID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents projName As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents tblFullInfo As System.Web.UI.HtmlControls.HtmlTableCell

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()

	End Sub

#End Region

	''' <summary>
	''' A new instance is built for each request, so its callbacks, name and description apply only
	''' to the request that set them.
	''' </summary>
	Private projectImport As New MSProjectImport
	''' <summary>
	''' Reloaded on every request in Page_Load.
	''' </summary>
	Protected epUserList As UserCollection

	''' <summary>
	''' Builds the callback result that the import uses for user mapping. It is keyed by the
	''' imported user's Uid, and each value is a nested table holding the chosen user id, the chosen
	''' role id and that same Uid.
	''' </summary>
	Private Function getSelectedUsers() As Hashtable
		Dim selectedUsers As Hashtable = New Hashtable
		Dim dgItem As DataGridItem

		For Each dgItem In dgProjectUsers.Items
			' CType from the dropdown's string value throws if the selected value is not numeric.
			Dim uid As Integer = CType(CType(dgItem.FindControl("ddlEPUser"), DropDownList).SelectedValue, Integer)
			Dim rid As Integer = CType(CType(dgItem.FindControl("ddlUserRole"), DropDownList).SelectedValue, Integer)
			' Relies on the second grid column showing the imported user's Uid as plain text.
			' Integer.Parse throws on any other text.
			Dim prjUid As Integer = Integer.Parse(dgItem.Cells(1).Text)
			Dim userRights As New Hashtable
			userRights("epUserID") = uid
			userRights("epRoleID") = rid
			userRights("msprjID") = prjUid
			' Hashtable.Add throws ArgumentException if two rows carry the same Uid.
			selectedUsers.Add(prjUid, userRights)
		Next

		Return selectedUsers
	End Function

	''' <summary>
	''' Untyped on purpose as a callback. It hands the import the project that submitXML_Click
	''' stored in session.
	''' </summary>
	Private Function getTempProjInfo()
		Return Me.CurrentProject
	End Function

	''' <summary>
	''' Backed by session so the parsed project survives between the upload postback and the accept
	''' postback. It is Nothing if no upload has succeeded in this session.
	''' </summary>
	Public Property CurrentProject() As ImportProject
		Get
			Return CType(Session("ImportProj"), ImportProject)
		End Get
		Set(ByVal proj As ImportProject)
			Session("ImportProj") = proj
		End Set
	End Property

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Loaded before the permission check, so it also runs for users who are then redirected.
		epUserList = UserService.Mapper.GetList()
		If Not PermissionService.CanCreateRight(Me.CurrentUser, ObjectTypeEnum.Project) Then
			' Response.Redirect ends the response here, so the code below runs only for users with
			' the create right.
			Me.Response.Redirect("AccessDenied.aspx")
		End If
		If Not IsPostBack Then
			' The mapping table stays hidden until an upload parses into at least one project.
			userMappingTable.Visible = False
		End If

		' Must be repeated on each load because projectImport does not persist across requests.
		projectImport.AttachMethods(AddressOf Me.getSelectedUsers, AddressOf Me.getTempProjInfo)
	End Sub

	Private Sub submitXML_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles submitXML.Click
		ErrorFile.Text = ""
		' An empty posted file name means no file was chosen.
		If AttachedXML.PostedFile.FileName = "" Then
			ErrorFile.Text = "{ERR_SELECT_FILE}<BR>" '#ERROR  RESOURCE: {ERR_SELECT_FILE}
		Else
			Dim doc As XmlDocument = New XmlDocument
			' With no resolver, Load does not fetch external entities or DTDs that the uploaded
			' document references.
			doc.XmlResolver = Nothing
			Try
				doc.Load(AttachedXML.PostedFile.InputStream)
			Catch error1 As XmlException
				ErrorFile.Text = "{ERR_XML_LOAD}: <br>" & Server.HtmlEncode(error1.Message)
				Exit Sub
			End Try

			Dim parser As ImportXMLParser = New ImportXMLParser
			Dim projectList As ArrayList = parser.Parse(doc)
			Dim prjEnumerator As IEnumerator = projectList.GetEnumerator()
			Dim userRowList As New ArrayList
			' One full user list is shared by every row as the data for its mapping dropdown.
			Dim projUsers As UserCollection = ZalteRex.DataFacade.Operations.DACProjects.UserMapper.GetList()
			' Only the first parsed project is used. An empty list leaves the page unchanged with
			' no message.
			If prjEnumerator.MoveNext Then
				Dim prj As ImportProject = CType(prjEnumerator.Current, ImportProject)
				CurrentProject = prj
				Dim prjUsrs As IEnumerator = prj.Users.Values.GetEnumerator
				While prjUsrs.MoveNext()
					Dim usr As ImportUser = CType(prjUsrs.Current, ImportUser)
					Dim userRow As New UserRow
					userRow.MsUserName = usr.Name
					userRow.List = projUsers
					userRow.Uid = usr.Uid

					userRowList.Add(userRow)
				End While

				userMappingTable.Visible = True
				dgProjectUsers.DataSource = userRowList
				dgProjectUsers.DataBind()

				lProjDesc.Visible = True
				tbProjDesc.Text = prj.Description
				tbProjDesc.Visible = True
				lProjName.Visible = True
				Dim projectName As String = prj.Name

				' Names longer than 50 characters are cut to the first 50, and the full name is
				' shown encoded. For example, a 62-character name keeps characters 0 to 49.
				If projectName.Length > 50 Then
					ErrorMessageProjName.Text = "{ORIGINAL_PROJNAME}: " & Server.HtmlEncode(projectName)
					ErrorMessageProjName.Visible = True
					projectName = projectName.Substring(0, 50)
				End If

				tbProjName.Text = projectName
				tbProjName.Visible = True
				acceptUsers.Visible = True

				' Hides the upload controls so the only next action is accepting the mapping.
				submitXML.Visible = False
				AttachedXML.Visible = False
				lSelFile.Visible = False
			End If
		End If
	End Sub

	Private Sub acceptUsers_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles acceptUsers.Click
		' Each cleaned value is compared below with its trimmed raw text, and any difference is
		' treated as disallowed characters.
		Dim mpn As String = TTSecurity.CleanStringRegex(tbProjName.Text.Trim())
		Dim mpd As String = TTSecurity.CleanStringRegex(tbProjDesc.Text.Trim())

		acceptUsers.Visible = True
		ErrorMessageProjDesc.Text = ""
		ErrorMessageProjName.Text = ""
		ErrorMessageProjDesc.Visible = True
		ErrorMessageProjName.Visible = True

		' The rules are checked in order and only the first failure is reported per click. A
		' corrected value is written back into its box so the user can submit again.
		If mpn = "" Then
			ErrorMessageProjName.Text = "{ERR_PROJNAME}<br>" ' #ERROR   EXCLUDE
		Else
			If mpd = "" Then
				ErrorMessageProjDesc.Text = "{ERR_DESCRIPTION}<br>" ' #ERROR   EXCLUDE
			Else
				If mpn <> tbProjName.Text.Trim() Then
					ErrorMessageProjName.Text = "{ERR_PROJNAME_SYMBOLS}<br>{ERR_PROJNAME_CORRECTED}" ' #ERROR   EXCLUDE
					tbProjName.Text = mpn
				Else
					If mpd <> tbProjDesc.Text.Trim() Then
						ErrorMessageProjDesc.Text = "{ERR_DESCRIPTION_SYMBOLS}<br>{ERR_DESCRIPTION_CORRECTED}" ' #ERROR   EXCLUDE
						tbProjDesc.Text = mpd
					Else
						' Stops the import when the cleaned name matches an existing project.
						If Not ProjectService.IsProjNameNotExist(mpn, -1) Then
							ErrorMessageProjName.Text = Me.RM.GetResourceString("err19")
						Else
							projectImport.ProjectDescription = mpd
							projectImport.ProjectName = mpn
							' Redirects only when Import returns True. A False result leaves the
							' page without a message.
							If projectImport.Import(Me.CurrentUser) Then
								If projectImport.LastException Is Nothing Then
									Me.Response.Redirect("ProjectDetails.aspx?id=" & projectImport.ProjectID.ToString())
								Else
									' The exception is stored in session under "_exc" so that the
									' error page can read it after the redirect.
									Session("_exc") = projectImport.LastException
									Me.Response.Redirect("ErrorPage.aspx?id=3")
								End If
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub

End Class
