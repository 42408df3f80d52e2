Imports System
Imports System.Configuration
Imports System.Web.Caching
Imports System.Web
Imports System.Reflection

Imports Solvetix.Core

''' <summary>
''' Settings shared by the whole application. Each field keeps its initializer until the section
''' sets it.
''' </summary>
Public Class Configuration
    ''' <summary>
    ''' Shared settings that EPConfigSectionHandler.Create fills from the custom section in element
    ''' order, with no locking, so readers see whatever the last applied element wrote. Mode and
    ''' Version are worked out on each read rather than stored.
    ''' </summary>
    Public Shared Emailer As IEmailer
    Public Shared ReadOnly Property Mode() As Solvetix.Core.Configuration.StorageModeEnum
        Get
            Return Solvetix.Core.Configuration.StorageMode
        End Get
    End Property

#Region "Properties"
    Public Shared ReadOnly Property Version() As String
        Get
            Dim asmName As AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName()
            Return Trim(asmName.Version.Major.ToString + "." + asmName.Version.Minor.ToString + "." + asmName.Version.Build.ToString)
        End Get
    End Property
    Public Shared ResourceProvider As IResourceProvider = Nothing
    Public Shared ResourceAssembly As Reflection.Assembly = Nothing

    ''' <summary>
    ''' Only the first CacheProvider element sets this, because later reads of the section keep an
    ''' existing provider.
    ''' </summary>
    Public Shared CacheProvider As ICacheProvider = Nothing
    Public Shared IsDemo As Boolean = False
    ''' <summary>
    ''' Stored from FirstDayOfWeek without a range check, so zero or negative integers can appear
    ''' here.
    ''' </summary>
    Public Shared FirstWeekDay As Integer = 1
    ''' <summary>
    ''' Taken as-is from the required mode attribute of Uploading. Its text is not checked.
    ''' </summary>
    Public Shared UploadMode As String = "db"
    ''' <summary>
    ''' This default gets a trailing backslash only when an Uploading element is read.
    ''' </summary>
    Public Shared RootFolder As String = "\attachments"
    Public Shared CommandFolder As String = ""
    Public Shared TemplateFolder As String = ""

    Public Shared ReportsXSLTFolder As String = ""
    Public Shared ReportsXSLTDisplay As String = "ReportDefault.xslt"
    Public Shared ReportsXSLTPrint As String = "ReportDefault.xslt"
    Public Shared ReportsXSLTCSV As String = "ReportCSV.xslt"

    Public Shared NotifyPath As String = ""
    Public Shared NotificationLogPath As String = ""

    Public Shared TaskListProjectNameTrimLength As Integer = 30
    Public Shared TaskListTaskNameTrimLength As Integer = 25

#End Region

End Class
