' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports MailKit.Net.Pop3
Imports MailKit.Security

Namespace Limilabs.Client.POP3

    Public Class AccountStats

        Friend Sub New(count As Integer)
            MessageCount = count
        End Sub

        Public ReadOnly Property MessageCount As Integer

    End Class

    ''' <summary>POP3 client. Message numbers are 1-based, as in the POP3 protocol.</summary>
    Public Class Pop3
        Inherits MailClient(Of Pop3Client)

        ''' <summary>Plain connection on port 110.</summary>
        Public Sub Connect(host As String)
            _connection.Open(host, 110, SecureSocketOptions.None)
        End Sub

        ''' <summary>Implicit TLS on port 995.</summary>
        Public Overloads Sub ConnectSSL(host As String)
            ConnectSSL(host, 995)
        End Sub

        ''' <summary>Upgrades the plain connection to TLS (STLS).</summary>
        Public Sub STLS()
            _connection.StartTls()
        End Sub

        ''' <summary>STAT.</summary>
        Public Function GetAccountStat() As AccountStats
            Return New AccountStats(_client.GetMessageCount())
        End Function

        ''' <summary>RETR n (1-based): the raw message bytes.</summary>
        Public Function GetMessageByNumber(number As Integer) As Byte()
            Using stream = _client.GetStream(number - 1), ms As New MemoryStream()
                stream.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>DELE n (1-based); the server removes it at QUIT.</summary>
        Public Sub DeleteMessageByNumber(number As Integer)
            _client.DeleteMessage(number - 1)
        End Sub

        ''' <summary>Closes the connection; with quit = True sends QUIT, which commits the deletions.</summary>
        Public Sub Close(quit As Boolean)
            _client.Disconnect(quit)
        End Sub

    End Class

End Namespace
