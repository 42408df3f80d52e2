''' <summary>
''' Keeps users in memory and matches them by UserID: Exists, Contains and Item compare UserID,
''' AddRange skips users already present, and Add ignores Nothing. Sort orders by user name, Enabled
''' or display name; other fields keep the current order, but a descending request still reverses
''' it. The default Exclude property keeps users whose RoleID text does not occur in the role
''' string, so "14" drops RoleIDs 1, 4 and 14. Customers keeps RoleID 4, and ExcludeCustomers keeps
''' the rest. GetDisplayNameList puts CRLF after each display name, returns a lone name without it,
''' and returns Nothing when the collection is empty.
''' </summary>
Public Class UserCollection
    Inherits EntityCollection

    Public Enum UserFields
        InitValue
        Name
        RoleName
        Status
        DisplayName
    End Enum

    Sub Sort(ByVal sortField As UserFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case UserFields.Name : MyBase.Sort(New NameComparer)
            Case UserFields.Status : MyBase.Sort(New StatusComparer)
            Case UserFields.DisplayName : MyBase.Sort(New DisplayNameComparer)
        End Select

        If Not isAscending Then MyBase.Reverse()
    End Sub

	Private NotInheritable Class NameComparer
		Implements IComparer

		Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim user1 As User = CType(x, User)
			Dim user2 As User = CType(y, User)

			Return user1.UserName.CompareTo(user2.UserName)
		End Function
	End Class

	Private NotInheritable Class DisplayNameComparer
		Implements IComparer

		Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim user1 As User = CType(x, User)
			Dim user2 As User = CType(y, User)

			Return user1.DisplayName.CompareTo(user2.DisplayName)
		End Function
	End Class

	Private NotInheritable Class StatusComparer
		Implements IComparer

		Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim user1 As User = CType(x, User)
			Dim user2 As User = CType(y, User)

			Return user1.Enabled.CompareTo(user2.Enabled)
		End Function
	End Class

    Public Function Exists(ByVal aobjUsr As User) As Boolean
        Dim objUser As User
        For Each objUser In Me
            If objUser.UserID = aobjUsr.UserID Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function Exists(ByVal aiUsrID As Integer) As Boolean
        Dim objUser As User
        For Each objUser In Me
            If objUser.UserID = aiUsrID Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function Contains(ByVal queryUser As User) As Boolean
        Dim u1, u2 As User
        u2 = queryUser

        If u2 Is Nothing Then Return False

        For Each u1 In Me
            If u1.UserID = u2.UserID Then Return True
        Next

        Return False
    End Function

    Public Overrides Sub AddRange(ByVal c As System.Collections.ICollection)
        Dim objUser As User

        For Each objUser In c
            If Not Me.Contains(objUser) Then Me.Add(objUser)
        Next
    End Sub

    Public ReadOnly Property Item(ByVal quser As User) As User
        Get
            Dim objU As User

            For Each objU In Me
                If objU.UserID = quser.UserID Then Return objU
            Next

            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Exclude(ByVal role As String) As UserCollection
        Get
            Dim objU As User
            Dim colResult As New UserCollection

            For Each objU In Me
                If InStr(role, CStr(objU.RoleID)) <= 0 Then colResult.Add(objU)
            Next

            Return colResult
        End Get
    End Property

    Public ReadOnly Property ExcludeCustomers() As UserCollection
        Get
            Return Me.Exclude("4")
        End Get
    End Property

    Public Function FindByName(ByVal userName As String) As User
        Dim objU As User

        For Each objU In Me
            If objU.UserName.ToLower = userName.ToLower Then Return objU
        Next
    End Function

    Public ReadOnly Property LimitByCount(ByVal userCount As Integer) As UserCollection
        Get
            Dim c As Integer = 1
            Dim result As New UserCollection
            Dim o As User
            For Each o In Me
                result.Add(o)
                c += 1
                If c > userCount Then Exit For
            Next

            Return result
        End Get
    End Property

	Public ReadOnly Property ExcludeDisabled() As UserCollection
		Get
			Dim colResult As New UserCollection
			Dim objUser As User

			For Each objUser In Me
				If objUser.Enabled = True Then
					colResult.Add(objUser)
                End If
            Next

            Return colResult
        End Get
    End Property

	Public ReadOnly Property Customers() As UserCollection
		Get
			Dim colResult As New UserCollection
			Dim objU As User

			For Each objU In Me
				If objU.RoleID = CDbl("4") Then colResult.Add(objU)
			Next

			Return colResult
		End Get
	End Property

    Public Function GetDisplayNameList() As String
        If Me.Count = 1 Then
            Return CType(CType(Me, ArrayList)(0), User).DisplayName
        End If
        Dim result As String
        Dim bu As User
        SyncLock Me.SyncRoot
            For Each bu In Me
                result = result & bu.DisplayName & vbCrLf
            Next
        End SyncLock

        Return result
    End Function

    Public Function GetDisplayNameListHTML() As String
        ' On an empty collection the list is Nothing, so an empty string is returned.
        Dim list As String = Me.GetDisplayNameList
        If list Is Nothing Then Return String.Empty
        Return list.Replace(vbCrLf, "<br>")
    End Function

    Public Shadows Sub Add(ByVal usr As User)
        If Not usr Is Nothing Then
            MyBase.Add(usr)
        End If
    End Sub
End Class
