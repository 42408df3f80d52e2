' A user-control code-behind that lets a page pick and upload files, list them in a grid, download
' them and remove them. It keeps the uploaded files in a list that lives in session state between
' postbacks. It stores the bytes either in the database or in folders under the configured root.
' The host page supplies two delegates: one returns the entity that owns the attachments and one
' returns which kind of page it is. Load restores the list, the upload and grid handlers change
' it, and PreRender binds the grid from it on every request.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.Security
Imports ZalteRex.Web.GUI.RM
Public MustInherit Class UploadControl
	Inherits ZalteRex.Common.LocalizedControl


#Region " Component Designer generated code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

#Region "Controls"
	Protected WithEvents fileAttach As System.Web.UI.HtmlControls.HtmlInputFile
	Protected WithEvents dgFiles As System.Web.UI.WebControls.DataGrid
	Protected WithEvents ErrLbl As Label
	Protected WithEvents tblNote As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents tblPickFile As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents UploadBtn As SharedControls.MyImageButton
       Protected WithEvents tblFiles As System.Web.UI.HtmlControls.HtmlTable
       Protected WithEvents placeHolderTitle As System.Web.UI.WebControls.PlaceHolder
       Protected WithEvents tblNoData As System.Web.UI.HtmlControls.HtmlTable
#End Region

	''' <summary>
	''' Raised from the grid's delete handler before the session flag is checked, so a handler can
	''' set "CanRemove" to allow or block the removal.
	''' </summary>
	Public Event RemovedItem(ByVal astrFn As String)
	Public Event AttachAdded()

	''' <summary>
	''' Set by the host page. When it is Nothing, uploads go to temporary storage or memory instead
	''' of being saved against an owner.
	''' </summary>
	Public GetAttachParent As AttachParent
	Public GetParent As GetParentPageType

       ''' <summary>
       ''' The in-memory list of UploadedFile items shown in the grid; Page_Load replaces it with
       ''' the copy held in session on postbacks.
       ''' </summary>
       Private _files As ArrayList
       ''' <summary>
       ''' Kept by Populate for downloads; the select command looks up stored attachments here by
       ''' file name.
       ''' </summary>
       Private _attaches As ZalteRex.BusinessLogic.Entities.AttachmentCollection
       Private _en As Boolean

       ''' <summary>
       ''' Calls the host's delegate with no arguments. The result is an Object, so members such as
       ''' ProjectID or TaskID are resolved late at run time.
       ''' </summary>
       Public ReadOnly Property AttachmentParent() As Object
           Get
               If Not (GetAttachParent Is Nothing) Then
                   Return GetAttachParent.DynamicInvoke(New Object() {})
               Else
                   Return Nothing
               End If
           End Get
       End Property

       ''' <summary>
       ''' Falls back to None when no delegate is set, which sends folder-mode uploads to temporary
       ''' files.
       ''' </summary>
       Public ReadOnly Property ParentPageType() As ParentOfControl
           Get
               If GetParent IsNot Nothing Then
                   Return CType(GetParent.DynamicInvoke(New Object() {}), ParentOfControl)
               Else
                   Return ParentOfControl.None
               End If
           End Get
       End Property

       ''' <summary>
       ''' Switches between the notice table and the file picker/grid; the two sides are always set
       ''' to opposite visibility.
       ''' </summary>
       Public Property ShowDisabledNotice() As Boolean
           Get
               Return tblNote.Visible
           End Get
           Set(ByVal Value As Boolean)
               tblNote.Visible = Value
               tblFiles.Visible = Not Value
               dgFiles.Visible = Not Value
               tblPickFile.Visible = Not Value
           End Set
       End Property

	Public ReadOnly Property Files() As ArrayList
		Get
			If _files Is Nothing Then
				_files = New ArrayList()
				Return Nothing
			Else
				Return _files
			End If
		End Get
	End Property

	''' <summary>
	''' Only changes the file input and upload button; the grid's delete and download links are left
	''' as they are.
	''' </summary>
	Public Property Enabled() As Boolean
		Get
			Return _en
		End Get
		Set(ByVal Value As Boolean)
			_en = Value
			fileAttach.Disabled = (Not _en)
			UploadBtn.Enabled = _en
		End Set
	End Property

	''' <summary>
	''' Rebuilds the list from stored attachments, converting each Size to a string for the
	''' UploadedFile constructor. It also keeps the collection so that downloads can find the stored
	''' record.
	''' </summary>
	Public Sub Populate(ByRef acolAttach As Entities.AttachmentCollection)
		_files = New ArrayList

		For Each at As Entities.Attachment In acolAttach
			Dim file As New UploadedFile(at.FileName, at.Type, CStr(at.Size))
			_files.Add(file)
		Next
		_attaches = acolAttach
	End Sub

       ''' <summary>
       ''' Tests write access by creating and then deleting a directory under RootFolder. Any
       ''' exception, such as access denied, counts as not allowed.
       ''' </summary>
       Private ReadOnly Property AttachmentFilesAllowed() As Boolean
           Get
               Try
                   Dim di As New DirectoryInfo(Configuration.RootFolder & "qwertyyu")
                   di.Create()
                   di.Delete()
                   Return True
               Catch e As Exception
                   Return False
               End Try
           End Get
       End Property

       ''' <summary>
       ''' Empties the shared list in place, so the same instance held in session is cleared too,
       ''' then rebinds the grid.
       ''' </summary>
       Public Sub Clear()
           _files.Clear()
           dgFiles.DataSource = _files
           dgFiles.DataBind()
       End Sub

       ''' <summary>
       ''' Walks the control tree depth-first. Each Button, image button, hyperlink and text box is
       ''' disabled while the license is in demo mode, and demo hyperlinks also lose their target
       ''' URL.
       ''' </summary>
       Public Sub FixDemoMode(ByRef ct As Control)
           If TypeOf ct Is Button Then
               CType(ct, Button).Enabled = (Not Licensing.LicenseManager.IsDemo)
           ElseIf TypeOf ct Is SharedControls.MyImageButton Then
               CType(ct, SharedControls.MyImageButton).Enabled = (Not Licensing.LicenseManager.IsDemo)
           ElseIf TypeOf ct Is HyperLink Then
               CType(ct, HyperLink).Enabled = (Not Licensing.LicenseManager.IsDemo)
               If Licensing.LicenseManager.IsDemo Then
                   CType(ct, HyperLink).NavigateUrl = ""
               End If
           ElseIf TypeOf ct Is TextBox Then
               CType(ct, TextBox).Enabled = (Not Licensing.LicenseManager.IsDemo)
           End If
           Dim dbct As Control
           For Each dbct In ct.Controls
               FixDemoMode(dbct)
           Next
       End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'check for attachment support 
		If Configuration.UploadMode = "folder" Then
			' This exit skips the session restore below, so _files keeps whatever value it
			' had, or gets an empty list when unset.
			If Not AttachmentFilesAllowed Then
				' In folder mode without write access, the control shows an error and hides the
				' upload button, but the grid still renders.
				ErrLbl.Visible = True
				ErrLbl.Text = RM.GetResourceString("err31")
				fileAttach.Disabled = True
				UploadBtn.Visible = False
				If _files Is Nothing Then
					_files = New ArrayList
				End If
				Exit Sub
			End If
		End If

		'files handling:
		If Not IsPostBack Then
			If _files Is Nothing Then
				_files = New ArrayList
			End If
			' On first load the list is stored in session under a key built from the page type
			' name, e.g. Task gives "Task_uploaded". Later postbacks from the same kind of page
			' share that list.
			Session(ParentPageType.ToString & "_uploaded") = _files
		Else
			' On postback the list comes back from session, and a missing entry is replaced by a
			' new empty list that is stored again.
			_files = CType(Session(ParentPageType.ToString & "_uploaded"), ArrayList)
			If _files Is Nothing Then
				_files = New ArrayList
				Session(ParentPageType.ToString & "_uploaded") = _files
			End If
		End If

	End Sub

	Private Sub UploadBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles UploadBtn.Click

		Dim fl As UploadedFile
		Dim strFileName As String
		' PostedFile is Nothing when the form posted no file input at all. An empty selection is
		' caught later by the zero-length check.
		If fileAttach.PostedFile Is Nothing Then
			ErrLbl.Visible = True
			ErrLbl.Text = RM.GetResourceString("err12")
		Else
			' '=>erease from last appearence.. and return rest
			If InStrRev(fileAttach.PostedFile.FileName, "\") > 0 Then
				' Keeps only the text after the last backslash. For example "C:\docs\a.txt" has
				' length 13 and its last backslash is at 8, so Right takes 5 characters, giving
				' "a.txt".
				strFileName = Right(fileAttach.PostedFile.FileName, Len(fileAttach.PostedFile.FileName) - InStrRev(fileAttach.PostedFile.FileName, "\"))
			Else
				strFileName = fileAttach.PostedFile.FileName
			End If
			' A second pass handles clients that send forward-slash paths.
			If InStrRev(strFileName, "/") > 0 Then
				strFileName = Right(strFileName, Len(strFileName) - InStrRev(strFileName, "/"))
			End If
			' A blank name, "." or ".." is refused before any save or lookup.
			If strFileName.Trim().Length = 0 OrElse strFileName.Trim() = "." OrElse strFileName.Trim() = ".." Then
				ErrLbl.Visible = True
				ErrLbl.Text = RM.GetResourceString("err12")
				Exit Sub
			End If

			' Check if user has attached the same file again
			If Not GetFileByName(strFileName) Is Nothing Then
				ErrLbl.Visible = True
				ErrLbl.Text = RM.GetResourceString("err11")
				Exit Sub
			ElseIf fileAttach.PostedFile.ContentLength = 0 Then
				ErrLbl.Visible = True
				ErrLbl.Text = RM.GetResourceString("err12")
				Exit Sub
			End If

			ErrLbl.Visible = False
			fl = New UploadedFile(strFileName, fileAttach.PostedFile.ContentType, fileAttach.PostedFile.ContentLength)

			' In db mode without an owner, the bytes are only held in memory in the UploadedFile
			' until the owner exists.
			If Configuration.UploadMode = "db" Then
				If AttachmentParent Is Nothing Then
					fl.ReadFileFromInputStream(fileAttach.PostedFile.InputStream)
				Else
					Dim at As New Entities.Attachment
					With at
						.FileName = fl.FileName
						' Only Project and Task set ParentID and ParType here; for other page
						' types the Attachment keeps its defaults.
						Select Case ParentPageType
							Case ParentOfControl.Project
								.ParentID = AttachmentParent.ProjectID
								.ParType = Entities.Attachment.ParentTypeEnum.Project
							Case ParentOfControl.Task
								.ParentID = AttachmentParent.TaskID
								.ParType = Entities.Attachment.ParentTypeEnum.Task
						End Select
						.Size = fl.Size
						.Type = fl.ContentType
					End With
					' The stream is read once into the Attachment and then rewound to position 0,
					' so it can be read a second time into the UploadedFile. Without the rewind
					' the second read would start at the end.
					Entities.Attachment.ReadFile(fileAttach.PostedFile.InputStream, at)
					fileAttach.PostedFile.InputStream.Position = 0
					fl.ReadFileFromInputStream(fileAttach.PostedFile.InputStream)

					Dim acolAtt As New Entities.AttachmentCollection
					acolAtt.Add(at)
					AttachmentService.SaveAttachments(acolAtt, AttachmentParent, CType(UserService.Mapper.Find(TTSecurity.GetUserID()), Entities.User))

					' In db mode this call does not save again; it only writes the workflow entry
					' and raises AttachAdded.
					UpdateAttachDBInfo(fl)
				End If
			Else
				Dim strFolder As String
				' Folder mode builds a path of the form RootFolder\projects\{ProjectID}, with
				' \bugs\, \requests\ or \tasks\ plus the child ID for the other types. With no
				' owner, the file goes to a temporary file instead.
				Select Case ParentPageType
					Case ParentOfControl.None
						fl.SaveAsTemporaryFile(fileAttach.PostedFile.InputStream)
						fl.ReadFileFromTemporaly()
					Case ParentOfControl.Project
						If Not AttachmentParent Is Nothing Then
							strFolder = Configuration.RootFolder & "projects\" & AttachmentParent.ProjectID
							fl.SaveDirectly(fileAttach.PostedFile.InputStream, strFolder)
							fl.ReadFileFromDisk(strFolder)
							UpdateAttachDBInfo(fl)
						Else
							fl.SaveAsTemporaryFile(fileAttach.PostedFile.InputStream)
							fl.ReadFileFromTemporaly()
						End If
					Case ParentOfControl.Bug
						If Not AttachmentParent Is Nothing Then
							strFolder = Configuration.RootFolder & "projects\" & AttachmentParent.ProjectID & "\bugs\" & AttachmentParent.BugID
							fl.SaveDirectly(fileAttach.PostedFile.InputStream, strFolder)
							fl.ReadFileFromDisk(strFolder)
							UpdateAttachDBInfo(fl)
						Else
							fl.SaveAsTemporaryFile(fileAttach.PostedFile.InputStream)
							fl.ReadFileFromTemporaly()
						End If
					Case ParentOfControl.Request
						If Not AttachmentParent Is Nothing Then
							strFolder = Configuration.RootFolder & "projects\" & AttachmentParent.ProjectID & "\requests\" & AttachmentParent.ReqID
							fl.SaveDirectly(fileAttach.PostedFile.InputStream, strFolder)
							fl.ReadFileFromDisk(strFolder)
							UpdateAttachDBInfo(fl)
						Else
							fl.SaveAsTemporaryFile(fileAttach.PostedFile.InputStream)
							fl.ReadFileFromTemporaly()
						End If
					Case ParentOfControl.Task
						If Not AttachmentParent Is Nothing Then
							strFolder = Configuration.RootFolder & "projects\" & AttachmentParent.ProjectID & "\tasks\" & AttachmentParent.TaskID
							fl.SaveDirectly(fileAttach.PostedFile.InputStream, strFolder)
							fl.ReadFileFromDisk(strFolder)
							UpdateAttachDBInfo(fl)
						Else
							fl.SaveAsTemporaryFile(fileAttach.PostedFile.InputStream)
							fl.ReadFileFromTemporaly()
						End If
				End Select
			End If
			' Every accepted upload is added to the list and shown at once, whether or not it was
			' saved against an owner.
			_files.Add(fl)
			' This session key is built from the request URL, not from the page type name that
			' Page_Load uses.
			Session(Me.Page.Request.Url.ToString & "_uploaded") = _files
			dgFiles.DataSource = _files
			dgFiles.DataBind()
		End If
	End Sub

	''' <summary>
	''' Saves one attachment record (in db mode the caller has saved it), logs a workflow entry, then raises AttachAdded.
	''' AttachmentParent must be non-null here.
	''' </summary>
	Private Sub UpdateAttachDBInfo(ByVal fl As UploadedFile)
		Dim at As New Entities.Attachment
		Dim acolAtt As New Entities.AttachmentCollection
		With at
			.TempFileName = fl.TempFileName
			.FileName = fl.FileName
			Select Case ParentPageType
				Case ParentOfControl.Project
					.ParentID = AttachmentParent.ProjectID
					.ParType = Entities.Attachment.ParentTypeEnum.Project
				Case ParentOfControl.Task
					.ParentID = AttachmentParent.TaskID
					.ParType = Entities.Attachment.ParentTypeEnum.Task
			End Select
			.Size = fl.Size
			.Type = fl.ContentType
		End With
		acolAtt.Add(at)
		' The record is saved here only outside db mode; in db mode UploadBtn_Click has already
		' saved it.
		If Configuration.UploadMode <> "db" Then AttachmentService.SaveAttachments(acolAtt, AttachmentParent, CType(UserService.Mapper.Find(TTSecurity.GetUserID()), Entities.User))

           ' The owner is cast to Entity so the workflow service can log an Update entry against
           ' it, with the current user in both user arguments.
           Dim ent As Entities.Entity = AttachmentParent
           WorkflowService.AddWorkflowEntry(ent, Entities.WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachAdded"), TTSecurity.GetUserID(), TTSecurity.GetUserID())
           RaiseEvent AttachAdded()
	End Sub

	''' <summary>
	''' Compares with exact, case-sensitive equality against the trimmed name, so "A.txt" and
	''' "a.txt" are different files. Returns Nothing when no item matches.
	''' </summary>
	Private Function GetFileByName(ByVal astrName As String) As UploadedFile
		Dim fl As UploadedFile
		For Each fl In _files
			If fl.FileName = astrName.Trim Then
				Return fl
			End If
		Next
		Return Nothing
	End Function

	Private Sub dgFiles_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.DeleteCommand
		Dim strFileName As String
           ' The file name is read from the first cell's text, so the grid's first column must
           ' show the plain file name.
           strFileName = CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(0).Text
		Dim fl As UploadedFile
		fl = GetFileByName(strFileName)
		If Not fl Is Nothing Then
			RaiseEvent RemovedItem(strFileName)
			' The item is removed from the list only when the session flag is True; otherwise an
			' error is shown and the list is unchanged.
			If Session("CanRemove") = True Then
				_files.Remove(fl)
			Else
				ErrLbl.Visible = True
				ErrLbl.Text = RM.GetResourceString("cantDeleteAtt")
			End If
			dgFiles.DataSource = _files
               dgFiles.DataBind()
		End If
	End Sub

	Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
		Dim strFileName As String = CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(0).Text
		Dim strFileContents As String
		' Handles the download link. Other commands reach this handler too but do nothing.
		If LCase(e.CommandName) = "select" Then
			If _attaches Is Nothing Then
				_attaches = New ZalteRex.BusinessLogic.Entities.AttachmentCollection(0, 1)
			End If
			Dim at As ZalteRex.BusinessLogic.Entities.Attachment = _attaches.GetAttachByFileName(strFileName)
			If Not at Is Nothing Then
				' In folder mode the bytes are loaded from disk into the stored attachment first;
				' a read failure shows an error and stops before the response is touched.
				If Configuration.UploadMode = "folder" Then
					Select Case at.ParType
						Case ZalteRex.BusinessLogic.Entities.Attachment.ParentTypeEnum.Project
							strFileContents = GetAttachFullPath("project", at, True)
						Case ZalteRex.BusinessLogic.Entities.Attachment.ParentTypeEnum.Task
							strFileContents = GetAttachFullPath("task", at, False)
					End Select
					Try
						ZalteRex.BusinessLogic.Entities.Attachment.ReadFile(strFileContents, at)
					Catch ex As Exception
						ErrLbl.Visible = True
						ErrLbl.Text = RM.GetResourceString("err30")
						Exit Sub
					End Try
				End If
			End If

			'from db or temp file system!
			Response.ClearContent()
			Response.ClearHeaders()
               Response.ContentType = "text/binary"
               Response.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}""", strFileName))
			' Stored attachments are served from their own bytes; a newly uploaded file without a
			' stored record is served from the in-memory UploadedFile.
			If Not at Is Nothing Then
				Response.OutputStream.Write(at.FileContents, 0, at.Size)
			Else
				Dim fl As UploadedFile = GetFileByName(strFileName)
				Response.OutputStream.Write(fl.Contents, 0, fl.Size)
			End If
			' Ends the response so that the rest of the page is not rendered after the file bytes.
			Response.End()
		End If
	End Sub

	Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
		' Header and footer rows are skipped, because only data rows have the link buttons in
		' cells 3 and 4.
		If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
			Dim Button As System.Web.UI.WebControls.LinkButton, LnkButton As System.Web.UI.WebControls.LinkButton
			Button = CType(CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(3).Controls(0), System.Web.UI.WebControls.LinkButton)
			' The delete link asks the user to confirm with a localized message, and cancelling
			' returns false so no postback happens.
			Button.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("mes4") & "');")

			LnkButton = CType(CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(4).Controls(0), System.Web.UI.WebControls.LinkButton)
			Button.Attributes.Add("onmousedown", "PrepareControls();")
			LnkButton.Attributes.Add("onclick", "PrepareControls();")
		End If
	End Sub

	''' <summary>
	''' Projects are looked up as directories under RootFolder\projects named with the parent ID.
	''' Other types search each project's subfolders whose name contains the type text for a folder
	''' named with the parent ID, e.g. projects\7\tasks\12. When several folders match, the last one
	''' found sets the path.
	''' </summary>
	Private Function GetAttachFullPath(ByRef type As String, ByRef at As ZalteRex.BusinessLogic.Entities.Attachment, ByVal IsProject As Boolean) As String
		Dim mainDir, dr, dr2 As DirectoryInfo
		mainDir = New DirectoryInfo(Configuration.RootFolder & "projects\")
		Dim strFolder As String
		If IsProject Then
			For Each dr In mainDir.GetDirectories(at.ParentID)
				strFolder = dr.FullName & "\" & at.FileName
			Next
		Else
			For Each dr In mainDir.GetDirectories
				For Each dr2 In dr.GetDirectories("*" & type & "*")
					Dim ab() As DirectoryInfo = dr2.GetDirectories(at.ParentID)
					If ab.Length <> 0 Then
						strFolder = ab(0).FullName & "\" & at.FileName
					End If
				Next
			Next
		End If
		Return strFolder
	End Function

	''' <summary>
	''' Binding runs on every request after all event handlers, so the grid always shows the final
	''' state of the list.
	''' </summary>
	Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
		dgFiles.DataSource = _files
		dgFiles.DataBind()

		' An empty list hides the grid and shows the no-data table instead.
		If _files.Count = 0 Then
			dgFiles.Visible = False
			tblNoData.Visible = True
		Else
			dgFiles.Visible = True
			tblNoData.Visible = False
		End If
		If Licensing.LicenseManager.IsDemo Then
               Dim dbct As Control
			For Each dbct In Controls
				FixDemoMode(dbct)
			Next
		End If
	End Sub

	Public Delegate Function AttachParent() As Object
	Public Delegate Function GetParentPageType() As ParentOfControl

	Public Enum ParentOfControl As Integer
		Project = 0
		Task = 1
		Bug = 2
		Request = 3
		None = 4
	End Enum

   End Class
