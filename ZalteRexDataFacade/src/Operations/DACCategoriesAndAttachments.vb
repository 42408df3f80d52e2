' Data access for task categories and for file attachments, each built on the base mapper plus
' named storage commands. The category methods read a project's category list, counts and IDs.
' Attachment saving goes through Save, which picks Remove, Insert or Update. Insert and Update
' then store the contents either as binary data in the database or as files under a folder, chosen
' by Configuration.UploadMode ("db" or "folder"). Every file path is built through PathInFolder,
' and Remove deletes the file before the record.
Imports System.Runtime.InteropServices.Marshal
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core

Namespace Operations
    Public Class DACCategories
        Inherits Solvetix.Core.Mapping.MapperBase
        Public Sub New()

        End Sub
        ''' <summary>
        ''' A single storage proxy shared by every instance, taken when the class is initialised.
        ''' </summary>
        Private Shared storage As StorageProxy = StorageProxy.Storage
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.CategoryCollection"
            End Get
        End Property
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Category"
            End Get
        End Property
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "CategoryID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Categories"
            End Get
        End Property
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Category)
            End Get
        End Property
        ''' <summary>
        ''' Each row that TT_ListCategories returns for the project is mapped through CreateObject;
        ''' an empty result gives an empty collection.
        ''' </summary>
        Public Function GetCategories(ByVal projectID As Integer) As CategoryCollection
            Dim result As DataSet = storage.ExecuteCommand("TT_ListCategories", projectID)
            Dim ret As New CategoryCollection
            For Each row As DataRow In result.Tables(0).Rows
                Dim category As Category = Me.CreateObject(row)
                ret.Add(category)
            Next
            Return ret
        End Function
        ''' <summary>
        ''' Returns a view over the first table, which holds the category names for all the given
        ''' projects, so callers can sort or filter it.
        ''' </summary>
        Public Function RequestCategories(ByVal projIDs() As Integer) As DataView
            Dim result As DataSet = storage.ExecuteCommand("sp_GetCategoryNamesList", projIDs)
            Return result.Tables(0).DefaultView
        End Function
        ''' <summary>
        ''' Shared, so it can be called without an instance; a null result from sp_CanRemoveCategory
        ''' converts to 0.
        ''' </summary>
        Public Shared Function GetTaskCountForCategory(ByVal aiCatID As Integer) As Integer
            Return CType(storage.ExecuteCommand("sp_CanRemoveCategory", aiCatID), Integer)
        End Function
        ''' <summary>
        ''' Looks a category up by project and name; a null result converts to 0.
        ''' </summary>
        Public Function GetCategoryID(ByVal projID As Integer, ByVal catName As String) As Integer
            Return CType(storage.ExecuteCommand("sp_GetCategoryID", projID, catName), Integer)
        End Function
    End Class
    Public Class DACAttachments
        Inherits Solvetix.Core.Mapping.MapperBase
        Private Shared storage As StorageProxy = StorageProxy.Storage

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.AttachmentCollection"
            End Get
        End Property
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Attachment"
            End Get
        End Property
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "AttachID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Attach"
            End Get
        End Property
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Attachment)
            End Get
        End Property
        ''' <summary>
        ''' Reads the attachments of one parent, given by its ID and parent type, and maps each row
        ''' to an Attachment.
        ''' </summary>
        Public Function GetAttachments(ByVal ParentID As Integer, ByVal parType As Integer) As AttachmentCollection
            Dim result As DataSet = storage.ExecuteCommand("sp_ReadObjectAttaches", ParentID, parType)
            Dim ret As AttachmentCollection = New AttachmentCollection
            For Each row As DataRow In result.Tables(0).Rows
                Dim attachment As Attachment = CType(Me.CreateObject(row), Attachment)
                ret.Add(attachment)
            Next row
            Return ret
        End Function

        ''' <summary>
        ''' An ArgumentOutOfRangeException from the binary read is reported as
        ''' ObjectNotFoundException naming this attachment; any other exception passes through
        ''' unchanged.
        ''' </summary>
        Public Function GetAttachContents(ByVal AttachID As Integer) As Byte()
            Try
                Return storage.RouteBinaryDataGet("sp_GetAttachContents", AttachID)
            Catch ex As ArgumentOutOfRangeException
                Throw New ObjectNotFoundException(Me.DomainObjectType, AttachID, Me)
            Catch
                Throw
            End Try
        End Function
        Public Function GetAttachCount(ByVal ids() As Integer, ByVal parType As Integer) As DataTable
            Try
                Dim result As DataSet = storage.ExecuteCommand("sp_GetAttachCount", ids, parType)
                Return result.Tables(0)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Puts the temp file into trgFile under the temp name without its last extension. For
        ''' example, C:\tmp\doc.pdf is moved to trgFile\doc; MoveTo throws if that target already
        ''' exists. A temp path ending in 12345 is instead copied, overwriting any existing target,
        ''' from the path minus its last six characters. So C:\tmp\doc.pdf.12345 copies
        ''' C:\tmp\doc.pdf to trgFile\doc.pdf. Insert ignores the Boolean result.
        ''' </summary>
        Public Function InsertToFile(ByRef objAtt As Attachment, ByRef trgFile As String) As Boolean
            Dim destFile As String
            Dim sourceFile As String
            Dim FILE_NAME As String
            Dim fileSuffix As String
            Dim destDir As New System.IO.DirectoryInfo(trgFile)

            If InStrRev(CType(objAtt.TempFileName, String), "\") > 0 Then
                'Retriveing the Filename from the Temp Filename
                FILE_NAME = Right(CType(objAtt.TempFileName, String), Len(objAtt.TempFileName) - InStrRev(CType(objAtt.TempFileName, String), "\"))
                ' The last five characters of the whole temp path pick the copy branch below.
                fileSuffix = Right(CType(objAtt.TempFileName, String), 5)
            End If

            ' Cuts at the last dot, so only the final extension is dropped.
            If InStrRev(FILE_NAME, ".") > 0 Then
                sourceFile = Left(FILE_NAME, InStrRev(FILE_NAME, ".") - 1)
            End If
            If Not objAtt.TempFileName Is Nothing And fileSuffix <> "12345" Then
                destFile = PathInFolder(trgFile, sourceFile)
                ' The folder must exist before MoveTo or CopyTo can write into it.
                If Not destDir.Exists Then
                    destDir.Create()
                End If
                With New System.IO.FileInfo(CType(objAtt.TempFileName, String))
                    'move file to given path
                    .MoveTo(destFile)
                End With
            ElseIf fileSuffix = "12345" Then
                destFile = PathInFolder(trgFile, sourceFile)
                If Not destDir.Exists Then
                    destDir.Create()
                End If
                With New System.IO.FileInfo(Left(CType(objAtt.TempFileName, String), (objAtt.TempFileName.Length - 6)))
                    .CopyTo(destFile, True)
                End With
            End If
        End Function
        ''' <summary>
        ''' Moves the temp file into trgFile under the same name InsertToFile would use, creating
        ''' the folder first if needed. There is no copy branch here, so a temp name ending in 12345
        ''' is moved like any other.
        ''' </summary>
        Public Function UpdateToFile(ByRef objAtt As Attachment, ByRef trgFile As String) As Boolean
            'rename file
            With New System.IO.DirectoryInfo(trgFile)
                Dim targetFileName As String
                Dim FILE_NAME As String
                Dim targetPath As String
                Dim DestFile As String
                If InStrRev(CType(objAtt.TempFileName, String), "\") > 0 Then
                    'Retriveing the Filename from the Temp Filename
                    FILE_NAME = Right(CType(objAtt.TempFileName, String), Len(objAtt.TempFileName) - InStrRev(CType(objAtt.TempFileName, String), "\"))
                End If

                If InStrRev(FILE_NAME, ".") > 0 Then
                    targetFileName = Left(FILE_NAME, InStrRev(FILE_NAME, ".") - 1)
                End If

                If Not objAtt.TempFileName Is Nothing Then
                    ' The path check runs before the folder is created or anything is moved.
                    DestFile = PathInFolder(trgFile, targetFileName)
                    'If it does not exist, create the root directory
                    If Not .Exists Then
                        .Create()
                    End If
                    With New System.IO.FileInfo(CType(objAtt.TempFileName, String))
                        .MoveTo(DestFile)
                    End With
                End If

            End With
        End Function
        ''' <summary>
        ''' Duplicates an attachment. In folder mode, the file named at.FileName is copied from the
        ''' folder destFile into trgFile, replacing any file of that name. In any other mode, a new
        ''' record with the same name, type and size is inserted, and the stored bytes of at are
        ''' written under the new record's AttachID.
        ''' </summary>
        Public Sub Copy(ByVal at As Attachment, ByVal trgFile As String, ByVal destFile As String, ByRef aobjParent As Object)
            If Common.Configuration.UploadMode = "folder" Then
                'In this case store the contents in a folder
                With New System.IO.DirectoryInfo(trgFile)
                    'If it does not exist, create the root directory
                    Dim targetFileName As String = PathInFolder(trgFile, at.FileName)
                    If Not .Exists Then
                        .Create()
                    End If

                    With New System.IO.FileInfo(PathInFolder(destFile, at.FileName))
                        .CopyTo(targetFileName, True)
                    End With

                End With
            Else
                'Storing the contents in the database
                Dim attachment As Attachment = New Attachment
                attachment.FileName = at.FileName
                attachment.Type = at.Type
                attachment.Size = at.Size
                ' Only a Task parent sets ParentID, read late-bound from TaskID, and ParType; for
                ' any other parent both are left unset.
                If TypeOf aobjParent Is Task Then
                    attachment.ParentID = CType(aobjParent.TaskID, Integer)
                    attachment.ParType = Attachment.ParentTypeEnum.Task
                End If
                ' The insert must come first, so that the new AttachID exists before the contents
                ' are written to it.
                MyBase.Insert(attachment)

                Dim contents() As Byte = GetAttachContents(at.AttachID)
                ' Nothing means at has no stored contents, so only the record is copied.
                If Not contents Is Nothing Then
                    storage.RouteBinaryDataWrite("sp_UpdateAttachContents", contents, attachment.AttachID)
                End If

            End If
        End Sub
        ''' <summary>
        ''' Removal is checked first, so a removed attachment is removed even if it is new, and Save
        ''' then reports Update. An AttachID of 0 marks an attachment not yet stored.
        ''' </summary>
        Public Function [Save](ByRef objAtt As Attachment, ByRef trgFile As String) As Solvetix.Core.Mapping.MapperBase.SaveResultEnum
            If objAtt.IsRemoved Then
                Me.Remove(objAtt, trgFile)
                Return SaveResultEnum.Update
            End If
            If objAtt.AttachID = 0 Then
                If Insert(objAtt, trgFile) Then
                    Return SaveResultEnum.Insert
                End If
                Return SaveResultEnum.Failure
            End If
            If Update(objAtt, trgFile) Then
                Return SaveResultEnum.Update
            End If
            Return SaveResultEnum.Failure
        End Function
        ''' <summary>
        ''' The base insert writes the record first, and the result is True only if AttachID is
        ''' positive afterwards. Contents then go to the database in db mode, and only when
        ''' FileContents is set, or to the folder in folder mode. Any other mode stores the record
        ''' alone.
        ''' </summary>
        Public Function Insert(ByRef objAtt As Attachment, ByRef RootFolder As String) As Boolean
            'Storing the contents in the database
            MyBase.Insert(objAtt)

            'Now store the attachment contents
            Dim x As String = Common.Configuration.UploadMode
            Select Case x
                Case "db"
                    If Not objAtt.FileContents Is Nothing Then
                        storage.RouteBinaryDataWrite("sp_UpdateAttachContents", objAtt.FileContents, objAtt.AttachID)
                    End If
                Case "folder"
                    'In this case store the contents in a folder
                    InsertToFile(objAtt, RootFolder)
            End Select
            If objAtt.AttachID > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Db mode rewrites only the record fields, not the contents. Folder mode moves the file
        ''' first and then updates the record. The result is the command's return converted to
        ''' Boolean; any other UploadMode runs neither branch and returns False.
        ''' </summary>
        Public Function Update(ByRef objAtt As Attachment, ByRef trgFile As String) As Boolean
            'Storing the contents in the database
            Dim x As String = Common.Configuration.UploadMode
            Select Case x
                Case "db"
                    With objAtt
                        Update = storage.ExecuteCommand("sp_UpdateAttachEntry", _
                             .FileName, .ParentID, .Type, .Size, .ParType, _
                             .AttachID)
                    End With
                Case "folder"
                    'In this case store the contents in a folder
                    UpdateToFile(objAtt, trgFile)
                    With objAtt
                        Update = storage.ExecuteCommand("sp_UpdateAttachEntry", _
                             .FileName, .ParentID, .Type, .Size, .ParType, _
                             .AttachID)
                    End With
            End Select
        End Function
        ''' <summary>
        ''' In folder mode, deletes trgFile\FileName and then the folder itself if it is left empty.
        ''' FileName is read late-bound, so aobjAtt needs that member. The base delete of the record
        ''' runs in every mode, after the file is gone.
        ''' </summary>
        Public Sub Remove(ByRef aobjAtt As Object, ByRef trgFile As String)
            Dim targetFileName As String
            Dim fInfo As System.IO.FileInfo
            Dim diCurrentDir As System.IO.DirectoryInfo
            If Common.Configuration.UploadMode = "folder" Then
                targetFileName = PathInFolder(trgFile, aobjAtt.FileName)
                fInfo = New System.IO.FileInfo(targetFileName)
                diCurrentDir = New System.IO.DirectoryInfo(trgFile)
                fInfo.Delete()
                ' The recursive Delete runs only once GetFileSystemInfos finds nothing left in the
                ' folder.
                If (diCurrentDir.GetFileSystemInfos().Length = 0) Then
                    diCurrentDir.Delete(True)
                End If
            End If
            MyBase.Delete(aobjAtt)
        End Sub
        ''' <summary>
        ''' Returns folder\fileName unchanged, after checking that its resolved full path starts
        ''' with the resolved folder plus a backslash, ignoring case. For example, with folder
        ''' C:\att, the name ..\x.txt resolves to C:\x.txt, fails the check and throws
        ''' ArgumentException, while sub\x.txt passes. The trailing backslash stops C:\att2\x from
        ''' matching C:\att.
        ''' </summary>
        Private Shared Function PathInFolder(ByVal folder As String, ByVal fileName As String) As String
            Dim combined As String = folder & "\" & fileName
            Dim basePath As String = System.IO.Path.GetFullPath(folder & "\")
            Dim fullPath As String = System.IO.Path.GetFullPath(combined)
            If Not fullPath.StartsWith(basePath, System.StringComparison.OrdinalIgnoreCase) Then
                Throw New System.ArgumentException("File name must refer to a file inside the attachment folder.", "fileName")
            End If
            Return combined
        End Function
        ''' <summary>
        ''' Runs sp_DeleteAttachments for one parent; no files are touched here.
        ''' </summary>
        Public Sub DeleteAttachments(ByVal aiParentID As Integer, ByVal aiParentType As Integer)
            Try
                storage.ExecuteCommand("sp_DeleteAttachments", aiParentID, aiParentType)
            Catch
                Throw
            End Try

        End Sub
        'NB: This function returns all of the attachments for tasks
        Public Function GetAllAttachmentsForProject(ByVal projID As Integer, ByVal taskIDS() As Integer) As DataSet
            ' If the task query returns Nothing, only the project's own attachments are returned;
            ' otherwise the project rows are merged into the task DataSet and that set is
            ' returned.
            Dim resultTasks As DataSet = storage.ExecuteCommand("sp_GetAttachmentsForObjects", taskIDS, Convert.ToInt32(Attachment.ParentTypeEnum.Task))
            If Not resultTasks Is Nothing Then
                Dim resultProject As DataSet = storage.ExecuteCommand("sp_ReadObjectAttaches", projID, Convert.ToInt32(Attachment.ParentTypeEnum.Project))
                resultTasks.Merge(resultProject)
            Else
                Dim resultProject As DataSet = storage.ExecuteCommand("sp_ReadObjectAttaches", projID, Convert.ToInt32(Attachment.ParentTypeEnum.Project))
                Return resultProject
            End If
            Return resultTasks
        End Function

        'NB: This function returns all of the attachments for tasks
        Public Function GetAllAttachmentsForProjects(ByVal projIDS() As Integer, ByVal taskIDS() As Integer) As DataSet
            ' Works like the single-project version, but the project attachments for all of
            ' projIDS come from one sp_GetAttachmentsForObjects call.
            Dim resultTasks As DataSet = storage.ExecuteCommand("sp_GetAttachmentsForObjects", taskIDS, Convert.ToInt32(Attachment.ParentTypeEnum.Task))
            If Not resultTasks Is Nothing Then
                Dim resultProject As DataSet = storage.ExecuteCommand("sp_GetAttachmentsForObjects", projIDS, Convert.ToInt32(Attachment.ParentTypeEnum.Project))
                resultTasks.Merge(resultProject)
            Else
                Dim resultProject As DataSet = storage.ExecuteCommand("sp_GetAttachmentsForObjects", projIDS, Convert.ToInt32(Attachment.ParentTypeEnum.Project))
                Return resultProject
            End If
            Return resultTasks
        End Function
    End Class
End Namespace
