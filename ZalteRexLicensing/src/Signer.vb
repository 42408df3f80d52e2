Imports System.Security.Cryptography

Namespace SNKReader
    ''' <summary>
    ''' Reads a strong-name key (.snk): a CAPI key pair blob, or a public key blob behind the
    ''' 12-byte strong-name header (signature and hash algorithm ids, blob length).
    ''' </summary>
    Public Class Signer
        Private _rsa As New RSACryptoServiceProvider()

        Public Sub New(ByVal snk As Byte())
            If snk.Length > 12 AndAlso snk(0) <> &H6 AndAlso snk(0) <> &H7 AndAlso snk(12) = &H6 Then
                Dim blob(snk.Length - 13) As Byte
                Array.Copy(snk, 12, blob, 0, blob.Length)
                snk = blob
            End If
            _rsa.ImportCspBlob(snk)
        End Sub

        Public ReadOnly Property RSA() As RSA
            Get
                Return _rsa
            End Get
        End Property
    End Class
End Namespace
