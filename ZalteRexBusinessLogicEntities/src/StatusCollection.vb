Imports System
Imports System.Collections

''' <summary>
''' Represents a collection for statuses.
''' </summary>
Public Class StatusCollection
    Inherits EntityCollection

    ''' <summary>
    ''' Defines the parameters that can be taken as the sorting fields.
    ''' </summary>
    Public Enum StatusFields
        ''' <summary>
        ''' ProjectID is 0, the default of an unset StatusFields, and Sort has no Case for it,
        ''' so the default leaves the order unchanged. This enum is separate from
        ''' Status.StatusFields, which the Find methods take.
        ''' </summary>
        ProjectID
        Name
        Number
        Type
        InitValue
    End Enum

    ''' <summary>
    ''' Orders statuses by Name. DirectCast throws InvalidCastException if an element is not a
    ''' Status.
    ''' </summary>
    Private Class NameComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xStatus As Status
            Dim yStatus As Status

            xStatus = DirectCast(x, Status)
            yStatus = DirectCast(y, Status)

            Return xStatus.Name.CompareTo(yStatus.Name)
        End Function
    End Class

    Private Class NumberComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xStatus As Status
            Dim yStatus As Status

            xStatus = DirectCast(x, Status)
            yStatus = DirectCast(y, Status)

            Return xStatus.Number.CompareTo(yStatus.Number)
        End Function
    End Class

    ''' <summary>
    ''' Orders by StatusType, so statuses of the same type end up next to each other.
    ''' </summary>
    Private Class TypeComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xStatus As Status
            Dim yStatus As Status

            xStatus = DirectCast(x, Status)
            yStatus = DirectCast(y, Status)

            Return xStatus.StatusType.CompareTo(yStatus.StatusType)
        End Function
    End Class

    'Convenient functions for accessing members.

    ''' <summary>
    ''' Searches for a status by its id.
    ''' </summary>
    ''' <param name="aiID">the id to be searched for.</param>
    ''' <returns>Status object.</returns>
    Public Function FindStatusByID(ByVal aiID As Integer) As Status
        ' Returns the first status with this id. It returns Nothing when none matches or the
        ' collection is empty.
        For Each statObject As Status In Me
            If statObject.StatusID = aiID Then
                Return statObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a status by number.
    ''' </summary>
    ''' <param name="aiType">Type of status.</param>
    ''' <param name="aiNum">Number of status.</param>
    ''' <returns>The status object</returns>
    Public Function FindStatusByTypeAndNumber(ByVal aiType As Status.StatusFields, _
        ByVal aiNum As Integer) As Status
        ' And does not short-circuit, so both tests run for every element. Only the first
        ' match is returned, so a duplicate type and number pair hides later entries.
        For Each statObject As Status In Me
            If statObject.StatusType = aiType And statObject.Number = aiNum Then
                Return statObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches a status by its name and type.
    ''' </summary>
    ''' <param name="name">Status name.</param>
    ''' <param name="aiType">Status type.</param>
    ''' <returns>A status object.</returns>
    Public Function FindStatusByNameAndType(ByVal name As String, _
        ByVal aiType As Status.StatusFields) As Status
        For Each statObject As Status In Me

            ' In Visual Basic a Nothing string compares equal to "", so a Nothing name matches
            ' a status with an empty name.
            If statObject.StatusType = aiType And statObject.Name = name Then
                Return statObject
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches a status by its name and type.
    ''' </summary>
    ''' <param name="statName">Status name.</param>
    ''' <param name="statType">Status type.</param>
    ''' <returns>A status object.</returns>
    Public Function FindStatusByName(ByVal statName As String, _
        ByVal statType As Status.StatusFields) As Status

        Dim statObject As Status

        For Each statObject In Me
            ' Gives the same result as FindStatusByNameAndType. The two differ only in
            ' parameter names.
            If statObject.Name = statName And statType = statObject.StatusType Then
                Return statObject
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets all statuses in system.
    ''' </summary>
    ''' <returns>A status collection.</returns>
    Public ReadOnly Property GetAllStatuses() As StatusCollection
        Get
            ' Copies the references into a new collection. Adding to or removing from the
            ' result leaves this collection as it is.
            Dim statC As New StatusCollection
            Dim statObject As Status

            For Each statObject In Me
                statC.Add(statObject)
            Next

            Return statC

        End Get
    End Property

    ''' <summary>
    ''' Gets all the statuses applicable to a task.
    ''' </summary>
    ''' <returns>A status collection.</returns>
    Public ReadOnly Property GetTaskStatuses() As StatusCollection
        Get
            Dim statC As New StatusCollection
            Dim statObject As Status

            For Each statObject In Me
                ' The four filtered properties differ only in the StatusType they keep. A
                ' status of any other type is returned only by GetAllStatuses.
                If statObject.StatusType = Status.StatusFields.Task Then
                    statC.Add(statObject)
                End If
            Next

            Return statC

        End Get
    End Property

    ''' <summary>
    ''' Gets all statuses applicable to a bug.
    ''' </summary>
    ''' <returns>A status collection.</returns>
    Public ReadOnly Property GetBugStatuses() As StatusCollection
        Get
            Dim statC As New StatusCollection
            Dim statObject As Status

            For Each statObject In Me
                If statObject.StatusType = Status.StatusFields.Bug Then
                    statC.Add(statObject)
                End If
            Next

            Return statC

        End Get
    End Property

    ''' <summary>
    ''' Gets all statuses applicable to a request.
    ''' </summary>
    ''' <returns>A status collection.</returns>
    Public ReadOnly Property GetReqStatuses() As StatusCollection
        Get

            Dim statC As New StatusCollection
            Dim statObject As Status

            For Each statObject In Me
                If statObject.StatusType = Status.StatusFields.Request Then
                    statC.Add(statObject)
                End If
            Next

            Return statC

        End Get
    End Property

    ''' <summary>
    ''' Get all statuses applicable to a project.
    ''' </summary>
    ''' <returns>A status collection.</returns>
    Public ReadOnly Property GetProjStatuses() As StatusCollection
        Get
            Dim statC As New StatusCollection
            Dim statObject As Status

            For Each statObject In Me
                If statObject.StatusType = Status.StatusFields.Project Then
                    statC.Add(statObject)
                End If
            Next

            Return statC
        End Get
    End Property

    ''' <summary>
    ''' Sorts a status collection.
    ''' </summary>
    ''' <param name="sortField">Sorting field.</param>
    ''' <param name="isAscending">true if ascending, false for descending order.</param>
    Public Sub Sort(ByVal sortField As StatusFields, ByVal isAscending As Boolean)
        ' Only Name, Number and Type are sortable. ProjectID and InitValue leave the order
        ' unchanged.
        Select Case sortField
            Case StatusFields.Name
                MyBase.Sort(New NameComparer)
            Case StatusFields.Number
                MyBase.Sort(New NumberComparer)
            Case StatusFields.Type
                MyBase.Sort(New TypeComparer)
        End Select

        ' Reversal runs after the sort to give descending order. For an unhandled field it
        ' only reverses the current order.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub
End Class
