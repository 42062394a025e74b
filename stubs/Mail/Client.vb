' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports MailKit
Imports MailKit.Security

Namespace Limilabs.Client

    ''' <summary>TLS settings of a client; they apply to the next ConnectSSL / STARTTLS handshake.</summary>
    Public Class SSLConfiguration

        Friend Sub New()
        End Sub

        ''' <summary>The allowed TLS versions. None (the default) leaves MailKit's choice.</summary>
        Public Property EnabledSslProtocols As SslProtocols = SslProtocols.None

    End Class

    ''' <summary>Raised during the TLS handshake. IsValid starts as "no policy errors"; the handler may change it.</summary>
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs

        Friend Sub New(errors As SslPolicyErrors)
            SslPolicyErrors = errors
            IsValid = (errors = SslPolicyErrors.None)
        End Sub

        Public ReadOnly Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean

    End Class

    ''' <summary>What Pop3 and Imap share: TLS settings, the certificate event, connecting and login.</summary>
    Public MustInherit Class MailClient(Of T As {MailService, New})
        Implements IDisposable

        Friend ReadOnly _client As New T()
        Friend ReadOnly _connection As Connection

        Protected Sub New()
            _connection = New Connection(_client, SSLConfiguration, AddressOf Validate)
        End Sub

        Public ReadOnly Property SSLConfiguration As New SSLConfiguration()

        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Public ReadOnly Property Connected As Boolean
            Get
                Return _client.IsConnected
            End Get
        End Property

        Public Sub ConnectSSL(host As String, port As Integer)
            _connection.Open(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        Public Sub Login(user As String, password As String)
            _client.Authenticate(user, password)
        End Sub

        Public Sub LoginOAUTH2(user As String, accessToken As String)
            _client.Authenticate(New SaslMechanismOAuth2(user, accessToken))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub

        Private Function Validate(errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs(errors)
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

    End Class

    ''' <summary>Connection steps shared by Pop3, Imap and Smtp.</summary>
    Friend Class Connection

        Private ReadOnly _client As MailService
        Private ReadOnly _ssl As SSLConfiguration
        Private _host As String
        Private _port As Integer

        Friend Sub New(client As MailService, ssl As SSLConfiguration, validate As Func(Of SslPolicyErrors, Boolean))
            _client = client
            _ssl = ssl
            client.ServerCertificateValidationCallback =
                Function(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) validate(errors)
        End Sub

        Friend Sub Open(host As String, port As Integer, options As SecureSocketOptions)
            _host = host
            _port = port
            If _ssl.EnabledSslProtocols <> SslProtocols.None Then _client.SslProtocols = _ssl.EnabledSslProtocols
            _client.Connect(host, port, options)
        End Sub

        ''' <summary>
        ''' STARTTLS on the connection opened by Open(..., None). MailKit only negotiates STARTTLS while
        ''' connecting, so the plain connection is dropped and opened again with STARTTLS.
        ''' </summary>
        Friend Sub StartTls()
            If _host Is Nothing Then Throw New InvalidOperationException("Connect must be called before STARTTLS.")
            If _client.IsConnected Then _client.Disconnect(False)
            Open(_host, _port, SecureSocketOptions.StartTls)
        End Sub

    End Class

End Namespace
