''' <summary>
''' Filters and sorts time entries in memory. Sort acts only on Day, ordering by EntryDate through
''' DayComparer. Any other field leaves the order unchanged, yet a descending request still reverses
''' it. Each filter builds a new collection holding the same entry objects whose ProjectID or UserID
''' matches, in their original order. The entity overloads only pass along the ID of the given
''' project or user. The project-and-user filters apply the project filter and then the user filter,
''' so for project 3 and user 7 only entries carrying both IDs remain.
''' </summary>
Public Class TimeEntryCollection
	Inherits EntityCollection

	Sub Sort(ByVal sortField As TimeEntryFields, ByVal isAscending As Boolean)
		Select Case sortField
			Case TimeEntryFields.Day
				MyBase.Sort(New DayComparer)
		End Select

		If Not isAscending Then MyBase.Reverse()
	End Sub

	Public Function GetTimeEntriesForProject(ByVal aiProjectID As Integer) As TimeEntryCollection
		Dim colResult As New TimeEntryCollection
		Dim objEntry As New TimeEntry

		For Each objEntry In Me
			If objEntry.ProjectID = aiProjectID Then colResult.Add(objEntry)
		Next

		Return colResult
	End Function

	Public Function GetTimeEntriesForProject(ByVal filterByProject As Project) As TimeEntryCollection
		Return Me.GetTimeEntriesForProject(filterByProject.ProjectID)
	End Function

	Public Function GetTimeEntriesForUser(ByVal aiUserID As Integer) As TimeEntryCollection
		Dim colResult As New TimeEntryCollection
		Dim objEntry As New TimeEntry

		For Each objEntry In Me
			If objEntry.UserID = aiUserID Then colResult.Add(objEntry)
		Next

		Return colResult
	End Function

	Public Function GetTimeEntriesForUser(ByVal filterByUser As User) As TimeEntryCollection
		Return Me.GetTimeEntriesForUser(filterByUser.UserID)
	End Function

	Public Function GetTimeEntriesForProjectAndUser(ByVal aiProjectID As Integer, ByVal aiUserID As Integer) As TimeEntryCollection
		Return Me.GetTimeEntriesForProject(aiProjectID).GetTimeEntriesForUser(aiUserID)
	End Function

	Public Function GetTimeEntriesForProjectAndUser(ByVal filterByProject As Project, ByVal filterByUser As User) As TimeEntryCollection
		Return Me.GetTimeEntriesForProject(filterByProject.ProjectID).GetTimeEntriesForUser(filterByUser.UserID)
	End Function

	Public Enum TimeEntryFields
		InitValue
		Day
		Category
		Project
		Hours
		Description
		Task
	End Enum

	Private NotInheritable Class DayComparer
		Implements IComparer

		Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim entryX As TimeEntry = CType(x, TimeEntry)
			Dim entryY As TimeEntry = CType(y, TimeEntry)

			Return entryX.EntryDate.CompareTo(entryY.EntryDate)
		End Function
	End Class
End Class
