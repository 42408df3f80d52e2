' Maps a TT_Attach row to an attachment whose file bytes are held apart from its metadata. The
' bytes come either from the mapper on the first FileContents read, keyed by AttachID, or from a
' ReadFile overload that fills the private buffer directly. ParType decides whether the parent is
' a task or a project. Project and Parent resolve it through MapperRegistry on first access and
' cache it, and a task parent leads to its project through the task's ProjectID.
Imports System.IO

Imports Solvetix.Core
Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping

<TableMapping("TT_Attach")> _
Public Class Attachment
	Inherits Entity
	Implements ICloneable

	' Member Fields
	Private _fContents As Byte()
	Private _fTempName As String
	Private _isr As Boolean
	Private _size As Long
	Private _type As String
	Private _prtype As ParentTypeEnum
	Private _attachID As Integer
	Private _parentID As Integer
	Private _fname As String
	Private _project As Project = Nothing
	Private _parent As Entity = Nothing

	' Constructor
	Sub New()

	End Sub

	' Member Properties
	Public ReadOnly Property FileContents() As Byte()
		Get
			' A zero AttachID means the row has no stored contents to fetch, so Nothing is
			' returned until ReadFile supplies bytes. Once fetched, the array is cached, and later
			' reads do not call the mapper again.
			If Me._fContents Is Nothing And Me.AttachID <> 0 Then
				Me._fContents = CType(Me.InvokeMapperMember("GetAttachContents", New Object() {Me.AttachID}), Byte())
			End If

			Return Me._fContents
		End Get
	End Property

	Public Property TempFileName() As Object
		Get
			Return Me._fTempName
		End Get
		Set(ByVal Value As Object)
			Me._fTempName = CStr(Value)
		End Set
	End Property

	Public Property IsRemoved() As Boolean
		Get
			Return Me._isr
		End Get
		Set(ByVal Value As Boolean)
			Me._isr = Value
		End Set
	End Property

	<SimpleFieldMapping("Size")> <DisplayName("Size")> _
	Public Property Size() As Long
		Get
			Return Me._size
		End Get
		Set(ByVal Value As Long)
			Me._size = Value
		End Set
	End Property

	<DisplayName("Type")> <SimpleFieldMapping("Type")> _
	Public Property Type() As String
		Get
			Return Me._type
		End Get
		Set(ByVal Value As String)
			Me._type = Value
		End Set
	End Property

	<DisplayName("ParentType")> <SimpleFieldMapping("ParentType")> _
	Public Property ParType() As ParentTypeEnum
		Get
			Return Me._prtype
		End Get
		Set(ByVal Value As ParentTypeEnum)
			Me._prtype = Value
		End Set
	End Property

	<DisplayName("AttachID")> <PrimaryKeyMapping("AttachID")> _
	Public Property AttachID() As Integer
		Get
			Return Me._attachID
		End Get
		Set(ByVal Value As Integer)
			Me._attachID = Value
		End Set
	End Property

	<SimpleFieldMapping("ParentID")> <DisplayName("ParentID")> _
	Public Property ParentID() As Integer
		Get
			Return Me._parentID
		End Get
		Set(ByVal Value As Integer)
			Me._parentID = Value
		End Set
	End Property

	<DisplayName("FileName")> <SimpleFieldMapping("FileName")> _
	Public Property FileName() As String
		Get
			Return Me._fname
		End Get
		Set(ByVal Value As String)
			Me._fname = Value
		End Set
	End Property

	Public Shared Function ReadFile(ByVal astrFName As String, ByRef aobjAtt As Attachment) As Boolean
		Dim fs As FileStream

		' If the file cannot be opened, the catch returns False with fs still Nothing, which is
		' why the Finally tests it before closing. A length too large for CInt also throws and
		' returns False.
		Try
			fs = New FileStream(astrFName, FileMode.Open, FileAccess.Read)
			aobjAtt._fContents = New Byte(CInt(fs.Length) - 1) {}
			fs.Read(aobjAtt._fContents, 0, CInt(fs.Length))
			Return True
		Catch
			Return False
		Finally
			If Not fs Is Nothing Then fs.Close()
		End Try
	End Function

	Public Shared Function ReadFile(ByRef fs As Stream, ByRef aobjAtt As Attachment) As Boolean
		Try
			' The loop repeats until the buffer is full, because Read may return fewer bytes than
			' requested. A stream that ends early yields False. The Finally closes the caller's
			' stream on every path, so the stream cannot be used afterwards.
			aobjAtt._fContents = New Byte(CInt(fs.Length) - 1) {}
			Dim total As Integer = 0
			Do While total < aobjAtt._fContents.Length
				Dim n As Integer = fs.Read(aobjAtt._fContents, total, aobjAtt._fContents.Length - total)
				If n <= 0 Then Return False
				total += n
			Loop
			Return True
		Catch
			Return False
		Finally
			fs.Close()
		End Try
	End Function

	Public Shared Function ReadFile(ByRef arr() As Byte, ByRef aobjAtt As Attachment) As Boolean
		' The caller's array reference itself is stored, so later changes to arr show up in
		' FileContents. Size is not updated here.
		aobjAtt._fContents = arr
		Return True
	End Function

	Public Overrides Property ID() As Object
		Get
			Return Me.AttachID
		End Get
		Set(ByVal Value As Object)
			Me.AttachID = CType(Value, Integer)
		End Set
	End Property

	<DisplayName("Project", False)> _
	Public ReadOnly Property Project() As Project
		Get
			If Me._project Is Nothing Then
				' Any ParType other than Project is treated as a task. The task is found by
				' ParentID, and its ProjectID gives the project.
				If Me.ParType <> ParentTypeEnum.Project Then
					Me._project = CType(MapperRegistry.GetMapper(GetType(Project)).Find(CType(MapperRegistry.GetMapper(GetType(Task)).Find(Me.ParentID), Task).ProjectID), Project)
				Else
					Me._project = CType(MapperRegistry.GetMapper(GetType(Project)).Find(Me.ParentID), Project)
				End If
			End If

			Return Me._project
		End Get
	End Property

	<DisplayName("Parent", False)> _
	Public Overloads Overrides Property Parent() As Solvetix.Core.Interfaces.IDomainObject
		Get
			If Me._parent Is Nothing Then
				If Me.ParType <> ParentTypeEnum.Project Then
					Me._parent = CType(MapperRegistry.GetMapper(GetType(Task)).Find(Me.ParentID), Task)
				Else
					Me._parent = Me.Project
				End If
			End If

			Return Me._parent
		End Get
		Set(ByVal Value As Solvetix.Core.Interfaces.IDomainObject)
			Me._parent = CType(Value, Entity)
		End Set
	End Property

	Public Function Clone() As Object Implements System.ICloneable.Clone
		' The copy receives metadata only. AttachID stays zero and the contents buffer stays
		' empty, so the copy's FileContents returns Nothing until ReadFile fills it.
		Dim result As New Attachment
		With result
			.FileName = Me.FileName
			.Type = Me.Type
			.IsRemoved = Me.IsRemoved
			.ParentID = Me.ParentID
			.ParType = Me.ParType
			.Size = Me.Size
		End With

		Return result
	End Function

	Public Overrides Function CompareTo(ByVal obj As Object) As Integer
		If obj Is Nothing Then Return 1
		Dim res As Integer = 0

		Try
			Dim a As Attachment
			a = CType(obj, Attachment)
			' Fields are compared in the order FileName, Type, Size, ParType, ParentID, and the
			' first difference decides the result. For example, "a.doc" against "b.doc" is
			' negative without Type being examined. An argument of the wrong type, or a Nothing
			' FileName or Type, lands in the catch and yields 1.
			res = Me.FileName.CompareTo(a.FileName)
			If res <> 0 Then Return res

			res = Me.Type.CompareTo(a.Type)
			If res <> 0 Then Return res

			res = Me.Size.CompareTo(a.Size)
			If res <> 0 Then Return res

			res = Me.ParType.CompareTo(a.ParType)
			If res <> 0 Then Return res

			res = Me.ParentID.CompareTo(a.ParentID)
			If res <> 0 Then Return res
		Catch ex As Exception
			res = 1
		Finally
		End Try

		Return res
	End Function

	' Enumerations
	Public Enum ParentTypeEnum
		Task = 1
		Project = 4
	End Enum
End Class
