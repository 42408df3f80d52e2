' Holds one notification: its initiator, subject, HTML body and respondent collection. Send hands
' each enabled respondent's display name and address, together with the subject and message, to
' the configured Configuration.Emailer, and sends nothing when no emailer is set. When the
' constructor flag asks for it, every respondent sharing the initiator's UserID is removed before
' sending.
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common

Public Class MailInfo
    Private removeInitiatorFromRespondents As Boolean = False
    Public Property Initiator() As User
        Get
            Return _initiator
        End Get
        Set(ByVal value As User)
            _initiator = value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal value As String)
            _subject = value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property
    Public Property Respondents() As UserCollection
        Get
            Return _respondents
        End Get
        Set(ByVal value As UserCollection)
            _respondents = value
        End Set
    End Property
    Public Sub New(ByVal initiator As User, ByVal message As String, ByVal respondents As UserCollection, Optional ByVal removeInitiatorFromRespondents As Boolean = False)
        _initiator = initiator
        _message = message
        _respondents = respondents
        Me.removeInitiatorFromRespondents = removeInitiatorFromRespondents
    End Sub

    Public Sub New(ByVal initiator As User, ByVal subject As String, ByVal message As String, ByVal respondents As UserCollection, Optional ByVal removeInitiatorFromRespondents As Boolean = False)
        _subject = subject
        _initiator = initiator
        _message = message
        _respondents = respondents
        Me.removeInitiatorFromRespondents = removeInitiatorFromRespondents
    End Sub

    Private _initiator As User
    ''' <summary>
    ''' Field initializers run before either constructor body, so the constructor without a subject
    ''' keeps "Notification message".
    ''' </summary>
    Private _subject As String = "Notification message"
    Private _message As String
    Private _respondents As New UserCollection

    Public Sub Send()
        If removeInitiatorFromRespondents Then
            ' Removal changes the same collection that was passed to the constructor, since only
            ' its reference is stored.
            RemoveInitiator(Respondents)
        End If
        If Not Configuration.Emailer Is Nothing Then

            For Each respondent As User In Respondents
                If respondent.Enabled Then

                    Configuration.Emailer.SendEmail(Subject, Message, respondent.DisplayName, respondent.Email)

                End If
            Next
        End If
    End Sub

    Private Sub RemoveInitiator(ByVal respondentList As UserCollection)
        If Initiator Is Nothing Then
            Exit Sub
        End If
        ' Matches are collected first and removed in a second pass, so Respondents is not changed
        ' while For Each is walking it. Every entry with the initiator's UserID is removed, not
        ' just the first.
        Dim initiatorUsers As New UserCollection
        Dim respondent As User
        For Each respondent In Respondents
            If respondent.UserID = Initiator.UserID Then
                initiatorUsers.Add(respondent)
            End If
        Next
        For Each respondent In initiatorUsers
            Respondents.Remove(respondent)
        Next
    End Sub

End Class
