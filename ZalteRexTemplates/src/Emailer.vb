' Gathers the users to notify into the _users array, skipping disabled users, the logged-in user
' and anyone whose UserID is already in the array, and then runs DoSend on the calling thread.
' DoSend clears the stored message and sets every array slot to Nothing. The array keeps its
' length until the next NotifyUsers call overwrites it from index zero.
Imports System.Threading
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common

Public Class Emailer
    Private _th As Thread
    Private _users() As User
    Private _msg As String

    Protected Sub DoSend()
        For Each recipient As User In _users
            If Not Configuration.Emailer Is Nothing Then
            End If
        Next

        _msg = ""
        ' Array.Clear keeps the length and fills each slot with Nothing, which is why the
        ' duplicate check in NotifyUsers skips Nothing entries.
        Array.Clear(_users, LBound(_users), _users.Length)
    End Sub

    Public Sub NotifyUsers(ByVal loggedUser As User, ByVal astrMsg As String, ByVal users As UserCollection)
        _msg = astrMsg
        Dim ua As Integer
        For Each recipient As User In users

            Dim bFound As Boolean = False
            If (_users IsNot Nothing) Then
                For Each u2 As User In _users
                    If u2 IsNot Nothing AndAlso recipient.UserID = u2.UserID Then
                        bFound = True
                        Exit For
                    End If

                Next
            End If

            If Not recipient Is Nothing Then
                ' loggedUser must not be Nothing, because And evaluates every operand. For
                ' example, users A, the logged-in user, and A again give _users = {A} and ua = 1.
                If (recipient.Enabled And Not bFound And recipient.UserID <> loggedUser.UserID) Then
                    ua += 1
                    ReDim Preserve _users(ua - 1)
                    _users(ua - 1) = recipient
                End If
            End If

        Next
        If (ua > 0) Then
            Dim as1 As New ThreadStart(AddressOf DoSend)
            _th = New Thread(as1)
            _th.Name = "email to " & UBound(_users) + 1 & "users"
            _th.IsBackground = False
            DoSend()
        End If
    End Sub
End Class
