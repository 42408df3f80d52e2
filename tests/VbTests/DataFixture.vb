Imports System.Data.SqlClient
Imports System.IO
Imports ZalteRex.Licensing

' Solvetix.Core.Configuration, the configuration sections and HttpContext.Current are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The running data path for the tests: a clean database made from the installer's CreateDB.sql through the
''' SQL Server stand-in (127.0.0.1:14330, see VbTests.dll.config), an initial-trial licence made at run time in a
''' temporary web root, and the SolvetixConfig and ZalteRexConfig sections read as the web application reads them.
''' </summary>
Public Class DataFixture
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Private Shared _ready As Boolean

    Public Shared Sub Ensure()
        SyncLock GetType(DataFixture)
            If _ready Then Return
            WebRootFileHelper.Root = Path.Combine(Path.GetTempPath(), "zxroot" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(WebRootFileHelper.Root)
            For Each folder In {"queries", "templates"}
                Dim src = Path.Combine(Repo, "ZalteRexWebGUI", folder)
                If Directory.Exists(src) Then
                    Directory.CreateDirectory(Path.Combine(WebRootFileHelper.Root, folder))
                    For Each f In Directory.GetFiles(src)
                        File.Copy(f, Path.Combine(WebRootFileHelper.Root, folder, Path.GetFileName(f)))
                    Next
                End If
            Next
            Dim lf As New LicFile()
            lf.Create()
            lf.Serial = SerialNo.Generate(SerialNo.SerialTypeEnum.InitialTrial)
            lf.InstallationDate = Date.Today
            lf.Person = "Test" : lf.Company = "Test Co" : lf.Email = "test@example.com" : lf.MaxUsersCount = "50"
            lf.LicenseLocation = Path.Combine(WebRootFileHelper.Root, "EasyLicense.config")
            lf.SignLicense()
            lf.SaveLicense()
            CreateDatabase("ZalteRexTest")
            ' Once System.Web is loaded (by any test), configuration reads go to the web application's path, so that is
            ' the web root, and the two sections are given to their handlers as the file holds them.
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", WebRootFileHelper.Root)
            Dim config As New Xml.XmlDocument()
            config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            Call New Solvetix.Core.SolvetixConfigSectionHanlder().Create(Nothing, Nothing, config.SelectSingleNode("/configuration/SolvetixConfig"))
            Call New ZalteRex.Common.EPConfigSectionHandler().Create(Nothing, Nothing, config.SelectSingleNode("/configuration/ZalteRexConfig"))
            _ready = True
        End SyncLock
    End Sub

    ' Runs the script as SqlHelper.ExecuteBatch does: batches end at lines holding only GO.
    Private Shared Sub CreateDatabase(name As String)
        Using conn As New SqlConnection("server=127.0.0.1,14330;Trusted_Connection=false;database=master;uid=sa;pwd=x;Pooling=false")
            conn.Open()
            Dim run = Sub(sql As String)
                          Using cmd As New SqlCommand(sql, conn)
                              cmd.ExecuteNonQuery()
                          End Using
                      End Sub
            run("DROP DATABASE IF EXISTS [" & name & "]")
            run("CREATE DATABASE [" & name & "]")
            Dim batch As New Text.StringBuilder()
            For Each line In File.ReadAllLines(Path.Combine(Repo, "ZalteRexDWizard", "src", "CreateDB.sql"))
                If line.Trim().ToUpperInvariant() = "GO" Then
                    run(batch.ToString().Replace("$(DatabaseName)", name))
                    batch.Clear()
                Else
                    batch.AppendLine(line)
                End If
            Next
        End Using
    End Sub
End Class

''' <summary>The FileHelper of the test configuration: files of the temporary web root.</summary>
Public Class WebRootFileHelper
    Implements Solvetix.Core.Interfaces.IFileHelper
    Public Shared Root As String

    Public Function GetFilePath(fileName As String) As String Implements Solvetix.Core.Interfaces.IFileHelper.GetFilePath
        Return Path.Combine(Root, fileName.TrimStart("\"c, "/"c).Replace("\"c, Path.DirectorySeparatorChar))
    End Function
End Class
