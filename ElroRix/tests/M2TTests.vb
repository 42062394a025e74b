Imports System.IO
Imports Limilabs.Mail
Imports Xunit

''' <summary>Mail to ticket: mails put into the dovecot Maildirs, polled by the service's round.</summary>
<Collection("service")>
Public Class M2TTests
    Implements IDisposable

    ''' <summary>
    ''' Root of the mailboxes: each box is a folder named by its address with a Maildir below it,
    ''' and Drop and Files append relative paths to this string, so it must end with a slash.
    ''' </summary>
    Private Const Boxes As String = "/var/tmp/elrorix/mail/"
    ''' <summary>
    ''' Eight hex characters of a fresh GUID. xUnit builds a new instance for each test, so every
    ''' test gets its own suffix for addresses and Message-IDs, which keeps its rows and mails apart
    ''' from those of other tests in the shared database and SMTP store.
    ''' </summary>
    Private ReadOnly u As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly anna As String = "anna." & u & "@elrorix.test"
    Private ReadOnly sven As String = "sven." & u & "@elrorix.test"
    ''' <summary>
    ''' Ids of the rows the constructor inserts, used as default contact and supporter in Configure
    ''' and as the owner of the seeded tickets.
    ''' </summary>
    Private contact, supporter As Long

    ''' <summary>Empties both mailboxes (all folders) and seeds a supporter and a contact with a user of their own.</summary>
    Public Sub New()
        ' Subfolder paths such as Maildir/.Erledigt/cur also contain "/cur/", so IMAP target
        ' folders are emptied too, while files in tmp are left alone; the IMAP test's count of two
        ' moved files depends on this.
        For Each f In Directory.GetFiles(Boxes, "*", SearchOption.AllDirectories)
            If f.Contains("/Maildir/") AndAlso (f.Contains("/cur/") OrElse f.Contains("/new/")) Then File.Delete(f)
        Next
        ' The address is passed once and fills both username and email; RETURNING hands back the
        ' new id as the scalar Sql returns.
        supporter = CLng(Sql("INSERT INTO hm_Users (name, username, email, sendEmail) VALUES ('Sven Support', @p0, @p0, 1) RETURNING user_id", sven))
        Dim user As Long = CLng(Sql("INSERT INTO hm_Users (name, username, email) VALUES ('Anna Berger', @p0, @p0) RETURNING user_id", anna))
        contact = CLng(Sql("INSERT INTO hm_Contacts (name, email, published, user_id) VALUES ('Anna Berger', @p0, 1, @p1) RETURNING contact_id", anna, user))
    End Sub

    ''' <summary>Removes the tickets of this test's contact, so that no other test meets them.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only tickets are removed; the users, contact and import records stay behind, and the
        ' per-instance suffix keeps them from clashing with later tests.
        Sql("DELETE FROM hm_Ticket WHERE ContactID = @p0", contact)
    End Sub

    Private Sub Configure(ParamArray settings() As String)
        ' The defaults are appended after the test's own pairs, and the service keeps the first
        ' value of a key, so Configure("MAILSUPPORT", "0") writes MAILSUPPORT twice and the 0
        ' wins. Arguments must come in key/value pairs.
        ServiceEnv.Configure(settings.Concat({"MAIL2TICKET_ACTIVE", "1", "MAIL2TICKET_DEFCONTACT", contact.ToString(), "MAIL2TICKET_DEFSUPPORTER", supporter.ToString(), "REPLAYTOSENDER", "1", "MAILSUPPORT", "1"}).ToArray())
    End Sub

    Private Shared Sub Drop(ByVal box As String, ByVal eml As String)
        ' A fresh name per call, so dropping the same mail twice yields two files.
        Dim name As String = Guid.NewGuid().ToString("N")
        ' CRLF is first folded to LF and then every LF widened to CRLF, so mixed input such as "a"
        ' CRLF "b" LF "c" becomes "a" CRLF "b" CRLF "c" with no doubled CR. Writing into tmp and
        ' then moving into new follows Maildir delivery, so the reader never sees a half-written
        ' file.
        File.WriteAllText(Boxes & box & "/Maildir/tmp/" & name, eml.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
        File.Move(Boxes & box & "/Maildir/tmp/" & name, Boxes & box & "/Maildir/new/" & name)
    End Sub

    ''' <summary>
    ''' The Message-ID is id plus the suffix, the form Ticket looks up; each extra header in headers
    ''' must end with vbLf because it is spliced in before Date. The body "Text von " &amp; id lets
    ''' tests find a mail's text in later notifications.
    ''' </summary>
    Private Function Mail(ByVal id As String, ByVal subject As String, Optional ByVal from As String = Nothing, Optional ByVal headers As String = "") As String
        Return "From: Anna Berger <" & If(from, anna) & ">" & vbLf & "To: support@elrorix.test" & vbLf & "Subject: " & subject & vbLf &
            "Message-ID: <" & id & u & "@elrorix.test>" & vbLf & headers & "Date: Mon, 14 Dec 2026 09:30:00 +0100" & vbLf & vbLf & "Text von " & id & vbLf
    End Function

    Private Function Ticket(ByVal id As String) As Object
        ' MAX picks the newest successful import when several exist. With no OK row the result is
        ' DBNull, and the CInt or CLng around every call then throws, failing the test at that
        ' point.
        Return Sql("SELECT MAX(TicketID) FROM hm_TicketFromEmail WHERE MessageID = @p0 AND ImportStatus = 'OK'", id & u & "@elrorix.test")
    End Function

    Private Shared Function Files(ByVal dir As String) As String()
        ' Lists only files directly in the folder, not in its subfolders.
        Return Directory.GetFiles(Boxes & dir)
    End Function

    ''' <summary>The mails the SMTP server stored, optionally only those to that recipient.</summary>
    Private Shared Function Sent(Optional ByVal address As String = Nothing) As List(Of IMail)
        ' The store is shared and nothing filters by time, so mails from earlier tests are
        ' included; only the suffixed addresses make a recipient filter specific. Only To
        ' recipients count.
        Return Directory.GetFiles("/var/tmp/elrorix/smtp/Maildir/new").Select(Function(f) New MailBuilder().CreateFromEml(File.ReadAllBytes(f))).
            Where(Function(m) address Is Nothing OrElse m.To.SelectMany(Function(a) a.GetMailboxes()).Any(Function(b) b.Address = address)).ToList()
    End Function

    <Fact>
    Public Sub Pop3MailBecomesTicketWithAttachmentAndRepliesUpdateIt()
        Sql("INSERT INTO hm_MailAccounts (Active, MailServer, MailUser, MailPassword, SecureConnection, LeaveMessages, ContactID, SupporterID) VALUES (1, 'localhost', 'second@elrorix.test', 'second', 'STARTTLS', 0, @p0, @p1)", contact, supporter)
        Try
            ' The fixture is rewritten so its sender is this instance's contact and its Message-ID
            ' becomes "a" plus the suffix, which Ticket("a") then finds.
            Dim drucker As String = File.ReadAllText(Path.Combine(BaseDir, "data", "drucker.eml")).Replace("anna.berger@", "anna." & u & "@").Replace("drucker-1@", "a" & u & "@")
            Drop("support@elrorix.test", drucker)
            Drop("second@elrorix.test", Mail("b", "Zweites Postfach"))
            Configure()
            ' The assertions that follow rely on OnStart having already processed both boxes;
            ' after that, further rounds run only through RunRound.
            Dim service = StartService()
            Dim t As Integer = CInt(Ticket("a"))
            ' Three values are compared at once as arrays: the ticket's contact, its status and
            ' its event count.
            Assert.Equal({contact, 17L, 1L}, {CLng(Sql("SELECT ContactID FROM hm_Ticket WHERE ID = @p0", t)), CLng(Sql("SELECT TicketStatusID FROM hm_Ticket WHERE ID = @p0", t)), CLng(Sql("SELECT COUNT(*) FROM hm_TicketEvent WHERE TicketID = @p0", t))})
            Dim stored As String = CStr(Sql("SELECT ChangedFileName FROM hm_Attachment A JOIN hm_TicketAttachment T ON T.AttachmentID = A.AttachmentID WHERE T.TicketID = @p0 AND A.FileName = 'fehler.pdf'", t))
            ' The stored upload must hold exactly the bytes of the fixture's attachment.
            Assert.Equal(Convert.FromBase64String("JVBERi0xLjQKJcOkw7w="), File.ReadAllBytes(Path.Combine(ConfigDir, "upload", stored)))
            Assert.Contains(Sent(anna), Function(m) m.Subject.Contains("(#" & t & ")"))
            Assert.Contains(Sent(sven), Function(m) m.Subject.Contains("(#" & t & ")") AndAlso m.Html.StartsWith("Supporter: "))
            Assert.Equal(contact, CLng(Sql("SELECT ContactID FROM hm_Ticket WHERE ID = @p0", Ticket("b"))))
            Assert.Empty(Files("support@elrorix.test/Maildir/new").Concat(Files("support@elrorix.test/Maildir/cur")).Concat(Files("second@elrorix.test/Maildir/cur")))

            ' The same mail again is not imported twice; a reply naming the ticket adds to it.
            Drop("support@elrorix.test", drucker)
            ' The "(#id)" in the subject is what ties the reply to the existing ticket.
            Drop("support@elrorix.test", Mail("r", "AW: Drucker (#" & t & ")"))
            ' Gives the ticket a supporter so that the update notification checked below has a
            ' recipient.
            Sql("UPDATE hm_Ticket SET SupporterID = @p0 WHERE ID = @p1", supporter, t)
            RunRound(service)
            ' Reloaded each round, the account list holds the configured box, the one account and its empty end, no more.
            Assert.Equal(3, ElroRix.MainModule.MAILACCOUNTS.Length)
            Assert.Contains(Sent(sven), Function(m) m.Subject.Contains("bearbeitet(#" & t & ")") AndAlso m.Html.Contains("Text von r"))
            Assert.Equal(t, CInt(Ticket("r")))
            ' Two events after the reply, the new status, and still one import record for the
            ' re-dropped fixture.
            Assert.Equal({2L, 13L, 1L}, {CLng(Sql("SELECT COUNT(*) FROM hm_TicketEvent WHERE TicketID = @p0", t)), CLng(Sql("SELECT TicketStatusID FROM hm_Ticket WHERE ID = @p0", t)), CLng(Sql("SELECT COUNT(*) FROM hm_TicketFromEmail WHERE MessageID = @p0", "a" & u & "@elrorix.test"))})
            Assert.Empty(Files("support@elrorix.test/Maildir/new").Concat(Files("support@elrorix.test/Maildir/cur")))
        Finally
            ' Deletes every mail account, not only this test's, so no later round polls the second
            ' box.
            Sql("DELETE FROM hm_MailAccounts")
        End Try
    End Sub

    <Fact>
    Public Sub UnknownSenderAutoReplyBlacklistAndReplyToMissingTicketAreHandledOnce()
        Dim stranger As String = "fremd." & u & "@elrorix.test"
        Sql("INSERT INTO hm_MailBlacklist (Mailaddress) VALUES (@p0)", "spam." & u & "@elrorix.test")
        ' The child's TicketReferenzID names a parent the test never inserts, which is why the
        ' reply to it must be refused.
        Dim child As Long = CLng(Sql("INSERT INTO hm_Ticket (ContactID, TicketDescr, TicketStatusID, TicketReferenzID) VALUES (@p0, 'Kind', 1, 2147483000) RETURNING ID", contact))
        Drop("support@elrorix.test", Mail("x", "Von unbekannt", stranger))
        Drop("support@elrorix.test", Mail("y", "Abwesend", headers:="Auto-Submitted: auto-replied" & vbLf))
        Drop("support@elrorix.test", Mail("z", "Werbung", "spam." & u & "@elrorix.test"))
        Drop("support@elrorix.test", Mail("m", "AW: Kind (#" & child & ")"))
        ' Turns on the auto-reply check and the administrator notice for unknown senders; the
        ' Auto-Submitted header on mail "y" is what the check is meant to catch.
        Configure("M2T_CHECKAUTOREPLYS", "1", "M2T_INFORMADMINUNKNOWNSENDER", "1")
        StartService()
        ' The unknown sender's ticket goes to the default contact, and the administrator hears of it.
        Assert.Equal(contact, CLng(Sql("SELECT ContactID FROM hm_Ticket WHERE ID = @p0", Ticket("x"))))
        ' The notice is HTML, so the angle brackets around the address appear escaped; Sent() is
        ' unfiltered because the notice goes to the administrator from elrorix.ini.
        Assert.Contains("Der Kontakt [Anna Berger, &lt;" & stranger & "&gt;] existiert in der BRIVAFEN DB nicht.", Sent().Select(Function(m) m.Html))
        ' Auto-reply and blacklisted sender leave no trace; a reply to a child ticket whose parent is gone is refused once, not retried.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM hm_TicketFromEmail WHERE MessageID IN (@p0, @p1)", "y" & u & "@elrorix.test", "z" & u & "@elrorix.test")))
        ' One FEHLER row is what keeps the mail from being retried.
        Assert.Equal("FEHLER", Sql("SELECT ImportStatus FROM hm_TicketFromEmail WHERE MessageID = @p0", "m" & u & "@elrorix.test"))
        Assert.Empty(Files("support@elrorix.test/Maildir/new").Concat(Files("support@elrorix.test/Maildir/cur")))
    End Sub

    <Fact>
    Public Sub ReplyWithSupporterMailOffSkipsSupporterMail()
        Dim t As Long = CLng(Sql("INSERT INTO hm_Ticket (ContactID, TicketDescr, TicketStatusID) VALUES (@p0, 'Offen', 1) RETURNING ID", contact))
        Drop("support@elrorix.test", Mail("s", "AW: Offen (#" & t & ")"))
        Configure("MAILSUPPORT", "0")
        ' The log is one file per day, so only text written after this point is searched.
        Dim before As Integer = LogText().Length
        StartService()
        Assert.Equal(t, CLng(Ticket("s")))
        Assert.Contains("<MAILSUPPORT=0>: Es wird kein Supporter per Email informiert!", LogText().Substring(before))
    End Sub

    <Fact>
    Public Sub ImapKeepsMailSeenInFolderAndDeletesItFromSecondMailbox()
        ' No SupporterID is given, unlike the POP3 test.
        Sql("INSERT INTO hm_MailAccounts (Active, MailServer, MailUser, MailPassword, SecureConnection, LeaveMessages, ContactID) VALUES (1, 'localhost', 'second@elrorix.test', 'second', 'TLS', 0, @p0)", contact)
        Try
            Drop("support@elrorix.test", Mail("c", "Per IMAP"))
            Drop("second@elrorix.test", Mail("d", "Per IMAP zweites Postfach"))
            Configure("M2T_CONNECTIONTYPE", "IMAP", "MAIL2TICKET_POP3SRV", "localhost", "MAIL2TICKET_POP3_SECURE_CONNECTION", "STARTTLS", "MAIL2TICKET_POP3LEAVE_MSG", "1", "M2T_IMAPFOLDER", "Erledigt")
            Dim service = StartService()
            Dim t As Integer = CInt(Ticket("c"))
            Assert.NotEqual(t, CInt(Ticket("d")))
            Assert.Empty(Files("support@elrorix.test/Maildir/new").Concat(Files("support@elrorix.test/Maildir/cur")).Concat(Files("second@elrorix.test/Maildir/new")).Concat(Files("second@elrorix.test/Maildir/cur")))
            ' Maildir stores a seen message with the info suffix ":2,S", so the single moved file
            ' proves it was marked seen.
            Assert.EndsWith(":2,S", Assert.Single(Files("support@elrorix.test/Maildir/.Erledigt/cur")))

            ' Put back into the inbox, the mail is not imported again but moved once more.
            Drop("support@elrorix.test", Mail("c", "Per IMAP"))
            RunRound(service)
            ' Still one import record: the repeated Message-ID is recognised and not imported
            ' again.
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_TicketFromEmail WHERE MessageID = @p0", "c" & u & "@elrorix.test")))
            Assert.Empty(Files("support@elrorix.test/Maildir/new").Concat(Files("support@elrorix.test/Maildir/cur")))
            Assert.Equal(2, Files("support@elrorix.test/Maildir/.Erledigt/cur").Length)
        Finally
            Sql("DELETE FROM hm_MailAccounts")
        End Try
    End Sub

    <Fact>
    Public Sub NamelessPartsWithASlashInTheirContentIdAreSavedAndLinked()
        ' {0} takes an optional Content-Disposition line and {1} the mail id; the Content-ID holds
        ' a slash and the image part has no file name.
        Dim part As String = "--b" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "Text" & vbLf & "--b" & vbLf & "Content-Type: image/png" & vbLf & "{0}Content-ID: <teil/{1}" & u & "@elrorix.test>" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & vbLf & "iVBORw0KGgo=" & vbLf & "--b--" & vbLf
        ' "e" is multipart/mixed with an explicit attachment disposition; "v" is multipart/related
        ' with none, as for an inline image.
        Drop("support@elrorix.test", Mail("e", "Anhang ohne Namen", headers:="MIME-Version: 1.0" & vbLf & "Content-Type: multipart/mixed; boundary=b" & vbLf) & String.Format(part, "Content-Disposition: attachment" & vbLf, "e"))
        Drop("support@elrorix.test", Mail("v", "Bild ohne Namen", headers:="MIME-Version: 1.0" & vbLf & "Content-Type: multipart/related; boundary=b" & vbLf) & String.Format(part, "", "v"))
        Configure()
        StartService()
        For Each id In {"e", "v"}
            ' Each ticket must link exactly one attachment, the nameless image part.
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_TicketAttachment WHERE TicketID = @p0", Ticket(id))))
        Next
    End Sub

End Class
