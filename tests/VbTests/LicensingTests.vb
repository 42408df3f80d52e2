Imports System.IO
Imports System.Security.Cryptography
Imports ZalteRex.Licensing

<Collection("Solvetix.Core.Configuration")>
Public Class LicensingTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new instance and so its own folder, which Dispose removes.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lic" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Unlike WebRootFileHelper, it combines the name as given, with no trimming of slashes.
    ''' </summary>
    Private Class WebRoot
        Implements Solvetix.Core.Interfaces.IFileHelper
        Private _dir As String
        Public Sub New(dir As String)
            _dir = dir
        End Sub
        Public Function GetFilePath(fileName As String) As String Implements Solvetix.Core.Interfaces.IFileHelper.GetFilePath
            Return Path.Combine(_dir, fileName)
        End Function
    End Class

    ''' <summary>
    ''' The licence is neither signed nor saved; SaveSigned does both.
    ''' </summary>
    Private Shared Function NewLicense(type As SerialNo.SerialTypeEnum, installed As Date) As LicFile
        Dim lf As New LicFile()
        lf.Create()
        lf.Serial = SerialNo.Generate(type)
        lf.InstallationDate = installed
        lf.Person = "Test" : lf.Company = "Test Co" : lf.Email = "test@example.com" : lf.MaxUsersCount = "5"
        Return lf
    End Function

    Private Function SaveSigned(lf As LicFile) As String
        Directory.CreateDirectory(_dir)
        ' The location is set before signing and saving, and its path is returned for reading
        ' back.
        lf.LicenseLocation = Path.Combine(_dir, "EasyLicense.config")
        lf.SignLicense()
        Assert.True(lf.SaveLicense())
        Return lf.LicenseLocation
    End Function

    <Fact>
    Public Sub GeneratedSerialChecksAndKeepsItsType()
        Dim s = SerialNo.Generate(SerialNo.SerialTypeEnum.InitialTrial)
        Assert.True(SerialNo.Check(s))
        Assert.Equal(SerialNo.SerialTypeEnum.InitialTrial, SerialNo.GetSerialType(s))
        Dim parts = s.Split("-"c)
        ' Appending "1" to the third dash-separated group must make Check fail.
        parts(2) &= "1"
        Assert.False(SerialNo.Check(String.Join("-", parts)))
    End Sub

    <Fact>
    Public Sub InitialTrialLicenseIsSignedSavedAndChecked()
        Dim file = SaveSigned(NewLicense(SerialNo.SerialTypeEnum.InitialTrial, Date.Today))
        ' A new LicFile with only the location set reads and verifies the saved file.
        Dim chk As New LicFile With {.LicenseLocation = file}
        Assert.True(chk.CheckLicense())
        Assert.Equal("5", chk.MaxUsersCount)
        Assert.Equal(Date.Today, chk.InstallationDate)
    End Sub

    <Fact>
    Public Sub TamperedLicenseIsRefused()
        Dim file = SaveSigned(NewLicense(SerialNo.SerialTypeEnum.InitialTrial, Date.Today))
        ' Changing maxusers after signing must break the signature check.
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("maxusers=""5""", "maxusers=""500"""))
        Assert.False(New LicFile With {.LicenseLocation = file}.CheckLicense())
    End Sub

    <Fact>
    Public Sub LicenseOfOtherTypeNeedsTheProductKey()
        Dim file = SaveSigned(NewLicense(SerialNo.SerialTypeEnum.Registered, Date.Today))
        ' Checking a Registered licence is expected to throw, of any exception type.
        Assert.ThrowsAny(Of Exception)(Function() New LicFile With {.LicenseLocation = file}.CheckLicense())
    End Sub

    <Fact>
    Public Sub ProtectorFollowsTheWebRootLicence()
        Dim file = SaveSigned(NewLicense(SerialNo.SerialTypeEnum.InitialTrial, Date.Today))
        Dim saved = Solvetix.Core.Configuration.FileHelper
        ' FileHelper is shared configuration, so it is restored in Finally.
        Solvetix.Core.Configuration.FileHelper = New WebRoot(_dir)
        Try
            Assert.IsType(Of TrialProtector)(New FeatureProtector().Protector)
            System.IO.File.Delete(file)
            ' With the licence file gone, building the protector throws LicenseViolationException.
            Assert.Throws(Of LicenseViolationException)(Function() New FeatureProtector().Protector)
        Finally
            Solvetix.Core.Configuration.FileHelper = saved
        End Try
    End Sub

    <Theory>
    <InlineData(SerialNo.SerialTypeEnum.InitialTrial, 3, 4)>
    <InlineData(SerialNo.SerialTypeEnum.Trial, 30, 0)>
    <InlineData(SerialNo.SerialTypeEnum.Registered, 400, 65535)>
    Public Sub DaysLeftFollowsSerialTypeAndInstallDate(type As SerialNo.SerialTypeEnum, daysAgo As Integer, expected As Integer)
        ' Expected: InitialTrial installed 3 days ago has 4 days left, Trial installed 30 days ago
        ' has 0, and Registered reports 65535.
        Assert.Equal(expected, LicenseManager.DaysLeft(NewLicense(type, Date.Today.AddDays(-daysAgo))))
    End Sub

    <Fact>
    Public Sub SignerReadsKeyPairAndStrongNamePublicKey()
        Dim key As New RSACryptoServiceProvider()
        Dim modulus = key.ExportParameters(False).Modulus
        ' The full private blob must yield the same modulus.
        Assert.Equal(modulus, New SNKReader.Signer(key.ExportCspBlob(True)).RSA.ExportParameters(True).Modulus)
        Dim pub = key.ExportCspBlob(False)
        ' VB gives the upper bound, so the array has pub.Length + 12 bytes: e.g. a 148-byte blob
        ' gives 160 bytes.
        Dim snk(pub.Length + 11) As Byte
        ' Three little-endian 4-byte integers fill bytes 0 to 11; the third holds the blob length,
        ' and the blob follows from byte 12.
        BitConverter.GetBytes(&H2400).CopyTo(snk, 0) : BitConverter.GetBytes(&H8004).CopyTo(snk, 4) : BitConverter.GetBytes(pub.Length).CopyTo(snk, 8)
        pub.CopyTo(snk, 12)
        Assert.Equal(modulus, New SNKReader.Signer(snk).RSA.ExportParameters(False).Modulus)
    End Sub
End Class
