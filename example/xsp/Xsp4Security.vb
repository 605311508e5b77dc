Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

' Debian's xsp4 (4.2) was built against a Mono.Security that still held the SSL types below; the Mono 6.8
' runtime's no longer does, so xsp4 stops on its first type load. example/start runs a copy of xsp4.exe whose
' reference to Mono.Security names this small library (Xsp4.Security) instead. It holds only what xsp4 names:
' the example serves plain HTTP, and an HTTPS connection is refused.
Namespace Mono.Security.Protocol.Tls

    <System.Flags()> _
    Public Enum SecurityProtocolType
        [Default] = &HC0000000
        Ssl2 = 12
        Ssl3 = 48
        Tls = 192
    End Enum

    Public Delegate Function PrivateKeySelectionCallback(ByVal certificate As X509Certificate, ByVal targetHost As String) As AsymmetricAlgorithm

    Public Delegate Function CertificateValidationCallback(ByVal certificate As X509Certificate, ByVal certificateErrors As Integer()) As Boolean

    Public MustInherit Class SslStreamBase

        Public ReadOnly Property CipherStrength() As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property KeyExchangeStrength() As Integer
            Get
                Return 0
            End Get
        End Property

    End Class

    Public Class SslServerStream
        Inherits SslStreamBase

        Public Property PrivateKeyCertSelectionDelegate As PrivateKeySelectionCallback
        Public Property ClientCertValidationDelegate As CertificateValidationCallback

        Public Sub New(ByVal stream As Stream, ByVal serverCertificate As X509Certificate, ByVal clientCertificateRequired As Boolean, ByVal ownsStream As Boolean)
            Throw New System.NotSupportedException("This xsp4 serves HTTP only.")
        End Sub

    End Class

End Namespace
