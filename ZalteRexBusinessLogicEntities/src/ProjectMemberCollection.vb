Imports System

''' <summary>
''' Represents a collection of project members.
''' </summary>
Public Class ProjectMemberCollection
    Inherits UserCollection

    ''' <summary>
    ''' Finds a project member by the id.
    ''' </summary>
    ''' <param name="userID">User's id as integer.</param>
    ''' <returns>ProjectMember object.</returns>
    Public Overloads Function FindByUserID(ByVal userID As Integer) As ProjectMember
        ' Every element is cast to ProjectMember as the loop runs. An element of another type
        ' ahead of the match throws InvalidCastException. The first match wins, and Nothing is
        ' returned if none matches.
        For Each user As ProjectMember In Me
            If user.UserID = userID Then
                Return user
            End If
        Next

        Return Nothing
    End Function

End Class
