' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME

Namespace Limilabs.Mail

    ''' <summary>Priority of a mail as taken from X-Priority, Importance or Priority. ToString gives Low/Normal/High.</summary>
    Public Enum GenericPriority
        Low
        Normal
        High
    End Enum

    ''' <summary>A parsed (or built) mail message.</summary>
    Public Interface IMail
        ReadOnly Property MessageID As String
        ReadOnly Property Subject As String
        ReadOnly Property From As IList(Of MailBox)
        ReadOnly Property [To] As IList(Of MailAddress)
        ReadOnly Property Cc As IList(Of MailAddress)
        ReadOnly Property Text As String
        ReadOnly Property Html As String
        ReadOnly Property [Date] As DateTime?
        ReadOnly Property Attachments As IList(Of MimeData)
        ReadOnly Property Visuals As IList(Of MimeData)
        ReadOnly Property Document As MimeDocument
        Function GetBodyAsText() As String
        Function GetTextFromHtml() As String
        Function GetGenericPriority() As GenericPriority
        Sub SaveHtmlAs(fileName As String, inlineVisuals As Boolean)
        Sub Save(fileName As String)
    End Interface

End Namespace
