Imports Solvetix.Core
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Attributes

''' <summary>
''' Maps one row of TT_Categories to an entity with an abbreviation, a name, an estimated duration
''' and an owning project ID. CategoryID is the primary key, and the overridden ID reads and writes
''' it. The decimal duration is stored as is, while EstDurationInt supplies the rounded value shown
''' as "EstDuration".
''' </summary>
<TableMapping("TT_Categories")> _
Public Class Category
	Inherits Entity
	Implements ICloneable

	Private _abbreviation As String
	Private _categoryID As Integer
	Private _estDuration As Decimal
	Private _name As String
	Private _projectID As Integer

	Sub New()
	End Sub
	''' <summary>
	''' CategoryID and ProjectID stay 0.
	''' </summary>
	Sub New(ByVal newAbbrev As String, ByVal newName As String, ByVal newEstDur As Decimal)
		_abbreviation = newAbbrev
		_name = newName
		_estDuration = newEstDur
	End Sub

	<DisplayName("Abbreviation")> <SimpleFieldMapping("Abbreviation")> _
	Public Property Abbreviation() As String
		Get
			Return _abbreviation
		End Get
		Set(ByVal Value As String)
			_abbreviation = Value
		End Set
	End Property

	<PrimaryKeyMapping("CategoryID")> <DisplayName("CategoryID")> _
	Public Property CategoryID() As Integer
		Get
			Return _categoryID
		End Get
		Set(ByVal Value As Integer)
			_categoryID = Value
		End Set
	End Property

	''' <summary>
	''' This has a field mapping but no DisplayName. The "EstDuration" display label sits on
	''' EstDurationInt, so users see the rounded integer while the database keeps the decimal.
	''' </summary>
	<SimpleFieldMapping("EstDuration")> _
	Public Property EstDuration() As Decimal
		Get
			Return _estDuration
		End Get
		Set(ByVal Value As Decimal)
			_estDuration = Value
		End Set
	End Property

	''' <summary>
	''' Convert.ToInt32 rounds half to even, so 2.5 shows as 2 and 3.5 shows as 4.
	''' </summary>
	<DisplayName("EstDuration")> _
	Public ReadOnly Property EstDurationInt() As Integer
		Get
			' A duration outside the Integer range makes Convert.ToInt32 throw an
			' OverflowException instead of clamping.
			Return Convert.ToInt32(_estDuration)
		End Get
	End Property

	<SimpleFieldMapping("Name")> <DisplayName("Name")> _
	Public Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal Value As String)
			_name = Value
		End Set
	End Property

	<SimpleFieldMapping("ProjectID")> <DisplayName("ProjectID")> _
	Public Property ProjectID() As Integer
		Get
			Return _projectID
		End Get
		Set(ByVal Value As Integer)
			_projectID = Value
		End Set
	End Property

	Public Overrides Property ID() As Object
		Get
			Return Me.CategoryID
		End Get
		Set(ByVal Value As Object)
			' A value that cannot be converted to Integer throws.
			Me.CategoryID = CType(Value, Integer)
		End Set
	End Property

	''' <summary>
	''' CategoryID is not copied. The clone has ID 0 and saves as a separate row.
	''' </summary>
	Public Function Clone() As Object Implements System.ICloneable.Clone
		Dim result As New Category
		With result
			.Abbreviation = Me.Abbreviation
			.Name = Me.Name
			.EstDuration = Me.EstDuration
			' ProjectID is copied, so the clone belongs to the same project as the original.
			.ProjectID = Me.ProjectID
		End With

		Return result
	End Function

End Class
