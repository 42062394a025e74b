' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports MailKit.Net.Smtp
Imports MailKit.Security

Namespace Limilabs.Client.SMTP

    ''' <summary>An AUTH mechanism announced by the server.</summary>
    Public Class AuthenticationMethod

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

    End Class

    ''' <summary>SMTP client used for the OAuth send path.</summary>
    Public Class Smtp
        Implements IDisposable

        Private ReadOnly _client As New SmtpClient()
        Private ReadOnly _connection As Connection

        Public Sub New()
            _connection = New Connection(_client, SSLConfiguration, Function(errors) errors = System.Net.Security.SslPolicyErrors.None)
        End Sub

        Public ReadOnly Property SSLConfiguration As New SSLConfiguration()

        ''' <summary>Plain connection plus EHLO.</summary>
        Public Sub Connect(host As String, port As Integer)
            _connection.Open(host, port, SecureSocketOptions.None)
        End Sub

        ''' <summary>Upgrades the plain connection to TLS (STARTTLS).</summary>
        Public Sub StartTLS()
            _connection.StartTls()
        End Sub

        Public Sub LoginOAUTH2(user As String, accessToken As String)
            _client.Authenticate(New SaslMechanismOAuth2(user, accessToken))
        End Sub

        Public Sub SendMessage(message As Limilabs.Mail.IMail)
            Dim mail = TryCast(message, Limilabs.Mail.MimeMail)
            If mail Is Nothing Then Throw New ArgumentException("The message must come from MailBuilder.", NameOf(message))
            _client.Send(mail.Message)
        End Sub

        ''' <summary>The AUTH mechanisms from the EHLO answer.</summary>
        Public Function SupportedAuthenticationMethods() As List(Of AuthenticationMethod)
            Dim list As New List(Of AuthenticationMethod)
            For Each name In _client.AuthenticationMechanisms
                list.Add(New AuthenticationMethod(name))
            Next
            Return list
        End Function

        ''' <summary>QUIT and close.</summary>
        Public Sub Close()
            _client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub

    End Class

End Namespace
