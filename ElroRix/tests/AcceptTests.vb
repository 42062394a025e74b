Imports Xunit

''' <summary>Automatic acceptance of due-date change requests in the service's round.</summary>
<Collection("service")>
Public Class AcceptTests

    ''' <summary>
    ''' Seeds three tickets, each with one due-date change request, runs the service's start, and
    ''' checks which requests were accepted, which was left pending, and who was mailed.
    ''' </summary>
    <Fact>
    Public Sub RequestsOlderThanFourDaysAreAcceptedAndEachContactIsMailed()
        ' All four notification switches are on, so the mail check below expects both a contact
        ' mail and a supporter mail for each accepted request.
        Configure("NOTIFYCONTACT", "1", "NOTIFYCONTACTEDIT", "1", "NOTIFYSUPPORTEDITACTIVE", "1", "NOTIFYSUPPORTEDITSUPPORTER", "1")
        ' Mails are counted only from this moment, so mails sent by earlier tests don't count.
        Dim since As DateTime = Now
        ' Removes rows left by an earlier run, keyed by the 'Frist ' descriptions and the fixed
        ' ids 511 and 512, so the inserts with fixed ids below cannot collide. Change requests go
        ' first because they are found through their tickets.
        Sql("DELETE FROM hm_TicketDesireDateChange WHERE TicketID IN (SELECT ID FROM hm_Ticket WHERE TicketDescr LIKE 'Frist %');" &
            "DELETE FROM hm_Ticket WHERE TicketDescr LIKE 'Frist %'; DELETE FROM hm_Contacts WHERE contact_id IN (511, 512);" &
            "DELETE FROM hm_Users WHERE user_id IN (511, 512); DELETE FROM hm_TicketSupporter WHERE UserID IN (511, 512)")
        Sql("INSERT INTO hm_Contacts (contact_id, name, email) VALUES (511, 'Anna Antrag', 'aa-contact1@elrorix.test'), (512, 'Bernd Bitte', 'aa-contact2@elrorix.test');" &
            "INSERT INTO hm_Users (user_id, name, username, email, sendEmail) VALUES (511, 'Sven Eins', 'aasupp1', 'aa-supp1@elrorix.test', 1), (512, 'Sara Zwei', 'aasupp2', 'aa-supp2@elrorix.test', 1)")
        ' The old due date is tomorrow at noon. The asserts compare against it, against it plus
        ' two days and against it plus ten days.
        Dim oldDue As DateTime = Now.Date.AddDays(1).AddHours(12)
        Dim tickets As New List(Of Integer)
        For i As Integer = 1 To 3
            ' Ticket 2 belongs to contact 512 and the other two belong to 511. All start in status
            ' 2 with the same old due date. The result of LAST_INSERT_ID is read as the new ticket
            ' id.
            tickets.Add(CInt(Sql("INSERT INTO hm_Ticket (ContactID, TicketDescr, TicketStatusID, TicketDesireDate, CreateDate, UpdateDate) VALUES (@p0, @p1, 2, @p2, NOW(), NOW()); SELECT LAST_INSERT_ID()",
                                 If(i = 2, 512, 511), "Frist " & i, oldDue)))
            ' The list is zero-based, so ticket i is tickets(i - 1). Each ticket gets a supporter
            ' whose id matches its contact's id, plus one first event.
            Sql("INSERT INTO hm_TicketSupporter (TicketID, UserID) VALUES (@p0, @p1); INSERT INTO hm_TicketEvent (TicketID, TicketStatusID, EventDescr, CreateDate) VALUES (@p0, 1, 'Bitte erledigen', NOW())", tickets(i - 1), If(i = 2, 512, 511))
        Next
        ' 1: a future date asked for 5 days ago; 2: a date already past, asked for 5 days ago; 3: asked for only a day ago
        Sql("INSERT INTO hm_TicketDesireDateChange (TicketID, DesireDate, CreateDate, UserID) VALUES (@p0, @p3, NOW() - INTERVAL 5 DAY, 511), (@p1, NOW() - INTERVAL 1 DAY, NOW() - INTERVAL 5 DAY, 512), (@p2, @p3, NOW() - INTERVAL 1 DAY, 511)",
            tickets(0), tickets(1), tickets(2), oldDue.AddDays(10))

        ' The requests are expected to be handled by the time the service has started.
        StartService()

        ' Request 1 is five days old and asks for a future date. It is accepted: the ticket takes
        ' the requested date (old due plus 10 days) and ends in status 5 with escalation type 11.
        Assert.Equal(oldDue.AddDays(10), CDate(Sql("SELECT TicketDesireDate FROM hm_Ticket WHERE ID = @p0 AND TicketStatusID = 5 AND EscalationType = 11", tickets(0))))
        ' Request 2 is also old but asks for a date already past. The test expects the ticket's
        ' due date to end two days after its old value, not at the requested date.
        Assert.Equal(oldDue.AddDays(2), CDate(Sql("SELECT TicketDesireDate FROM hm_Ticket WHERE ID = @p0 AND TicketStatusID = 5", tickets(1))))
        ' Request 3 is only a day old, so its ticket keeps status 2 and the old due date.
        Assert.Equal(oldDue, CDate(Sql("SELECT TicketDesireDate FROM hm_Ticket WHERE ID = @p0 AND TicketStatusID = 2", tickets(2))))
        ' Only request 3's row may remain. GROUP_CONCAT of a single id converts back to that id,
        ' while two remaining rows would give "a,b" and the CInt would fail.
        Assert.Equal(tickets(2), CInt(Sql("SELECT GROUP_CONCAT(TicketID) FROM hm_TicketDesireDateChange WHERE TicketID IN (@p0, @p1, @p2)", tickets(0), tickets(1), tickets(2))))
        ' The automatic acceptance event on ticket 2 carries UserID 512, the user who made that
        ' request, not the user of the other requests.
        Assert.Equal(512, CInt(Sql("SELECT UserID FROM hm_TicketEvent WHERE TicketID = @p0 AND TicketStatusID = 5 AND EventDescr = 'Änderung des Fälligkeitstermins wurde automatisch angenommen.'", tickets(1))))
        ' Each tuple is mailbox prefix, subject prefix and the ticket's 1-based number, which
        ' gives both "Frist n" and tickets(n - 1). Contact 511 also owns the pending ticket 3, so
        ' the single-mail check shows ticket 3 produced no mail.
        For Each mail In {("aa-contact1", "Kontakt", 1), ("aa-supp1", "Supporter", 1), ("aa-contact2", "Kontakt", 2), ("aa-supp2", "Supporter", 2)}
            Assert.Equal({$"{mail.Item2}: Automatische Änderung der Fälligkeit für Ticket (#{tickets(mail.Item3 - 1)}) - Frist {mail.Item3}"},
                         MailsTo(mail.Item1 & "@elrorix.test", since).Select(Function(m) m.Subject))
        Next
        ' Removes the pending request and all test tickets. Users and contacts stay until the
        ' cleanup at the start of the next run.
        Sql("DELETE FROM hm_TicketDesireDateChange WHERE TicketID = @p0; DELETE FROM hm_Ticket WHERE TicketDescr LIKE 'Frist %'", tickets(2))
    End Sub

End Class
