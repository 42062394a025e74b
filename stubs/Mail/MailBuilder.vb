' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports Limilabs.Mail.Headers

Namespace Limilabs.Mail

    ''' <summary>Parses received mails and builds outgoing ones.</summary>
    Public Class MailBuilder

        Private ReadOnly _attachments As New List(Of KeyValuePair(Of String, Byte()))

        Public ReadOnly Property From As IList(Of MailBox) = New List(Of MailBox)
        Public ReadOnly Property [To] As IList(Of MailAddress) = New List(Of MailAddress)
        Public Property Subject As String
        Public Property Html As String

        ''' <summary>Parses raw RFC 822 bytes; Nothing when they cannot be parsed.</summary>
        Public Function CreateFromEml(eml As Byte()) As IMail
            If eml Is Nothing Then Return Nothing
            Try
                Using ms As New MemoryStream(eml, False)
                    Return New MimeMail(MimeKit.MimeMessage.Load(ms), eml)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Attaches a file from disk (read now).</summary>
        Public Sub AddAttachment(fileName As String)
            _attachments.Add(New KeyValuePair(Of String, Byte())(Path.GetFileName(fileName.Replace("\"c, "/"c)), File.ReadAllBytes(fileName)))
        End Sub

        ''' <summary>Builds the message: HTML body with a plain-text alternative, plus the attachments.</summary>
        Public Function Create() As IMail
            Dim message As New MimeKit.MimeMessage()
            For Each box In From
                message.From.Add(New MimeKit.MailboxAddress(box.Name, box.Address))
            Next
            For Each address In [To]
                For Each box In address.GetMailboxes()
                    message.To.Add(New MimeKit.MailboxAddress(box.Name, box.Address))
                Next
            Next
            message.Subject = If(Subject, "")
            message.Date = DateTimeOffset.Now
            message.MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId()

            Dim body As New MimeKit.BodyBuilder()
            If Not String.IsNullOrEmpty(Html) Then
                body.HtmlBody = Html
                body.TextBody = HtmlText.ToText(Html)
            End If
            For Each attachment In _attachments
                body.Attachments.Add(attachment.Key, attachment.Value)
            Next
            message.Body = body.ToMessageBody()
            Return New MimeMail(message, Nothing)
        End Function

    End Class

End Namespace
