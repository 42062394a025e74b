' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security

Namespace Limilabs.Client.IMAP

    Public Class FolderInfo

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Full name of the folder.</summary>
        Public ReadOnly Property Name As String

    End Class

    Public Class SimpleImapQuery

        ''' <summary>True: only unseen messages; False: all.</summary>
        Public Property Unseen As Boolean

    End Class

    ''' <summary>IMAP client. After SelectInbox, the UID calls act on INBOX.</summary>
    Public Class Imap
        Inherits MailClient(Of ImapClient)

        Private _folder As IMailFolder

        ''' <summary>Plain connection.</summary>
        Public Sub Connect(host As String, port As Integer)
            _connection.Open(host, port, SecureSocketOptions.None)
        End Sub

        ''' <summary>Implicit TLS on port 993.</summary>
        Public Overloads Sub ConnectSSL(host As String)
            ConnectSSL(host, 993)
        End Sub

        ''' <summary>Upgrades the plain connection to TLS (STARTTLS).</summary>
        Public Sub StartTLS()
            _connection.StartTls()
        End Sub

        ''' <summary>SELECT INBOX (read-write).</summary>
        Public Sub SelectInbox()
            _folder = _client.Inbox
            _folder.Open(FolderAccess.ReadWrite)
        End Sub

        ''' <summary>All folders of the personal namespace (INBOX included), by full name.</summary>
        Public Function GetFolders() As List(Of FolderInfo)
            Dim list As New List(Of FolderInfo)
            For Each folder In _client.GetFolders(PersonalNamespace())
                list.Add(New FolderInfo(folder.FullName))
            Next
            If Not list.Exists(Function(f) f.Name.Equals("INBOX", StringComparison.OrdinalIgnoreCase)) Then
                list.Insert(0, New FolderInfo(_client.Inbox.FullName))
            End If
            Return list
        End Function

        ''' <summary>Creates a folder given by its full name.</summary>
        Public Sub CreateFolder(folder As String)
            Dim ns = PersonalNamespace()
            Dim cut As Integer = folder.LastIndexOf(ns.DirectorySeparator)
            Dim parent As IMailFolder = If(cut > 0, _client.GetFolder(folder.Substring(0, cut)), _client.GetFolder(ns))
            parent.Create(folder.Substring(cut + 1), True)
        End Sub

        ''' <summary>UID SEARCH UNSEEN or ALL in the selected folder; returns the UIDs.</summary>
        Public Function Search(query As SimpleImapQuery) As List(Of Long)
            Dim uids = Selected().Search(If(query IsNot Nothing AndAlso query.Unseen, SearchQuery.NotSeen, SearchQuery.All))
            Dim list As New List(Of Long)
            For Each uid In uids
                list.Add(uid.Id)
            Next
            Return list
        End Function

        ''' <summary>The raw message; like a non-PEEK fetch it leaves the message \Seen.</summary>
        Public Function GetMessageByUID(uid As Long) As Byte()
            Dim data As Byte()
            Using stream = Selected().GetStream(ToUid(uid)), ms As New MemoryStream()
                stream.CopyTo(ms)
                data = ms.ToArray()
            End Using
            Selected().AddFlags(ToUid(uid), MessageFlags.Seen, True)
            Return data
        End Function

        ''' <summary>Flags the message \Deleted and expunges it.</summary>
        Public Sub DeleteMessageByUID(uid As Long)
            Selected().AddFlags(ToUid(uid), MessageFlags.Deleted, True)
            If _client.Capabilities.HasFlag(ImapCapabilities.UidPlus) Then
                Selected().Expunge(New List(Of UniqueId) From {ToUid(uid)})
            Else
                Selected().Expunge()
            End If
        End Sub

        Public Sub MarkMessageSeenByUID(uid As Long)
            Selected().AddFlags(ToUid(uid), MessageFlags.Seen, True)
        End Sub

        Public Sub MarkMessageUnseenByUID(uid As Long)
            Selected().RemoveFlags(ToUid(uid), MessageFlags.Seen, True)
        End Sub

        ''' <summary>Moves the message from the selected folder to the folder with that full name.</summary>
        Public Sub MoveByUID(uid As Long, folder As String)
            Selected().MoveTo(ToUid(uid), _client.GetFolder(folder))
        End Sub

        Public Sub Noop()
            _client.NoOp()
        End Sub

        ''' <summary>Closes the connection; with logout = True sends LOGOUT first.</summary>
        Public Sub Close(logout As Boolean)
            _client.Disconnect(logout)
            _folder = Nothing
        End Sub

        Private Function Selected() As IMailFolder
            If _folder Is Nothing OrElse Not _folder.IsOpen Then Throw New InvalidOperationException("No folder is selected (call SelectInbox).")
            Return _folder
        End Function

        Private Function PersonalNamespace() As FolderNamespace
            If _client.PersonalNamespaces.Count > 0 Then Return _client.PersonalNamespaces(0)
            Return New FolderNamespace(_client.Inbox.DirectorySeparator, "")
        End Function

        Private Shared Function ToUid(uid As Long) As UniqueId
            Return New UniqueId(CUInt(uid))
        End Function

    End Class

End Namespace
