' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Namespace Limilabs.Mail.Headers

    ''' <summary>An address of a header: a single mailbox or a group of mailboxes.</summary>
    Public MustInherit Class MailAddress

        Friend Sub New()
        End Sub

        ''' <summary>The mailbox itself, or the members of a group.</summary>
        Public MustOverride Function GetMailboxes() As IList(Of MailBox)

        Friend Shared Function FromMimeKit(mailbox As MimeKit.MailboxAddress) As MailBox
            Return New MailBox(If(mailbox.Address, ""), If(mailbox.Name, ""))
        End Function

        Friend Shared Function FromMimeKit(addresses As MimeKit.InternetAddressList) As IList(Of MailAddress)
            Dim list As New List(Of MailAddress)
            For Each address In addresses
                If TypeOf address Is MimeKit.GroupAddress Then
                    Dim members As New List(Of MailBox)
                    For Each m In DirectCast(address, MimeKit.GroupAddress).Members.Mailboxes
                        members.Add(FromMimeKit(m))
                    Next
                    list.Add(New MailGroup(members))
                ElseIf TypeOf address Is MimeKit.MailboxAddress Then
                    list.Add(FromMimeKit(DirectCast(address, MimeKit.MailboxAddress)))
                End If
            Next
            Return list
        End Function

    End Class

    ''' <summary>One mailbox: address and display name.</summary>
    Public Class MailBox
        Inherits MailAddress

        Public Sub New(address As String, name As String)
            Me.Address = address
            Me.Name = name
        End Sub

        Public ReadOnly Property Address As String
        Public ReadOnly Property Name As String

        Public Overrides Function GetMailboxes() As IList(Of MailBox)
            Return New List(Of MailBox) From {Me}
        End Function

    End Class

    ''' <summary>A group address; only reached as MailAddress.</summary>
    Friend Class MailGroup
        Inherits MailAddress

        Private ReadOnly _members As List(Of MailBox)

        Friend Sub New(members As List(Of MailBox))
            _members = members
        End Sub

        Public Overrides Function GetMailboxes() As IList(Of MailBox)
            Return _members
        End Function

    End Class

End Namespace
