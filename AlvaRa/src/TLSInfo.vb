' Holds the TLS settings negotiated on an SslStream (protocol, cipher, hash and peer certificate),
' filled in by calling TlsInfo.
Imports System.Security.Authentication
Imports System.Net.Security

Public Class TLSInfo

    Property ProtocolVersion As SslProtocols
    Property CipherAlgorithm As CipherAlgorithmType
    Property HashAlgorithm As HashAlgorithmType
    Property RemoteCertificate As System.Security.Cryptography.X509Certificates.X509Certificate2

    ''' <summary>
    ''' Call this after the handshake; the properties hold the values copied at that call and do not
    ''' change later.
    ''' </summary>
    Public Function TlsInfo(SecureStream As SslStream)

        ProtocolVersion = SecureStream.SslProtocol
        CipherAlgorithm = SecureStream.CipherAlgorithm
        HashAlgorithm = SecureStream.HashAlgorithm
        RemoteCertificate = SecureStream.RemoteCertificate

    End Function


End Class
