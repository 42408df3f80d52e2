Imports Microsoft.VisualBasic
Imports SystemIO =  System.IO
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

Imports ZalteRex.Licensing.SNKReader
#Region " Code from TimeTracker Professional"
''' <summary>
''' Wraps a license XML document whose lic element stores serial, date, person, company, email and
''' maxusers as attributes. Those accessors only work after Create or a successful CheckLicense.
''' </summary>
Public Class LicFile

    ''' <summary>
    ''' CheckLicense replaces this document completely on every call.
    ''' </summary>
    Private _xmlDoc As New XmlDocument()
    Private _licloc As String
    Private _isSigned As Boolean
    ''' <summary>
    ''' Gates every attribute accessor. While it is False, getters return "" or the default Date and
    ''' setters do nothing.
    ''' </summary>
    Private _isOK As Boolean = False
    ''' <summary>
    ''' Set by SignLicense or by a successful CheckLicense; InnerXML, WriteLicenseStream and
    ''' SaveLicense all read it.
    ''' </summary>
    Private xmlSignature As XmlElement
    Private _signer As Signer

#Region "FR-LIC-04  Should define Create() method to generate XML that represents feature file"
    ''' <summary>
    ''' Appends a lic root with empty attributes to the current document. A second call on the same
    ''' document would try to add a second root element, which XmlDocument rejects.
    ''' </summary>
    Public Sub [Create]()

        Dim docNode As XmlNode = _xmlDoc.CreateElement("lic")
        docNode = _xmlDoc.AppendChild(docNode)

        ' Create a new attribute.
        Dim attr As XmlAttribute
        attr = _xmlDoc.CreateAttribute("serial")
        docNode.Attributes.Append(attr)

        attr = _xmlDoc.CreateAttribute("date")
        docNode.Attributes.Append(attr)

        attr = _xmlDoc.CreateAttribute("person")
        docNode.Attributes.Append(attr)

        attr = _xmlDoc.CreateAttribute("company")
        docNode.Attributes.Append(attr)

        attr = _xmlDoc.CreateAttribute("email")
        docNode.Attributes.Append(attr)

        attr = _xmlDoc.CreateAttribute("maxusers")
        docNode.Attributes.Append(attr)
        ' Opens the attribute accessors for the new document.
        _isOK = True

    End Sub

#End Region

    Public Property IsSigned() As Boolean
        Get
            Return _isSigned
        End Get
        Set(ByVal Value As Boolean)
            _isSigned = Value
        End Set
    End Property

    Public Property Person() As String
        Get
            If _isOK Then
                ' _xmlDoc("lic") is the first child element named lic. If the attribute is
                ' missing, Attributes(...) returns Nothing and .Value throws; the same holds for
                ' every accessor below.
                Return _xmlDoc("lic").Attributes("person").Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _isOK Then
                _xmlDoc("lic").Attributes("person").Value = Value
            End If
        End Set
    End Property

    Public Property Company() As String

        Get
            If _isOK Then
                Return _xmlDoc("lic").Attributes("company").Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _isOK Then
                _xmlDoc("lic").Attributes("company").Value = Value
            End If
        End Set
    End Property

    Public Property Email() As String
        Get
            If _isOK Then
                Return _xmlDoc("lic").Attributes("email").Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _isOK Then
                _xmlDoc("lic").Attributes("email").Value = Value
            End If
        End Set
    End Property

    Public Property Serial() As String

        Get
            If _isOK Then
                Return _xmlDoc("lic").Attributes("serial").Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _isOK Then
                _xmlDoc("lic").Attributes("serial").Value = Value
            End If
        End Set
    End Property
#Region "Get max users count "
    Public Property MaxUsersCount() As String

        Get
            If _isOK Then
                Return _xmlDoc("lic").Attributes("maxusers").Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If _isOK Then
                _xmlDoc("lic").Attributes("maxusers").Value = Value
            End If
        End Set
    End Property
#End Region

    Public Property InstallationDate() As Date
        Get
            If _isOK Then
                Dim strInstDate As String
                strInstDate = _xmlDoc("lic").Attributes("date").Value
                ' Parses by position: the first four characters are the year, characters 6-7 the
                ' month and the last two the day. This matches the yyyy/MM/dd setter format for
                ' any single-character date separator the culture substitutes for "/".
                Dim dtInstDate As New Date(CInt(Left(strInstDate, 4)), CInt(Mid(strInstDate, 6, 2)), CInt(Right(strInstDate, 2)))
                Return dtInstDate
            Else
                ' The default Date is far in the past, which makes LicenseManager's day counts
                ' come out as 0.
                Return CType(Nothing, Date)
            End If

        End Get
        Set(ByVal Value As Date)
            If _isOK Then
                _xmlDoc("lic").Attributes("date").Value = Value.ToString("yyyy/MM/dd")
            End If
        End Set
    End Property

    Public Property LicenseLocation() As String
        Get
            Return _licloc
        End Get
        Set(ByVal Value As String)
            _licloc = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the whole signature element's XML, not just the license body. It needs xmlSignature
    ''' to have been set first.
    ''' </summary>
    Public ReadOnly Property InnerXML() As String
        Get
            Return xmlSignature.OuterXml
        End Get
    End Property


#Region "FR-LIC-09  Should be implemented in another component that used by Setup Program"

    Public Sub New()
    End Sub


#Region "FR-LIC-05  Should load xml using the file path"
    ''' <summary>
    ''' Reloads the file from LicenseLocation, picks a verifying key according to the serial type,
    ''' and checks the XML signature. On success it replaces the document with the signed lic
    ''' content. Missing RSAKeyValue, KeyInfo, lic or Signature nodes make Item(0) return Nothing,
    ''' which leads to a NullReferenceException that FeatureProtector wraps.
    ''' </summary>
    Public Function CheckLicense() As Boolean
        Dim bCheckedOk As Boolean = False
        _xmlDoc = New XmlDocument()
        ' With no resolver, external resources referenced by the XML are not fetched while
        ' loading.
        _xmlDoc.XmlResolver = Nothing
        _xmlDoc.Load(LicenseLocation)

        Dim xmlKeys As System.Xml.XmlNodeList
        Dim xmlKeyElement As XmlElement
        xmlKeys = _xmlDoc.GetElementsByTagName("RSAKeyValue")
        xmlKeyElement = xmlKeys.Item(0)
        Dim xmlString As String
        xmlString = xmlKeyElement.OuterXml


        Dim xmlInfos As XmlNodeList
        Dim xmlInfo As XmlElement
        xmlInfos = _xmlDoc.GetElementsByTagName("KeyInfo")
        xmlInfo = xmlInfos.Item(0)
        Dim parentElement As XmlElement
        parentElement = xmlInfo.ParentNode
        ' KeyInfo sits outside the #EPLicense object that is referenced, so removing it leaves the
        ' signed content intact. The key used for checking is then set explicitly below.
        parentElement.RemoveChild(xmlInfo)

        Dim xmlNodes As XmlNodeList
        Dim xmlElement As XmlElement
        xmlNodes = _xmlDoc.GetElementsByTagName("lic")
        xmlElement = xmlNodes.Item(0)
        Dim s As String
        ' The serial is read before verification and is used only to choose where the key comes
        ' from.
        s = xmlElement.GetAttribute("serial").ToString

        'check maxusers attribute,if attribute is null return false.
        If xmlElement.Attributes("maxusers") Is Nothing Then
            Return False
        End If
        Dim dsa As System.Security.Cryptography.RSA


        Dim csp As CspParameters
        ' For InitialTrial serials, the key is the RSAKeyValue carried in the file itself.
        If SerialNo.GetSerialType(s) = SerialNo.SerialTypeEnum.InitialTrial Then
            csp = New CspParameters()
            csp.Flags = CspProviderFlags.UseMachineKeyStore
            dsa = New RSACryptoServiceProvider(csp)
            dsa.FromXmlString(xmlString)
            ' This sets a process-wide static property and affects later RSACryptoServiceProvider
            ' instances, not only this one.
            RSACryptoServiceProvider.UseMachineKeyStore = True
        Else
            Dim filebytes As Byte()
            ' For all other serial types, the public key comes from the .snk resource embedded in
            ' this assembly.
            filebytes = GetFileBytes()
            If filebytes Is Nothing Then
                Throw New LicenseViolationException("Failed to read the open key")
            End If
            If filebytes.Length < 1 Then
                Throw New LicenseViolationException("Failed to read the open key")
            End If

            ResetSnk(filebytes)
            csp = New CspParameters()
            csp.Flags = CspProviderFlags.UseMachineKeyStore
            dsa = New RSACryptoServiceProvider(1024, csp)

            Dim rsaKeyInfo As System.Security.Cryptography.RSAParameters
            ' Only the public parameters are exported, since verification needs nothing more.
            rsaKeyInfo = _signer.RSA.ExportParameters(False)
            dsa.ImportParameters(rsaKeyInfo)

            RSACryptoServiceProvider.UseMachineKeyStore = True

        End If


        Dim signedXml As New SignedXml()
        Dim xmlSig As XmlNodeList
        xmlSig = _xmlDoc.GetElementsByTagName("Signature")
        signedXml.LoadXml(xmlSig(0))

        Dim KeyInfo As New KeyInfo
        KeyInfo.AddClause(New RSAKeyValue(dsa))

        signedXml.KeyInfo = KeyInfo
        Dim provider As AsymmetricAlgorithm
        ' Check the signature and return the result.
        If signedXml.CheckSignatureReturningKey(provider) Then
            _isOK = True
            ' The first DataObject holds the lic element, so after this replacement _xmlDoc("lic")
            ' resolves and the accessors work.
            _xmlDoc.InnerXml = CType(signedXml.Signature.ObjectList.Item(0), DataObject).GetXml.InnerXml
            xmlSignature = signedXml.Signature.GetXml
            bCheckedOk = True
        Else
            bCheckedOk = False
        End If

        Return bCheckedOk

    End Function
#End Region

    ''' <summary>
    ''' Signs with a key pair freshly generated by the CSP, because no container name is given. The
    ''' document's children are wrapped in a DataObject with Id EPLicense, which the reference
    ''' points to. The public key is embedded in KeyInfo, which is the key CheckLicense trusts for
    ''' InitialTrial serials.
    ''' </summary>
    Public Function SignLicense() As Boolean
        Dim signedXml As New SignedXml()
        Dim csp As CspParameters
        csp = New CspParameters()
        csp.Flags = CspProviderFlags.UseMachineKeyStore
        Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider
        rsa = New RSACryptoServiceProvider(csp)
        signedXml.SigningKey = rsa
        Dim envel As New DataObject()
        ' This wrapping is what CheckLicense later unpacks from ObjectList.Item(0).
        envel.Data = _xmlDoc.ChildNodes
        envel.Id = "EPLicense"
        signedXml.AddObject(envel)

        Dim refer As New Reference()
        refer.Uri = "#EPLicense"
        signedXml.AddReference(refer)

        Dim keyInfo As New KeyInfo()
        keyInfo.AddClause(New RSAKeyValue(rsa))
        signedXml.KeyInfo = keyInfo
        signedXml.ComputeSignature()
        xmlSignature = signedXml.GetXml()
        Me.IsSigned = True
    End Function
    ''' <summary>
    ''' Writes only the signature element, which contains the license object, to the stream using
    ''' ASCII encoding.
    ''' </summary>
    Public Sub WriteLicenseStream(ByVal m As System.IO.Stream)
        Dim xmlDigitalSignature As System.Xml.XmlTextWriter
        xmlDigitalSignature = New System.Xml.XmlTextWriter(m, New System.Text.ASCIIEncoding())
        xmlSignature.WriteTo(xmlDigitalSignature)
    End Sub
#Region "FR-LIC-06  Should save xml in the given file path"
    ''' <summary>
    ''' Writes the signature element to LicenseLocation as UTF-8 without a byte-order mark. When
    ''' IsSigned is False it writes nothing and returns False.
    ''' </summary>
    Public Function SaveLicense() As Boolean
        Dim filepath As String = LicenseLocation
        If Me.IsSigned Then

            Dim xmlDigitalSignature As System.Xml.XmlTextWriter
            xmlDigitalSignature = New System.Xml.XmlTextWriter(filepath, New System.Text.UTF8Encoding(False))
            xmlSignature.WriteTo(xmlDigitalSignature)
            xmlDigitalSignature.Close()

            Return True
        Else
            Return False
        End If
    End Function
#End Region

    Public Sub ResetSnk(ByRef snkbuf As Byte())
        _signer = New Signer(snkbuf)
    End Sub

    ''' <summary>
    ''' Returns the bytes of the first manifest resource whose lowercased name contains ".snk".
    ''' </summary>
    Public Function GetFileBytes() As Byte()
        Dim stream As System.IO.Stream
        Dim filebytes As Byte()
        Dim inBinary As System.IO.BinaryReader
        Try
            Dim allResources As String()
            Dim asm As System.Reflection.Assembly
            asm = System.Reflection.Assembly.GetExecutingAssembly
            allResources = asm.GetManifestResourceNames()
            Dim foundres As String
            For Each foundres In allResources
                ' InStr returns a position, and any non-zero position converts to True.
                If InStr(foundres.ToLower, ".snk") Then

                    stream = asm.GetManifestResourceStream(foundres)
                    inBinary = New System.IO.BinaryReader(stream)
                    ' The upper bound is Length - 1, so the array holds exactly Length bytes.
                    Dim byteArray(CInt(stream.Length - 1)) As Byte

                    inBinary.Read(byteArray, 0, CInt(stream.Length))

                    filebytes = byteArray
                    Exit For
                End If
            Next

        Finally
            stream.Close()
            inBinary.Close()
        End Try
        Return filebytes
    End Function

#End Region

End Class
#End Region
