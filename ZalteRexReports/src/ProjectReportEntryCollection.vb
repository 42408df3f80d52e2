' Typed list of report entries with field-based sorting, a filter by project membership and a
' duration total; the nested comparers cast both items to ProjectReportEntry, so the list must
' hold only entries.
Imports System.Drawing.Drawing2D
Public Class ProjectReportEntryCollection
    Inherits ArrayList


    Public Enum ProjectReportEntryFields
        InitValue = 0
        ProjectTitle = 1
        TotalDuration = 2
        ProjectID = 3
        Description = 4
    End Enum


    ''' <summary>
    ''' Only ProjectTitle and TotalDuration sort; for other fields the order is kept, yet a
    ''' descending request still reverses it.
    ''' </summary>
    Public Sub Sort(ByVal sortField As ProjectReportEntryFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case ProjectReportEntryFields.ProjectTitle
                MyBase.Sort(New ProjectTitleComparer)
            Case ProjectReportEntryFields.TotalDuration
                MyBase.Sort(New DurationComparer)
        End Select
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub

    Private NotInheritable Class ProjectTitleComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim p1, p2 As ProjectReportEntry
            p1 = x
            p2 = y
            Return p1.ProjectTitle.CompareTo(p2.ProjectTitle)
        End Function
    End Class


    Private NotInheritable Class DurationComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim p1, p2 As ProjectReportEntry
            p1 = x
            p2 = y
            Return p1.TotalDuration.CompareTo(p2.TotalDuration)
        End Function
    End Class

    ''' <summary>
    ''' As the default property, coll(id) filters by user ID rather than indexing; each entry's
    ''' Project is looked up on its first use.
    ''' </summary>
    Default Public ReadOnly Property ProjectsWithMembership(ByVal aiUserID As Integer) As ProjectReportEntryCollection
        Get
            Dim coll As New ProjectReportEntryCollection
            Dim ent As ProjectReportEntry
            For Each ent In Me
                If ent.Project.Members.Exists(aiUserID) Then
                    coll.Add(ent)
                End If
            Next
            Return coll
        End Get
    End Property

    Public ReadOnly Property TotalValue(ByVal aiValueType As ProjectReportEntryFields) As Object
        Get
            Dim enr As ProjectReportEntry
            Dim tot As Object
            Select Case aiValueType
                Case ProjectReportEntryFields.TotalDuration
                    For Each enr In Me
                        ' tot starts as Nothing, and late-bound Nothing + Decimal yields the
                        ' Decimal, so entries of 1.5 and 2 give 3.5 and an empty list returns
                        ' Nothing.
                        tot = tot + enr.TotalDuration
                    Next
                    Return tot
                Case Else
                    Throw New Exception("Cannot calculate total value for this field")
            End Select
        End Get
    End Property

End Class
