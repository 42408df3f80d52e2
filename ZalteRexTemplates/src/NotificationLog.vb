' Appends a plain-text entry for each mail attempt to a per-day log file under the configured
' NotificationLogPath. An empty path setting turns logging off. Any exception raised while writing
' is caught and dropped, so logging does not disturb the send that called it.
Imports System.IO
Imports System.Web.Mail
Imports ZalteRex.Common

Public Class NotificationLog

    Public Shared Sub WriteEntry(ByVal msg As MailMessage, ByVal time As DateTime, ByVal success As Boolean, Optional ByVal additionalInfo As String = "")
        Try
            Dim logFile As String = FileName(time)
            If logFile = "" Then
                Return
            End If
            ' AppendText creates the day's file if it is missing and appends to it otherwise. The
            ' Using block closes the file even when writing fails.
            Using s As StreamWriter = File.AppendText(logFile)
                s.WriteLine(Entry(msg, time, success, additionalInfo))
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Private Shared ReadOnly Property LogPath() As String
        Get
            Return Configuration.NotificationLogPath
        End Get
    End Property
    ''' <summary>
    ''' Gives one file per calendar day: the time formatted as year-month-day plus ".log", joined to
    ''' the log folder. An empty folder setting returns "", which WriteEntry treats as logging off.
    ''' </summary>
    Private Shared Function FileName(ByVal time As Date) As String
        If LogPath <> "" Then
            Return System.IO.Path.Combine(LogPath, time.ToString("yyyy-MM-dd") + ".log")
        Else
            Return ""
        End If

    End Function
    Private Shared Function Entry(ByVal msg As MailMessage, ByVal time As DateTime, ByVal success As Boolean, ByVal additionalInfo As String) As String
        Dim message As String
        message = String.Format("Message to {0} was sent ", msg.To)
        If success Then
            message = message + "successfully"
        Else
            message = message + "unsuccessfully"
        End If
        message = message + System.Environment.NewLine + "Message details:" + System.Environment.NewLine
        ' CStr formats the time with the current culture's date and time patterns.
        message = message + "Time: " + CStr(time) + System.Environment.NewLine
        message = message + "To: " + msg.To + System.Environment.NewLine
        message = message + "Subject: " + msg.Subject + System.Environment.NewLine
        If additionalInfo.Length > 0 Then
            message = message + "Additional information: " + System.Environment.NewLine + additionalInfo + System.Environment.NewLine
        End If

        Return message
    End Function
End Class
