Imports Solvetix.Core
Imports Solvetix.Core.Configuration

''' <summary>
''' Builds and checks four-part, dash-separated serials in which the third and fourth parts are
''' checksums computed from the first two. All parts are written in base 36 using the digits 0-9 and
''' A-Z.
''' </summary>
Public Class SerialNo
    ''' <summary>
    ''' The prefix for the type is read as a base-36 number. The hash of a fresh GUID becomes the
    ''' second part. The checks are |pre+gd|\5 and |pre-gd|\7. For example, with pre = 100 and
    ''' gdPart = 30, chk1 = 130\5 = 26 ("Q") and chk2 = 70\7 = 10 ("A"). Because Check recomputes
    ''' these two values from the first two parts, the formulas here and in Check must stay
    ''' identical.
    ''' </summary>
    Public Shared Function Generate(ByVal seed As SerialTypeEnum) As String
        Dim strSerPref As String
        Dim gd As Guid
        gd = Guid.NewGuid()
        ' NotSerialized has no case here, so strSerPref stays Nothing and ConvertTo2Base fails
        ' when it reads its Length.
        Select Case seed
            Case SerialTypeEnum.Registered
                strSerPref = "LGEA"
            Case SerialTypeEnum.Customers
                strSerPref = "LGEW"
            Case SerialTypeEnum.Trial
                strSerPref = "LGED"
            Case SerialTypeEnum.InitialTrial
                strSerPref = "LGEG"
            Case SerialTypeEnum.NinetyDayTrial
                strSerPref = "LGEH"
        End Select
        Dim pre As Long
        pre = ConvertTo2Base(strSerPref)
        Dim gdPart As Long
        gdPart = GUID2Int(gd)
        Dim chk1, chk2 As Long
        chk1 = (pre + gdPart)
        ' Every value handed to ConvertTo36Base here is non-negative, which keeps each digit
        ' within 0-35.
        chk1 = Math.Abs(chk1) \ 5

        chk2 = (pre - gdPart)
        chk2 = Math.Abs(chk2) \ 7

        Return ConvertTo36Base(pre) & "-" & ConvertTo36Base(gdPart) & "-" & ConvertTo36Base(chk1) & "-" & ConvertTo36Base(chk2)
    End Function
    ''' <summary>
    ''' The value is only embedded in the serial and never recomputed from a GUID, so the hash does
    ''' not need to be reproducible.
    ''' </summary>
    Private Shared Function GUID2Int(ByVal gd As Guid) As Integer

        Dim code As Integer = Math.Abs(gd.ToString().GetHashCode())

        Return code

    End Function

    ''' <summary>
    ''' Splits on "-" and decodes the first four parts; any parts after the fourth are ignored. It
    ''' then recomputes both checksums. For example, "2S-U-Q-A" passes: 2S = 100 and U = 30, so Q =
    ''' 26 = 130\5 and A = 10 = 70\7.
    ''' </summary>
    Public Shared Function Check(ByVal strSer As String) As Boolean
        Dim aSerClauses() As String = Split(strSer, "-")
        Dim a, b As Long
        Dim c, d As Integer
        ' Fewer than four parts raises IndexOutOfRangeException. A decoded check too large for
        ' Integer raises OverflowException on assignment to c or d. Both are treated as an invalid
        ' serial.
        Try
            a = ConvertTo2Base(aSerClauses(0))
            b = ConvertTo2Base(aSerClauses(1))
            c = ConvertTo2Base(aSerClauses(2))
            d = ConvertTo2Base(aSerClauses(3))
        Catch
            Return False
        End Try
        ' Lowercase letters decode to different values than uppercase ones, so only serials in the
        ' uppercase form produced by Generate pass.
        If Not c = (Math.Abs(a + b) \ 5) Then
            Return False
        End If
        If Not d = (Math.Abs(a - b) \ 7) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the first part is compared, case-sensitively, against the same prefixes Generate emits.
    ''' This is how FeatureProtector and LicenseManager decide which limits apply.
    ''' </summary>
    Public Shared Function GetSerialType(ByVal strSer As String) As SerialTypeEnum
        Dim aSerClauses() As String = Split(strSer, "-")
        Select Case aSerClauses(0)
            Case "LGEA"
                Return SerialTypeEnum.Registered
            Case "LGEW"
                Return SerialTypeEnum.Customers
            Case "LGED"
                Return SerialTypeEnum.Trial
            Case "LGEG"
                Return SerialTypeEnum.InitialTrial
            Case "LGEH"
                Return SerialTypeEnum.NinetyDayTrial
        End Select
    End Function

    ''' <summary>
    ''' Despite its name, this reads the string as a base-36 number, with the rightmost character as
    ''' the lowest digit. For example, "2S" = 2*36 + 28 = 100. An empty string gives 0.
    ''' </summary>
    Private Shared Function ConvertTo2Base(ByVal strN As String) As Long
        Dim i As Integer
        Dim A As Integer
        Dim pow As Integer
        Dim aiNum As Long

        For i = strN.Length - 1 To 0 Step -1
            A = Char2Int(strN.Chars(i))
            ' Math.Pow returns Double, so each step is computed in floating point and converted
            ' back to Long.
            aiNum = aiNum + A * Math.Pow(36, pow)
            pow = pow + 1
        Next
        Return aiNum
    End Function

    ''' <summary>
    ''' Digits map to 0-9 and letters use Asc - 55, so 'A' gives 10 and 'Z' gives 35. Other
    ''' characters are not rejected; they simply produce values outside that range.
    ''' </summary>
    Private Shared Function Char2Int(ByVal c As Char) As Integer
        If Char.IsDigit(c) Then
            Return Convert.ToInt32(c.ToString())
        Else
            Return Asc(c) - 55
        End If
    End Function

    ''' <summary>
    ''' The inverse of Char2Int: 0-9 become digit characters and 10-35 become 'A'-'Z' via Chr(55 +
    ''' c).
    ''' </summary>
    Private Shared Function Int2Char(ByVal c As Integer) As Char
        If c >= 0 And c <= 9 Then
            Return CType(c.ToString(), Char)
        Else
            Return Chr(55 + c)
        End If
    End Function

    ''' <summary>
    ''' Recurses on the quotient so that higher digits are emitted first. For example, 100 gives
    ''' remainder 28 ("S") and quotient 2 ("2"), producing "2S". Zero yields "0", because real36
    ''' stays Nothing and concatenates as empty.
    ''' </summary>
    Private Shared Function ConvertTo36Base(ByVal aiNum As Long) As String
        Dim A As Long
        Dim reminder As Long
        Dim real36 As String
        reminder = aiNum Mod 36
        A = aiNum \ 36
        If Not A = 0 Then
            real36 = ConvertTo36Base(A)
        End If
        Return real36 & Int2Char(CType(reminder, Integer))
    End Function

    Public Enum SerialTypeEnum
        Registered
        Customers
        Trial
        InitialTrial
        NinetyDayTrial
        ''' <summary>
        ''' Neither Generate nor GetSerialType associates a prefix with this value.
        ''' </summary>
        NotSerialized
    End Enum

End Class

#Region " Code from TimeTracker Professional"
''' <summary>
''' All three constructors put the same fixed text in front of the message. The inner overload keeps
''' the original failure as InnerException.
''' </summary>
Public Class LicenseViolationException
    Inherits Exception
    Sub New()
        MyBase.New("License file is not valid")
    End Sub
    Sub New(ByVal message As String)
        MyBase.New("License file is not valid: " + message)
    End Sub
    Sub New(ByVal inner As Exception)
        MyBase.New("License file is not valid", inner)
    End Sub
End Class

''' <summary>
''' Holds two license files, the main one and the customer one, whose paths are resolved through
''' FileHelper. Every read of LicFile or CustLicFile reloads and re-verifies the file, so each
''' derived property below can hit the disk and throw.
''' </summary>
Public Class FeatureProtector

#Region "FR-LIC-01  Should be able to decode file using key and get user information for which this file is copiled and installed"

    Private _licfile As LicFile
    Private _CustLicFile As LicFile
    ''' <summary>
    ''' Only the paths are set here; no file is read until a property is accessed.
    ''' </summary>
    Public Sub New()
        _licfile = New LicFile
        _licfile.LicenseLocation = FileHelper.GetFilePath("EasyLicense.config")
        _CustLicFile = New LicFile()
        _CustLicFile.LicenseLocation = FileHelper.GetFilePath("CustomerLicense.config")
    End Sub
    Public ReadOnly Property SerialType() As ZalteRex.Licensing.SerialNo.SerialTypeEnum
        Get
            Return ZalteRex.Licensing.SerialNo.GetSerialType(SerialNo)
        End Get
    End Property
    ''' <summary>
    ''' CheckLicense returning False, for example on a bad signature or a missing maxusers
    ''' attribute, does not throw, so the instance is returned anyway. Only exceptions are converted
    ''' into LicenseViolationException.
    ''' </summary>
    Public Property LicFile() As LicFile
        Get
            Try
                _licfile.CheckLicense()
            Catch ex As Exception
                ' After a failure the field is Nothing, so the next read throws
                ' NullReferenceException inside the Try. That is wrapped again, meaning every
                ' later read keeps failing.
                _licfile = Nothing
                Throw New LicenseViolationException(ex)
            End Try
            Return _licfile
        End Get
        Set(ByVal Value As LicFile)
            ' Value is verified against its own LicenseLocation and is stored only when
            ' verification succeeds; otherwise the current file is kept.
            If Value.CheckLicense Then
                _licfile = Value
            End If
        End Set
    End Property
    Public Property CustLicFile() As LicFile
        Get
            Try
                _CustLicFile.CheckLicense()
            Catch ex As Exception
                _CustLicFile = Nothing
                Throw New LicenseViolationException(ex)
            End Try
            Return _CustLicFile
        End Get
        Set(ByVal Value As LicFile)
            If Value.CheckLicense Then
                _CustLicFile = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Each read goes through the LicFile getter, so the file is reloaded and
    ''' LicenseViolationException can escape.
    ''' </summary>
    Public ReadOnly Property SerialNo() As String
        Get
            Return LicFile.Serial
        End Get
    End Property

    Public ReadOnly Property MaxUsersCount() As Integer
        Get
            ' The attribute is a string converted implicitly to Integer, so empty or non-numeric
            ' text throws InvalidCastException.
            Return LicFile.MaxUsersCount
        End Get
    End Property

    Public ReadOnly Property MaxCustomerCount() As Integer
        Get
            Try
                ' The catch also covers conversion failures and unverified files, so any problem
                ' yields -1.
                Return CustLicFile.MaxUsersCount
            Catch ex As Exception
                '' if there is not CustomerLicense.config file or node attribute for specific version return -1 
                Return -1
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Returns brace-wrapped placeholder tokens instead of numbers on failure. An empty maxusers
    ''' attribute, which is also what an unverified file reports, gives the corrupted token. An
    ''' exception gives the not-found token. Each CustLicFile access reloads the file, so this can
    ''' read it twice.
    ''' </summary>
    Public ReadOnly Property MaxCustomerCountStr() As String
        Get
            Try
                If CustLicFile.MaxUsersCount = "" Then
                    Return "{INFO_LIC_LIMACCESS_FILE_CORRUPTED}"
                Else
                    Return CustLicFile.MaxUsersCount
                End If
            Catch ex As Exception
                Return "{INFO_LIC_LIMACCESS_FILE_NOT_FOUND}"
            End Try

        End Get
    End Property

#End Region

#Region "FR-LIC-02 Should define member functions/npteries to check features available for current serial No"

    Public ReadOnly Property Protector() As IProtector
        Get
            Dim ser As String
            ' Reading SerialNo loads the main license file; the Select below reads it a second
            ' time.
            ser = SerialNo
            ' make sure the serial has correpts signature
            Dim c As String
            Try
                ' A serial shorter than four characters cannot carry a full prefix and is
                ' rejected.
                c = ser.Chars(3)
            Catch
                Throw New LicenseViolationException
            End Try

            ' Registered maps to RegisteredProtector and the three trial types map to
            ' TrialProtector. Customers, NotSerialized and anything else throw, so DemoProtector
            ' is never returned here.
            Select Case ZalteRex.Licensing.SerialNo.GetSerialType(SerialNo)
                Case ZalteRex.Licensing.SerialNo.SerialTypeEnum.Registered
                    Return New RegisteredProtector()
                Case ZalteRex.Licensing.SerialNo.SerialTypeEnum.InitialTrial, ZalteRex.Licensing.SerialNo.SerialTypeEnum.Trial, ZalteRex.Licensing.SerialNo.SerialTypeEnum.NinetyDayTrial
                    Return New TrialProtector()
                Case Else
                    Throw New LicenseViolationException
            End Select

        End Get

    End Property
#End Region
End Class

''' <summary>
''' Enables every feature. The user and customer limits come from the license files through a new
''' FeatureProtector on each read, so every access reloads those files.
''' </summary>
Public Class RegisteredProtector
    Implements IProtector
    Public ReadOnly Property AllowAttach() As Boolean Implements IProtector.AllowAttach
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowEditStatus() As Boolean Implements IProtector.AllowEditStatus
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowMsgBoard() As Boolean Implements IProtector.AllowMsgBoard
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowNotifications() As Boolean Implements IProtector.AllowNotifications
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowReports() As Boolean Implements IProtector.AllowReports
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowTimeTracker() As Boolean Implements IProtector.AllowTimeTracker
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowUpdates() As Boolean Implements IProtector.AllowUpdates
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MaxUsers() As Integer Implements IProtector.MaxUsers
        Get
            Dim prot As FeatureProtector
            prot = New FeatureProtector()
            ' Failures surface as LicenseViolationException, or as InvalidCastException when
            ' maxusers is not numeric.
            Return prot.MaxUsersCount
        End Get
    End Property

    Public ReadOnly Property MaxCustomers() As Integer Implements IProtector.MaxCustomers
        Get
            Dim prot As FeatureProtector
            prot = New FeatureProtector()
            ' Returns -1 when the customer license file cannot be used, because MaxCustomerCount
            ' catches every failure.
            Return prot.MaxCustomerCount
        End Get
    End Property

    Public ReadOnly Property MaxCustomersStr() As String Implements IProtector.MaxCustomersStr
        Get
            Dim prot As FeatureProtector
            prot = New FeatureProtector()
            Return prot.MaxCustomerCountStr
        End Get
    End Property

#Region "FR-LIC-03 Should not define 0X7FFF value as project feature column in Users database table"
    Public ReadOnly Property ProjectNumber() As Integer Implements IProtector.ProjectNumber
        Get
            ' 32767 is the 0x7FFF value named in the region heading.
            Return 32767
        End Get
    End Property
#End Region

    Public ReadOnly Property FeatureDescription() As String Implements IProtector.FeatureDescription
        Get
            ' An empty description distinguishes this from the "Demo" and "Trial" protectors.
            Return ""
        End Get
    End Property

    Public ReadOnly Property AllowEdit() As Boolean Implements IProtector.AllowEdit
        Get
            Return True
        End Get
    End Property

End Class
#End Region

''' <summary>
''' Fixed, reduced capability set: five users and five customers, with status editing, time
''' tracking, updates and editing turned off. No license file is read.
''' </summary>
Public Class DemoProtector
    Implements IProtector
    Public ReadOnly Property AllowAttach() As Boolean Implements IProtector.AllowAttach
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowEditStatus() As Boolean Implements IProtector.AllowEditStatus
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowMsgBoard() As Boolean Implements IProtector.AllowMsgBoard
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowNotifications() As Boolean Implements IProtector.AllowNotifications
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowReports() As Boolean Implements IProtector.AllowReports
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowTimeTracker() As Boolean Implements IProtector.AllowTimeTracker
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowUpdates() As Boolean Implements IProtector.AllowUpdates
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property MaxUsers() As Integer Implements IProtector.MaxUsers
        Get
            ' A constant that is independent of any license file, unlike RegisteredProtector.
            Return 5
        End Get
    End Property

    Public ReadOnly Property MaxCustomers() As Integer Implements IProtector.MaxCustomers
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property MaxCustomersStr() As String Implements IProtector.MaxCustomersStr
        Get
            ' Kept in step with MaxCustomers, since callers may read either the numeric or the
            ' string form.
            Return "5"
        End Get
    End Property
#Region "FR-LIC-03 Should not define 0X7FFF value as project feature column in Users database table"
    Public ReadOnly Property ProjectNumber() As Integer Implements IProtector.ProjectNumber
        Get
            Return 1
        End Get
    End Property
#End Region

    Public ReadOnly Property FeatureDescription() As String Implements IProtector.FeatureDescription
        Get
            Return "Demo"
        End Get
    End Property

    Public ReadOnly Property AllowEdit() As Boolean Implements IProtector.AllowEdit
        Get
            Return False
        End Get
    End Property

End Class
''' <summary>
''' Allows every feature and sets all limits to 32767 without reading maxusers from the license. The
''' remaining trial time is computed separately by LicenseManager.DaysLeft from the serial type and
''' installation date.
''' </summary>
Public Class TrialProtector
    Implements IProtector
    Public ReadOnly Property AllowAttach() As Boolean Implements IProtector.AllowAttach
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowEditStatus() As Boolean Implements IProtector.AllowEditStatus
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowMsgBoard() As Boolean Implements IProtector.AllowMsgBoard
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowNotifications() As Boolean Implements IProtector.AllowNotifications
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowReports() As Boolean Implements IProtector.AllowReports
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowTimeTracker() As Boolean Implements IProtector.AllowTimeTracker
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowUpdates() As Boolean Implements IProtector.AllowUpdates
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MaxUsers() As Integer Implements IProtector.MaxUsers
        Get
            Return 32767
        End Get
    End Property

    Public ReadOnly Property MaxCustomers() As Integer Implements IProtector.MaxCustomers
        Get
            Return 32767
        End Get
    End Property

    Public ReadOnly Property MaxCustomersStr() As String Implements IProtector.MaxCustomersStr
        Get
            ' The string form matches MaxCustomers so that both views report the same limit.
            Return "32767"
        End Get
    End Property

#Region "FR-LIC-03 Should not define 0X7FFF value as project feature column in Users database table"
    Public ReadOnly Property ProjectNumber() As Integer Implements IProtector.ProjectNumber
        Get
            Return 32767
        End Get
    End Property
#End Region

    Public ReadOnly Property FeatureDescription() As String Implements IProtector.FeatureDescription
        Get
            Return "Trial"
        End Get
    End Property

    Public ReadOnly Property AllowEdit() As Boolean Implements IProtector.AllowEdit
        Get
            Return True
        End Get
    End Property
End Class
