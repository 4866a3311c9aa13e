' Stand-in for the Org.Mentalis.Security.Ssl library: only the members that
' clsMailHandler.SSLConnection uses, handing the TLS work to System.Net.Security.SslStream.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication

Namespace Org.Mentalis.Security.Ssl

    Public Enum SecureProtocol
        Tls1
    End Enum

    Public Enum ConnectionEnd
        Client
    End Enum

    Public Enum CredentialVerification
        ''' <summary>The normal chain and host name check.</summary>
        Auto
    End Enum

    Public Enum SecurityFlags
        [Default]
    End Enum

    Public Enum SslAlgorithms
        SECURE_CIPHERS
    End Enum

    Public Class SecurityOptions
        Public Protocol As SecureProtocol
        Public Entity As ConnectionEnd
        Public CommonName As String
        Public VerificationType As CredentialVerification
        Public Flags As SecurityFlags
        Public AllowedAlgorithms As SslAlgorithms

        Public Sub New(ByVal eProtocol As SecureProtocol)
            Protocol = eProtocol
        End Sub
    End Class

    Public Class SecureSocket
        Private ReadOnly m_sSocket As Socket
        Private ReadOnly m_oOptions As SecurityOptions
        Private m_sslStream As SslStream

        Public Sub New(ByVal eFamily As AddressFamily, ByVal eType As SocketType, ByVal eProtocol As ProtocolType, ByVal oOptions As SecurityOptions)
            m_sSocket = New Socket(eFamily, eType, eProtocol)
            m_oOptions = oOptions
        End Sub

        Public ReadOnly Property Connected() As Boolean
            Get
                Return m_sSocket.Connected AndAlso m_sslStream IsNot Nothing AndAlso m_sslStream.IsAuthenticated
            End Get
        End Property

        ''' <summary>
        ''' Opens the TCP connection and the TLS session for CommonName; Tls1 asks for TLS 1.0.
        ''' </summary>
        Public Sub Connect(ByVal epRemote As EndPoint)
            m_sSocket.Connect(epRemote)
            m_sslStream = New SslStream(New NetworkStream(m_sSocket, True), False)
            ' The protocol here is always TLS 1.0, whatever Protocol holds, and VerificationType,
            ' Flags and AllowedAlgorithms are never read. The Mentalis class takes these settings
            ' from its SecurityOptions.
            m_sslStream.AuthenticateAsClient(m_oOptions.CommonName, Nothing, SslProtocols.Tls, False)
        End Sub

        Public Function Send(ByVal bBuffer() As Byte) As Integer
            m_sslStream.Write(bBuffer, 0, bBuffer.Length)
            m_sslStream.Flush()
            Return bBuffer.Length
        End Function

        Public Function Receive(ByVal bBuffer() As Byte) As Integer
            Return m_sslStream.Read(bBuffer, 0, bBuffer.Length)
        End Function
    End Class
End Namespace
