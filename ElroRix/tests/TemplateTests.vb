Imports System.IO
Imports Xunit

''' <summary>Tickets from due ticket templates in the service's round.</summary>
<Collection("service")>
Public Class TemplateTests

    <Fact>
    Public Sub DueTemplatesBecomeTicketsWithTheirDataAndMails()
        Configure("MAILSUPPORT", "1", "NOTIFYCONTACT", "1", "NOTIFYCONTACTOPEN", "1")
        ' For example, at hh:mm:57 the wait ends at hh:(mm+1):03, so the HH:mm written for
        ' template 502 and the service's check fall in the same minute.
        If Now.Second >= 55 Then Threading.Thread.Sleep(6000) ' the daily template is due in this minute only
        Dim since As DateTime = Now
        ' IDs 501 to 503 belong to this test. Clearing them and the tickets made from them first
        ' lets the test run again after a failed run left rows behind.
        For Each table As String In {"hm_TicketTemplate", "hm_TicketTemplateGroup", "hm_TicketTemplateSupporter", "hm_TicketTemplateAttachment", "hm_DefFieldValueTemplate"}
            Sql("DELETE FROM " & table & " WHERE TicketTemplateID BETWEEN 501 AND 503")
        Next
        Sql("DELETE FROM hm_Ticket WHERE CreatedFromTemplateID BETWEEN 501 AND 503; DELETE FROM hm_Users WHERE user_id IN (501, 502); DELETE FROM hm_Contacts WHERE contact_id = 501; DELETE FROM hm_UserGroups WHERE group_id = 501;" &
            "DELETE FROM hm_Attachment WHERE AttachmentID = 501; DELETE FROM hm_UserDefFieldValueTemplate WHERE TemplateID = 501")
        Sql("INSERT INTO hm_Users (user_id, name, username, email, sendEmail) VALUES (501, 'Vorlagen Autor', 't2tautor', 't2t-autor@elrorix.test', 0), (502, 'Vera Vorlage', 't2tsupport', 't2t-supporter@elrorix.test', 1);" &
            "INSERT INTO hm_UserGroups (user_id, group_id) VALUES (502, 501);" &
            "INSERT INTO hm_Contacts (contact_id, name, email) VALUES (501, 'Karl Kontakt', 't2t-contact@elrorix.test')")
        ' Template 501 has RepeatMode 6, RepeatDays 7 and no start time. Template 502 has
        ' RepeatMode 2 and starts this minute. Template 503 has RepeatMode 2 and starts two hours
        ' from now. The asserts expect tickets for 501 and 502 only.
        Sql("INSERT INTO hm_TicketTemplate (TicketTemplateID, ShortDescr, LongDescr, GroupID, PrioID, CreateUserID, ContactID, RepeatMode, RepeatDays, StartTimePoint, isActive) VALUES " &
            "(501, 'Wartung Server', 'Server prüfen', 501, 2, 501, 501, 6, 7, NULL, 1), (502, 'Täglicher Check', NULL, 0, 2, 501, 501, 2, NULL, @p0, 1), (503, 'Später', NULL, 0, 2, 501, 501, 2, NULL, @p1, 1)",
            Now.ToString("HH:mm"), Now.AddHours(2).ToString("HH:mm"))
        ' Group, supporter, attachment and field values are linked to template 501 only, and its
        ' ticket is checked for a copy of each.
        Sql("INSERT INTO hm_TicketTemplateGroup VALUES (501, 501); INSERT INTO hm_TicketTemplateSupporter VALUES (501, 502);" &
            "INSERT INTO hm_Attachment (AttachmentID, FileName, ChangedFileName) VALUES (501, 'plan.txt', 't2t-plan.txt'); INSERT INTO hm_TicketTemplateAttachment VALUES (501, 501);" &
            "INSERT INTO hm_DefFieldValueTemplate VALUES (501, 'Serverraum'); INSERT INTO hm_UserDefFieldValueTemplate VALUES (501, 77)")
        ' The attachment file itself must exist in upload, because the test reads the ticket's
        ' copy back and expects the content Plan.
        File.WriteAllText(Path.Combine(ConfigDir, "upload", "t2t-plan.txt"), "Plan")

        StartService()

        Dim ticket As Integer = CInt(Sql("SELECT ID FROM hm_Ticket WHERE CreatedFromTemplateID = 501"))
        ' The query returns the description only when status 17 and contact 501 also match, so one
        ' Equal checks all three.
        Assert.Equal("Wartung Server", CStr(Sql("SELECT TicketDescr FROM hm_Ticket WHERE ID = @p0 AND TicketStatusID = 17 AND ContactID = 501", ticket)))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_Ticket WHERE CreatedFromTemplateID = 502")))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM hm_Ticket WHERE CreatedFromTemplateID = 503")))
        ' LastCreation must be set on both templates that produced tickets, and on neither of the
        ' others.
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM hm_TicketTemplate WHERE TicketTemplateID IN (501, 502) AND LastCreation IS NOT NULL")))
        Assert.Equal(501, CInt(Sql("SELECT GroupID FROM hm_TicketGroup WHERE TicketID = @p0", ticket)))
        Assert.Equal(502, CInt(Sql("SELECT UserID FROM hm_TicketSupporter WHERE TicketID = @p0", ticket)))
        ' The copy is found by its original file name plan.txt. Its stored name may differ, and
        ' the file under that stored name must hold the original text.
        Dim copy As String = CStr(Sql("SELECT A.ChangedFileName FROM hm_TicketAttachment T JOIN hm_Attachment A ON A.AttachmentID = T.AttachmentID WHERE T.TicketID = @p0 AND A.FileName = 'plan.txt'", ticket))
        Assert.Equal("Plan", File.ReadAllText(Path.Combine(ConfigDir, "upload", copy)))
        Assert.Equal("Serverraum", CStr(Sql("SELECT FieldValue1 FROM hm_DefFieldValue WHERE TicketID = @p0", ticket)))
        Assert.Equal(77, CInt(Sql("SELECT UserDefFieldValueID FROM hm_UserDefFieldValueTicket WHERE TicketID = @p0", ticket)))
        Assert.Equal("Server prüfen", CStr(Sql("SELECT EventDescr FROM hm_TicketEvent WHERE TicketID = @p0", ticket)))
        Assert.Contains(MailsTo("t2t-contact@elrorix.test", since), Function(m) m.Subject.Contains("(#" & ticket & ")"))
        ' The supporter's mail must name the ticket number in its subject and also start its HTML
        ' with the Supporter prefix and the description.
        Assert.Contains(MailsTo("t2t-supporter@elrorix.test", since), Function(m) m.Subject.Contains("(#" & ticket & ")") AndAlso m.Html.StartsWith("Supporter: Wartung Server"))
        ' Deactivating the templates keeps later rounds in other tests from making more tickets
        ' from them.
        Sql("UPDATE hm_TicketTemplate SET isActive = 0 WHERE TicketTemplateID BETWEEN 501 AND 503; DELETE FROM hm_Ticket WHERE CreatedFromTemplateID BETWEEN 501 AND 503")
    End Sub

End Class
