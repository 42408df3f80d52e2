Imports System
Imports System.Collections

''' <summary>
''' Represents a collection for projects.
''' </summary>
Public Class ProjectCollection
    Inherits EntityCollection

    Private Class NameComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xProject As Project
            Dim yProject As Project

            xProject = DirectCast(x, Project)
            yProject = DirectCast(y, Project)

            Return xProject.Name.CompareTo(yProject.Name)
        End Function
    End Class

    Private Class CompletionDateComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xProject As Project
            Dim yProject As Project

            xProject = DirectCast(x, Project)
            yProject = DirectCast(y, Project)

            Return xProject.EstCompletionDate.CompareTo(yProject.EstCompletionDate)
        End Function
    End Class

    Private Class DurationComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xProject As Project
            Dim yProject As Project

            xProject = DirectCast(x, Project)
            yProject = DirectCast(y, Project)

            Return xProject.EstDuration.CompareTo(yProject.EstDuration)
        End Function
    End Class

    ''' <summary>
    ''' Orders by StatusName text, so the order follows the names, not StatusNumber.
    ''' </summary>
    Private Class StatusComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xProject As Project
            Dim yProject As Project

            xProject = DirectCast(x, Project)
            yProject = DirectCast(y, Project)

            Return xProject.StatusName.CompareTo(yProject.StatusName)
        End Function
    End Class

    ''' <summary>
    ''' The different fields to be sorted upon.
    ''' </summary>
    Public Enum ProjectFields
        ''' <summary>
        ''' InitValue is 0, the default of an unset ProjectFields. ManagerUserName has no
        ''' comparer, so Sort leaves the order unchanged for it, as it does for InitValue.
        ''' </summary>
        InitValue
        Name
        ManagerUserName
        CompletionDate
        Duration
        Status
    End Enum

    ''' <summary>
    ''' Finds a project by a particular id.
    ''' </summary>
    ''' <param name="aiID">The ID of the project.</param>
    ''' <returns>The project object if found, else null.</returns>
    ''' <remarks>
    ''' This function is used to return a projecct by the
    ''' id specified. If there is no project by that id, nothing
    ''' is returned. It is highly recommended that the return
    ''' value of this function be checked before accessing any
    ''' property on the object.
    ''' </remarks>
    Public Function FindProjectByID(ByVal aiID As Integer) As Project
        ' Returns the first project with this id. Any duplicates after it are never reached.
        For Each projObject As Project In Me
            If projObject.ProjectID = aiID Then
                Return projObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a project by a particular name.
    ''' </summary>
    ''' <param name="astrName">The name of the project.</param>
    ''' <returns>The project object if found, else null.</returns>
    ''' <remarks>
    ''' This function is used to return a projecct by the
    ''' name specified. If there is no project by that name, nothing
    ''' is returned. It is highly recommended that the return
    ''' value of this function be checked before accessing any
    ''' property on the object.
    ''' </remarks>
    Public Function FindProjectByName(ByVal astrName As String) As Project
        For Each projObject As Project In Me
            ' ToLower makes the match ignore case, using the current culture. A Nothing
            ' astrName, or a project with a Nothing Name, throws NullReferenceException.
            If projObject.Name.ToLower() = astrName.ToLower() Then
                Return projObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts the ojects in the collection on the basis sort field.
    ''' </summary>
    ''' <param name="sortField">The sort field to be used.</param>
    ''' <param name="isAscending">Soring order.</param>
    ''' <remarks>
    ''' If isAscending is set to false, then the collection is sorted based in the
    ''' descending order of sort field.
    ''' Valid sort fields are Name, CompletionDate, Duration and Status. 
    ''' </remarks>
    Public Sub Sort(ByVal sortField As ProjectFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case ProjectFields.Name
                MyBase.Sort(New NameComparer)
            Case ProjectFields.CompletionDate
                MyBase.Sort(New CompletionDateComparer)
            Case ProjectFields.Duration
                MyBase.Sort(New DurationComparer)
            Case ProjectFields.Status
                MyBase.Sort(New StatusComparer)
        End Select

        ' Descending order is the ascending result reversed. With an unhandled field, only the
        ' existing order is reversed.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub

    ''' <summary>
    ''' Gets the projects excluding the completed ones.
    ''' </summary>
    ''' <value>No value is passed to the property.</value>
    ''' <returns>A ProjectCollection containing noncomplete projects.</returns>
    ''' <remarks>
    ''' When this property is called, it returns projects excluding the ones marked
    ''' completed.
    ''' </remarks>
    Public ReadOnly Property ExcludeCompleted() As ProjectCollection
        Get
            Dim item As Project
            Dim aitmProjColl As New ProjectCollection

            For Each item In Me
                ' Keeps every project whose StatusNumber is any value other than 2. The result
                ' is a new collection, and this one is not changed.
                If item.StatusNumber <> 2 Then
                    aitmProjColl.Add(item)
                End If
            Next

            Return aitmProjColl
        End Get
    End Property
End Class
