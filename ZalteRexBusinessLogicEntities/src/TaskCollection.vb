' Holds Task entities and offers three services over them: in-place sorting by a chosen field,
' membership testing by TaskID, and filtering into a new collection. Sort maps a TaskFields value
' to one of the private comparer classes, runs the base sort with it, and then reverses the list
' when descending order is wanted. Exclude walks the tasks once, adds the matching ones to a fresh
' TaskCollection and leaves this one unchanged. Because Exclude returns a TaskCollection, filters
' can be chained.
Imports System.Collections


''' <summary>
''' Represents a collection for tasks.
''' </summary>
Public Class TaskCollection
    Inherits EntityCollection

    ''' <summary>
    ''' Each comparer below casts both arguments with CType, so an element that is not a Task raises
    ''' InvalidCastException during the sort. A Nothing element casts to Nothing and fails on member
    ''' access.
    ''' </summary>
    Private Class ProjectIDComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.ProjectID.CompareTo(yTask.ProjectID)
        End Function
    End Class

    Private Class TaskIDComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.TaskID.CompareTo(yTask.TaskID)
        End Function
    End Class

    Private Class DescriptionComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            ' String.CompareTo is culture-sensitive. A task whose own Description is Nothing
            ' throws when it is the left operand, while a Nothing on the right simply sorts first.
            Return xTask.Description.CompareTo(yTask.Description)
        End Function
    End Class

    Private Class DurationComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.EstDuration.CompareTo(yTask.EstDuration)
        End Function
    End Class

    Private Class CategoryComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            ' TaskFields.Category, not TaskFields.CategoryName, selects this comparer, which
            ' orders by the category's name.
            Return xTask.CategoryName.CompareTo(yTask.CategoryName)
        End Function
    End Class

    Private Class TitleComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.Title.CompareTo(yTask.Title)
        End Function
    End Class

    Private Class CompletionDateComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.EstCompletionDate.CompareTo(yTask.EstCompletionDate)
        End Function
    End Class

    Private Class StatusComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xTask As Task
            Dim yTask As Task

            xTask = CType(x, Task)
            yTask = CType(y, Task)

            Return xTask.StatusName.CompareTo(yTask.StatusName)
        End Function
    End Class

    ''' <summary>
    ''' The different fields to be sorted upon.
    ''' </summary>
    Public Enum TaskFields
        ''' <summary>
        ''' Only some of these members are handled by Sort, and only ProjectID, CategoryName,
        ''' Status, FromDate and ToDate are handled by Exclude.
        ''' </summary>
        InitValue
        Description
        EstCompletionDate
        IsOutOfScope
        EstDuration
        Category
        Title
        Status
        ProjectID
        CategoryName
        FromDate
        ToDate
        TaskID
    End Enum

    ''' <summary>
    ''' Soris the collection.
    ''' </summary>
    ''' <param name="sortField">Fields to be used for sorting.</param>
    ''' <param name="isAscending">Kind of sorting.</param>
    ''' <remarks>
    ''' If isAscending is set to true, the sorting is ascending, else it is descending.
    ''' </remarks>
    Public Sub Sort(ByVal sortField As TaskFields, ByVal isAscending As Boolean)
        ' Fields with no case here leave the order as it was. With isAscending False, such fields
        ' still reach Reverse, so the existing order is just flipped.
        Select Case sortField
            Case TaskFields.Description
                MyBase.Sort(New DescriptionComparer)
            Case TaskFields.EstCompletionDate
                MyBase.Sort(New CompletionDateComparer)
            Case TaskFields.EstDuration
                MyBase.Sort(New DurationComparer)
            Case TaskFields.Category
                MyBase.Sort(New CategoryComparer)
            Case TaskFields.Title
                MyBase.Sort(New TitleComparer)
            Case TaskFields.Status
                MyBase.Sort(New StatusComparer)
            Case TaskFields.ProjectID
                MyBase.Sort(New ProjectIDComparer)
            Case TaskFields.TaskID
                MyBase.Sort(New TaskIDComparer)
        End Select

        ' Descending order comes from reversing the ascending result. For example, durations 3, 1,
        ' 2 sort to 1, 2, 3 and become 3, 2, 1.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub

    ''' <summary>
    ''' Checks if a task is contained in the collection.
    ''' </summary>
    ''' <param name="objTask">Task object.</param>
    ''' <returns>True if the task is present, false if not.</returns>
    Public Overloads Function Contains(ByVal objTask As Object) As Boolean
        Dim tsk As Task

        ' CType passes Nothing through unchanged, so a Nothing argument returns False below. A
        ' non-Task argument throws instead.
        tsk = CType(objTask, Task)

        If tsk Is Nothing Then
            Return False
        End If

        For Each taskObject As Task In Me
            ' Membership is by TaskID, so a different Task instance carrying the same id counts as
            ' contained.
            If taskObject.TaskID = tsk.TaskID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Gets the elements of the collection that match the given filter.
    ''' </summary>
    ''' <param name="afilNum">The field to be used for filtering.</param>
    ''' <param name="afilVal">The field value on the basis of which the objects are to be filtered.</param>
    ''' <returns>A TaskCollection containing the matching tasks.</returns>
    Default Public ReadOnly Property Exclude(ByVal afilNum As TaskFields, ByVal afilVal As Object) As TaskCollection
        Get
            Dim item As Task
            Dim aitmTaskColl As New TaskCollection

            For Each item In Me
                ' The matching tasks are kept, not dropped. Any afilNum outside the five cases
                ' adds nothing, so the result is an empty collection.
                Select Case afilNum
                    Case TaskFields.ProjectID
                        ' afilVal is typed Object, so these comparisons are resolved at run time
                        ' by Visual Basic's late-bound operators. A value that cannot be converted
                        ' to the property's type raises an exception.
                        If afilVal = item.ProjectID Then
                            aitmTaskColl.Add(item)
                        End If
                    Case TaskFields.CategoryName
                        If afilVal = item.CategoryName Then
                            aitmTaskColl.Add(item)
                        End If
                    Case TaskFields.Status
                        If afilVal = item.StatusName Then
                            aitmTaskColl.Add(item)
                        End If
                    Case TaskFields.FromDate
                        ' Only the date part of EstCompletionDate is compared, so the task's time
                        ' of day is ignored. Applying FromDate and then ToDate to the result gives
                        ' an inclusive range in which both end days count.
                        If afilVal <= item.EstCompletionDate.Date Then
                            aitmTaskColl.Add(item)
                        End If
                    Case TaskFields.ToDate
                        If afilVal >= item.EstCompletionDate.Date Then
                            aitmTaskColl.Add(item)
                        End If
                End Select
            Next

            ' The result is always a new collection, possibly empty, even when every task matches.
            Return aitmTaskColl
        End Get
    End Property
End Class
