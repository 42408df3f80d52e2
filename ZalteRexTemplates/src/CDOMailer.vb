' Sends one HTML email through System.Web.Mail's SmtpMail for each IEmailer.SendEmail call. The
' sender, server and credentials used below are read from mailOptions after PopulateSMTPSettings
' is called with its fields. If the server is blank, the method returns without sending or
' logging. The %RECIPIENT% placeholder in the body is replaced with the respondent name, and SMTP
' authentication fields are added only when an account is set. Each attempt that reaches
' SmtpMail.Send is recorded in NotificationLog with its outcome.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.Mail
Imports ZalteRex.DataFacade
Imports Solvetix.Core.Mapping
Imports ZalteRex.DataFacade.Operations

''' <summary>
''' Sends notification email
''' </summary>
Public Class CDOMailer
    Implements ZalteRex.Common.IEmailer
    Protected Sub SendEmail(ByVal subject As String, ByVal message As String, ByVal respondent As String, ByVal email As String) Implements _
            Common.IEmailer.SendEmail
        Dim myMail As New MailMessage

        Dim mailOptions As New Options
        Dim op As DACUserOps
        op = DirectCast( _
            MapperRegistry.GetMapper(GetType(UserOptions)), _
            DACUserOps)

        With mailOptions

            ZalteRex.DataFacade.Operations.DACUserOps.PopulateSMTPSettings(.FromName, .FromAddress, .EmailServer, .EmailAccount, .EmailPassword)

        End With


        ' A blank server setting means mail is not configured, so the method returns before
        ' building the message and writes no log entry.
        If mailOptions.EmailServer.Trim = "" Then
            Exit Sub
        End If

        myMail.From = mailOptions.FromName & " <" & mailOptions.FromAddress & ">"
        myMail.Subject = subject

        With myMail
            .BodyFormat = MailFormat.Html
            .To = respondent + " <" & email & ">"
            ' Every occurrence of %RECIPIENT% is replaced, so "Dear %RECIPIENT%" sent to
            ' respondent "Sales Team" becomes "Dear Sales Team".
            .Body = Replace(message, "%RECIPIENT%", respondent)
        End With
        ' These CDO fields switch to sending over the network on port 25 with basic authentication
        ' (sendusing 2, smtpauthenticate 1), using the stored account and password. Without an
        ' account, the message goes to SmtpServer unauthenticated.
        If mailOptions.EmailAccount.Trim <> "" Then
            With myMail.Fields
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", mailOptions.EmailServer)
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", 25)
                .Add("http://schemas.microsoft.com/cdo/configuration/sendusing", 2)
                .Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", 1)
                .Add("http://schemas.microsoft.com/cdo/configuration/sendusername", mailOptions.EmailAccount)
                .Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", mailOptions.EmailPassword)
            End With
        End If

        SmtpMail.SmtpServer = mailOptions.EmailServer
        ' Send failures are not rethrown, so the caller gets no signal; the full exception text
        ' goes only to the notification log.
        Try
            SmtpMail.Send(myMail)
            NotificationLog.WriteEntry(myMail, Date.Now, True)
        Catch ex As Exception
            NotificationLog.WriteEntry(myMail, Date.Now, False, ex.ToString())
        End Try
    End Sub
End Class
