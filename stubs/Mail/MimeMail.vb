' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME

Namespace Limilabs.Mail

    ''' <summary>IMail on top of a MimeKit MimeMessage.</summary>
    Friend Class MimeMail
        Implements IMail

        Private ReadOnly _raw As Byte()
        Private _attachments As List(Of MimeData)
        Private _visuals As List(Of MimeData)

        Friend ReadOnly Property Message As MimeKit.MimeMessage

        ''' <param name="raw">The original bytes (for Save), or Nothing for a built message.</param>
        Friend Sub New(message As MimeKit.MimeMessage, raw As Byte())
            Me.Message = message
            _raw = raw
        End Sub

        Public ReadOnly Property MessageID As String Implements IMail.MessageID
            Get
                If String.IsNullOrEmpty(Message.MessageId) Then Return Nothing
                Return Message.MessageId
            End Get
        End Property

        Public ReadOnly Property Subject As String Implements IMail.Subject
            Get
                Return If(Message.Subject, "")
            End Get
        End Property

        Public ReadOnly Property From As IList(Of MailBox) Implements IMail.From
            Get
                Dim list As New List(Of MailBox)
                For Each m In Message.From.Mailboxes
                    list.Add(MailAddress.FromMimeKit(m))
                Next
                Return list
            End Get
        End Property

        Public ReadOnly Property [To] As IList(Of MailAddress) Implements IMail.To
            Get
                Return MailAddress.FromMimeKit(Message.To)
            End Get
        End Property

        Public ReadOnly Property Cc As IList(Of MailAddress) Implements IMail.Cc
            Get
                Return MailAddress.FromMimeKit(Message.Cc)
            End Get
        End Property

        ' Lines end in CRLF, as in a mail on the wire, whatever the parser kept.
        Public ReadOnly Property Text As String Implements IMail.Text
            Get
                Return Regex.Replace(If(Message.TextBody, ""), "\r?\n", vbCrLf)
            End Get
        End Property

        Public ReadOnly Property Html As String Implements IMail.Html
            Get
                Return If(Message.HtmlBody, "")
            End Get
        End Property

        Public ReadOnly Property [Date] As DateTime? Implements IMail.Date
            Get
                If Not Message.Headers.Contains(MimeKit.HeaderId.Date) OrElse Message.Date = DateTimeOffset.MinValue Then Return Nothing
                Return Message.Date.DateTime
            End Get
        End Property

        Public ReadOnly Property Attachments As IList(Of MimeData) Implements IMail.Attachments
            Get
                SplitParts()
                Return _attachments
            End Get
        End Property

        Public ReadOnly Property Visuals As IList(Of MimeData) Implements IMail.Visuals
            Get
                SplitParts()
                Return _visuals
            End Get
        End Property

        Public ReadOnly Property Document As MimeDocument Implements IMail.Document
            Get
                Return New MimeDocument(Message.Headers)
            End Get
        End Property

        Public Function GetBodyAsText() As String Implements IMail.GetBodyAsText
            If Text <> "" Then Return Text
            Return HtmlText.ToText(Html)
        End Function

        Public Function GetTextFromHtml() As String Implements IMail.GetTextFromHtml
            Return HtmlText.ToText(Html)
        End Function

        Public Function GetGenericPriority() As GenericPriority Implements IMail.GetGenericPriority
            Dim headers = Message.Headers
            If headers.Contains(MimeKit.HeaderId.XPriority) Then
                Select Case Message.XPriority
                    Case MimeKit.XMessagePriority.Highest, MimeKit.XMessagePriority.High : Return GenericPriority.High
                    Case MimeKit.XMessagePriority.Low, MimeKit.XMessagePriority.Lowest : Return GenericPriority.Low
                End Select
            End If
            If headers.Contains(MimeKit.HeaderId.Importance) Then
                Select Case Message.Importance
                    Case MimeKit.MessageImportance.High : Return GenericPriority.High
                    Case MimeKit.MessageImportance.Low : Return GenericPriority.Low
                End Select
            End If
            If headers.Contains(MimeKit.HeaderId.Priority) Then
                Select Case Message.Priority
                    Case MimeKit.MessagePriority.Urgent : Return GenericPriority.High
                    Case MimeKit.MessagePriority.NonUrgent : Return GenericPriority.Low
                End Select
            End If
            Return GenericPriority.Normal
        End Function

        ''' <summary>
        ''' Writes the HTML body to fileName (creating its folder) and every visual next to it under its
        ''' SafeFileName (which follows a renamed FileName). The cid: links point to those files, or, when
        ''' inlineVisuals is True, carry the image itself as a data: URI.
        ''' </summary>
        Public Sub SaveHtmlAs(fileName As String, inlineVisuals As Boolean) Implements IMail.SaveHtmlAs
            ' Split at the last / or \ ourselves: on Mono/Linux Path.GetDirectoryName does not treat \ as a separator.
            Dim cut As Integer = Math.Max(fileName.LastIndexOf("/"c), fileName.LastIndexOf("\"c))
            Dim folder As String = If(cut > 0, fileName.Substring(0, cut + 1), "")
            If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)

            Dim links As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each visual In Visuals
                Dim name As String = visual.SafeFileName
                If name = "" OrElse String.IsNullOrEmpty(visual.ContentId) Then Continue For
                visual.Save(folder & name)
                If inlineVisuals Then
                    links(visual.ContentId) = "data:" & visual.ContentType.ToString() & ";base64," & Convert.ToBase64String(visual.Data)
                Else
                    links(visual.ContentId) = Uri.EscapeDataString(name)
                End If
            Next

            Dim html As String = Regex.Replace(Me.Html, "cid:([^""'\s>)]+)",
                Function(m As Match)
                    Dim link As String = Nothing
                    If links.TryGetValue(Uri.UnescapeDataString(m.Groups(1).Value), link) Then Return link
                    Return m.Value
                End Function, RegexOptions.IgnoreCase)

            ' With a BOM the browser reads UTF-8 even when a <meta charset> names the mail's original charset.
            File.WriteAllText(fileName, html, New UTF8Encoding(True))
        End Sub

        ''' <summary>Writes the message as it was received (a built message is serialized).</summary>
        Public Sub Save(fileName As String) Implements IMail.Save
            If _raw IsNot Nothing Then
                File.WriteAllBytes(fileName, _raw)
            Else
                Message.WriteTo(fileName)
            End If
        End Sub

        ''' <summary>
        ''' Visuals: inline leaf parts with a Content-ID. Attachments: parts marked as attachment, other named
        ''' parts and embedded messages. Unnamed inline text parts are the bodies and belong to neither.
        ''' </summary>
        Private Sub SplitParts()
            If _attachments IsNot Nothing Then Return
            _attachments = New List(Of MimeData)
            _visuals = New List(Of MimeData)
            For Each entity In Message.BodyParts
                Dim data As New MimeData(entity)
                If TypeOf entity Is MimeKit.MessagePart Then
                    _attachments.Add(data)
                ElseIf entity.IsAttachment Then
                    _attachments.Add(data)
                ElseIf data.FileName = "" AndAlso TypeOf entity Is MimeKit.TextPart Then
                    ' body text
                ElseIf Not String.IsNullOrEmpty(entity.ContentId) Then
                    _visuals.Add(data)
                ElseIf data.FileName <> "" Then
                    _attachments.Add(data)
                ElseIf Not entity.ContentType.MediaType.Equals("message", StringComparison.OrdinalIgnoreCase) Then
                    _attachments.Add(data)
                End If
            Next
        End Sub

    End Class

End Namespace
