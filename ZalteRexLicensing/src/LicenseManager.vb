Imports System.Configuration

#Region " Code from TimeTracker Professional"
''' <summary>
''' Reports demo mode and how many days a trial serial has left, measured from the license
''' installation date.
''' </summary>
Public Class LicenseManager

    ''' <summary>
    ''' Any non-empty value for "demo", including text such as "false", counts as demo mode.
    ''' </summary>
    Public Overloads Shared ReadOnly Property IsDemo() As Boolean
        Get
            If Not ConfigurationSettings.AppSettings("demo") Is Nothing Then
                If Not ConfigurationSettings.AppSettings("demo") = "" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Whole days since installation, truncated. Installed 3 days ago gives 7 - 3 = 4. An
    ''' installation date in the future, or more than 7 days ago, gives 0.
    ''' </summary>
    Private Shared Function GetDaysBeforeExpInitial(ByVal dtInst As Date) As Integer
        Dim dtCur As Date
        dtCur = Now()
        If dtCur.Subtract(dtInst).Days >= 0 And dtCur.Subtract(dtInst).Days <= 7 Then
            Return 7 - dtCur.Subtract(dtInst).Days
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same calculation with a 23-day window; for example, 10 days after installation gives 13.
    ''' </summary>
    Private Shared Function GetDaysBeforeExpTrial(ByVal dtInst As Date) As Integer
        Dim dtCur As Date
        dtCur = Now()
        If dtCur.Subtract(dtInst).Days >= 0 And dtCur.Subtract(dtInst).Days <= 23 Then
            Return 23 - dtCur.Subtract(dtInst).Days
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same calculation with a 90-day window; for example, 30 days after installation gives 60.
    ''' </summary>
    Private Shared Function GetDaysBefore90ExpTrial(ByVal dtInst As Date) As Integer
        Dim dtCur As Date
        dtCur = Now()
        If dtCur.Subtract(dtInst).Days >= 0 And dtCur.Subtract(dtInst).Days <= 90 Then
            Return 90 - dtCur.Subtract(dtInst).Days
        End If
        Return 0
    End Function

#Region "FR-LIC-08  Should calculate number of days before Application Expire for non Standard Serial No."

    ''' <summary>
    ''' The window is chosen from the serial prefix. Every type without a trial window, Registered
    ''' included, gets the fixed value 65535.
    ''' </summary>
    Public Shared ReadOnly Property DaysLeft(ByVal lcFile As LicFile) As Integer
        Get
            Dim sttype As SerialNo.SerialTypeEnum = SerialNo.GetSerialType(lcFile.Serial)
            Select Case sttype
                Case SerialNo.SerialTypeEnum.InitialTrial
                    Return GetDaysBeforeExpInitial(lcFile.InstallationDate)
                Case SerialNo.SerialTypeEnum.Trial
                    Return GetDaysBeforeExpTrial(lcFile.InstallationDate)
                Case SerialNo.SerialTypeEnum.NinetyDayTrial
                    Return GetDaysBefore90ExpTrial(lcFile.InstallationDate)
                Case Else ' SerialType.Registered
                    Return 65535
            End Select
        End Get
    End Property
#End Region

End Class
#End Region
