' Maps a row of NF_Actions to an entity that records an operation applied to a target. The target
' is stored as text: either a type name taken from an entity or a string supplied directly. ID and
' ActionID read and write the same integer field, so the mapper and generic entity code see one
' key.
Imports Solvetix.Core
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Attributes

<TableMapping("NF_Actions")> _
Public Class Action
	Inherits Entity
	Implements ICloneable

	Private _actionID As Integer
	Private _target As String = Nothing
	Private _operation As Operation = Operation.Add

	<PrimaryKeyMapping("ActionID")> _
	Public Property ActionID() As Object
		Get
			Return Me._actionID
		End Get
		Set(ByVal Value As Object)
			Me._actionID = CType(Value, Integer)
		End Set
	End Property

	<SimpleFieldMapping("Target")> _
	Public Property Target() As String
		Get
			Return Me._target
		End Get
		Set(ByVal Value As String)
			Me._target = Value
		End Set
	End Property

	<SimpleFieldMapping("Operation")> _
	Public Property Operation() As Operation
		Get
			Return Me._operation
		End Get
		Set(ByVal Value As Operation)
			Me._operation = Value
		End Set
	End Property

	Public Sub New()
	End Sub

	''' <summary>
	''' Only the runtime class name of the entity is kept, not its key, so every instance of one
	''' entity type produces the same Target.
	''' </summary>
	Public Sub New(ByVal target As Entity, ByVal operation As Operation)
		Me._target = target.GetType.Name.ToString
		Me._operation = operation
	End Sub

	Public Sub New(ByVal target As String, ByVal operation As Operation)
		Me._target = target
		Me._operation = operation
	End Sub

	Public Overrides Property ID() As Object
		Get
			Return Me.ActionID
		End Get
		Set(ByVal Value As Object)
			Me.ActionID = Value
		End Set
	End Property

	Public Function Clone() As Object Implements System.ICloneable.Clone

	End Function
End Class
