#Region "Imports"

Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Metadata

#End Region

#Region "Entity object"

''' <summary>
''' Abstract base for the domain entities. It gives each IDomainObject member a fixed default: no
''' holder, no parent, no children and no metadata. It also keeps a store of custom fields, keyed by
''' lower-cased name and checked against the metadata field list before each read or write.
''' </summary>
Public MustInherit Class Entity
    Inherits Solvetix.Core.PersistentObjectBase
    Implements IDomainObject, IComparable

#Region "Variables"

    ''' <summary>
    ''' Holds whatever was last assigned through ObjectStatus; nothing in this class changes it by
    ''' itself.
    ''' </summary>
    Private _objStatus As Solvetix.Core.Interfaces.InnerObjectStatusEnum
    ''' <summary>
    ''' Keys are lower-cased field names, so "Rate" and "RATE" share one slot; only names found in
    ''' the metadata field list are ever stored.
    ''' </summary>
    Private _customfields As Hashtable = New Hashtable
#End Region

#Region "ID As Object"

    ''' <summary>
    ''' Each subclass maps this onto its own primary-key property; EntityCollection.FindByID matches
    ''' entities by this value.
    ''' </summary>
    Public MustOverride Property ID() As Object Implements Solvetix.Core.Interfaces.IDomainObject.ID

#End Region

#Region "Enum EntityEnum"

    ''' <summary>
    ''' Project is 1 and Task is 2; WorkflowEntry.ObjectTypeEnum derives its values from these two
    ''' members.
    ''' </summary>
    Public Enum EntityEnum
        Project = 1
        Task = 2
    End Enum

#End Region

#Region "GetHolder As IDomainObjectList"

    ''' <summary>
    ''' Always Nothing: the entity keeps no reference to a list that holds it.
    ''' </summary>
    Public Function GetHolder() As Solvetix.Core.Interfaces.IDomainObjectList Implements Solvetix.Core.Interfaces.IDomainObject.GetHolder
        Return Nothing
    End Function

#End Region

#Region "HasChildrenOfType As Boolean"

    ''' <summary>
    ''' By default the entity reports no children of any type, which matches the empty
    ''' SupportedChildrenTypes list.
    ''' </summary>
    Public Overridable Function HasChildrenOfType(ByVal objectType As System.Type) As Boolean Implements IDomainObject.HasChildrenOfType
        Return False
    End Function

#End Region

#Region "ObjectStatus As InnerObjectStatusEnum"

    Public Overridable Property ObjectStatus() As Solvetix.Core.Interfaces.InnerObjectStatusEnum Implements Solvetix.Core.Interfaces.IDomainObject.ObjectStatus

        Get
            Return _objStatus
        End Get
        Set(ByVal Value As Solvetix.Core.Interfaces.InnerObjectStatusEnum)
            _objStatus = Value
        End Set

    End Property

#End Region

#Region "Parent As IDomainObject"

    ''' <summary>
    ''' The setter discards its value and the getter always returns Nothing, so assigning a parent
    ''' has no effect unless a subclass overrides this.
    ''' </summary>
    Public Overridable Property Parent() As Solvetix.Core.Interfaces.IDomainObject Implements Solvetix.Core.Interfaces.IDomainObject.Parent
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Solvetix.Core.Interfaces.IDomainObject)
        End Set
    End Property

#End Region

#Region "ParentType As Type"

    Public Overridable ReadOnly Property ParentType() As System.Type Implements Solvetix.Core.Interfaces.IDomainObject.ParentType
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "SupportedChildrenTypes As IList"

    ''' <summary>
    ''' Each read builds a new, empty, read-only list, so calling Add on the result throws
    ''' NotSupportedException.
    ''' </summary>
    Public Overridable ReadOnly Property SupportedChildrenTypes() As System.Collections.IList Implements Solvetix.Core.Interfaces.IDomainObject.SupportedChildrenTypes
        Get
            Dim a As New ArrayList
            Return ArrayList.ReadOnly(a)
        End Get
    End Property

#End Region

#Region "CompareTo As Integer"

    ''' <summary>
    ''' Returns 1 for any argument, even the entity itself, so sorting entities through this gives
    ''' no meaningful order.
    ''' </summary>
    Public Overridable Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return 1
    End Function

#End Region

#Region "MDEntityID As Integer"

    ''' <summary>
    ''' 0 means no metadata support: GetMDProperty and SetMDProperty throw while this stays 0, so a
    ''' subclass with custom fields must return its own non-zero id.
    ''' </summary>
    Public Overridable ReadOnly Property MDEntityID() As Integer Implements Solvetix.Core.Interfaces.IDomainObject.MDEntityID
        Get
            Return 0
        End Get
    End Property

#End Region

#Region "GetMDProperty (fieldName as string)"

    ''' <summary>
    ''' Three steps: the metadata check, then a case-insensitive search of the FieldName column in
    ''' MDService.RequestFieldsList(MDEntityID), then the stored value. Example: after
    ''' SetMDProperty("Color", x), GetMDProperty("COLOR") returns x.
    ''' </summary>
    Protected Overridable Function GetMDProperty(ByVal fieldName As String) As Object Implements IDomainObject.GetMDProperty
        If Me.MDEntityID = 0 Then
            Throw New MDServiceException("This entity does not support metadata operations")
        End If
        Dim bFound As Boolean = False
        Dim dr As DataRow
        ' The field list is requested again on every call and scanned row by row until the first
        ' match.
        For Each dr In MDService.RequestFieldsList(Me.MDEntityID).Rows
            If dr.Item("FieldName").ToLower = fieldName.ToLower Then
                bFound = True
                Exit For
            End If
        Next

        If Not bFound Then
            Throw New MDServiceException("Field '" & fieldName & "' is not in this entity custom fields list")
        End If
        ' A declared field that was never set returns Nothing, the same result as one explicitly
        ' set to Nothing.
        If _customfields.Contains(fieldName.ToLower) Then
            Return _customfields.Item(fieldName.ToLower)
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "SetMDProperty (fieldName as string, propertyValue as object)"

    ''' <summary>
    ''' Uses the same validation as GetMDProperty, written out a second time, so any change to the
    ''' matching rule must be made in both.
    ''' </summary>
    Protected Overridable Sub SetMDProperty(ByVal fieldName As String, ByVal propertyValue As Object) Implements IDomainObject.SetMDProperty
        If Me.MDEntityID = 0 Then
            Throw New MDServiceException("This entity does not support metadata operations")
        End If
        Dim bFound As Boolean = False
        Dim dr As DataRow
        For Each dr In MDService.RequestFieldsList(Me.MDEntityID).Rows
            If dr.Item("FieldName").ToLower = fieldName.ToLower Then
                bFound = True
                Exit For
            End If
        Next

        If Not bFound Then
            Throw New MDServiceException("Field '" & fieldName & "' is not in this entity custom fields list")
        End If

        ' Item assignment adds a new key or overwrites an existing one, so the last value set
        ' wins.
        _customfields.Item(fieldName.ToLower) = propertyValue

    End Sub

#End Region

#Region "CustomFieldByName (fieldName as string) As object"

    ''' <summary>
    ''' Default property, so callers can write entity("FieldName"); both accessors validate the
    ''' name, and an unknown name raises MDServiceException.
    ''' </summary>
    Default Public Overridable Property CustomFieldByName(ByVal fieldName As String) As Object
        Get
            Return GetMDProperty(fieldName)
        End Get
        Set(ByVal Value As Object)
            SetMDProperty(fieldName, Value)
        End Set
    End Property

#End Region

End Class

#End Region
