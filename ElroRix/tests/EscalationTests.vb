Imports Xunit

''' <summary>Ticket escalation in the service's round: each kind raises the level, writes the history and the
''' in-app message and mails the recipients the code picks.</summary>
<Collection("service")>
Public Class EscalationTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this cleanup runs before every test in the
    ''' class.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM hm_Ticket WHERE TicketDescr LIKE 'Esk %'") ' left over by a failed run
    End Sub

    ''' <summary>Settings every escalation needs; the window 00:00-23:59 on the given days.</summary>
    Private Shared Function Escalation(ByVal days As String, ParamArray more() As String) As String()
        ' Seven "{0}" placeholders joined by commas. String.Format fills them all with one time,
        ' for example "00:00,00:00,…" for the seven days.
        Dim week As String = String.Join(",", Enumerable.Repeat("{0}", 7))
        ' The days value is repeated for all seven days, so "1" turns the window on every day and
        ' "0" turns it off every day. There are five levels, and the caller's pairs are appended
        ' after these.
        Return {"ESCALATIONMAILING", "1", "ESCALATIONLEVELS", "5", "ESCALATION_DAYS", String.Join(",", Enumerable.Repeat(days, 7)),
                "ESCALATION_START2", String.Format(week, "00:00"), "ESCALATION_STOP2", String.Format(week, "23:59")}.Concat(more).ToArray()
    End Function

    ''' <summary>A new ticket "Esk name" with its first event, changed by the SET clause.</summary>
    Private Shared Function Ticket(ByVal name As String, Optional ByVal changes As String = Nothing) As Integer
        ' Every test ticket starts in status 2 with priority 2, was created two days ago, is due
        ' in ten days, and was updated now, so it is neither idle nor overdue until changed.
        Dim id As Integer = CInt(Sql("INSERT INTO hm_Ticket (TicketDescr, TicketStatusID, TicketPrioID, CreateDate, UpdateDate, TicketDesireDate) VALUES (@p0, 2, 2, NOW() - INTERVAL 2 DAY, NOW(), NOW() + INTERVAL 10 DAY); SELECT LAST_INSERT_ID()", "Esk " & name))
        ' The changes are column assignments pasted into the SET clause, so callers can set any
        ' ticket columns, including SQL expressions such as NOW() - INTERVAL 2 HOUR.
        If changes IsNot Nothing Then Sql("UPDATE hm_Ticket SET " & changes & " WHERE ID = @p0", id)
        ' The first event is written after the changes, with its own current time.
        Sql("INSERT INTO hm_TicketEvent (TicketID, TicketStatusID, EventDescr, CreateDate) VALUES (@p0, 1, 'Bitte erledigen', NOW())", id)
        Return id
    End Function

    ''' <summary>User (with group membership) for the escalation mails.</summary>
    Private Shared Sub User(ByVal id As Integer, ByVal email As String, Optional ByVal group As Integer = 0)
        ' Deleting first makes the fixed ids reusable across runs. Name, username and email are
        ' all the address, and sendEmail is 1 unless a test changes it.
        Sql("DELETE FROM hm_Users WHERE user_id = @p0; DELETE FROM hm_UserGroups WHERE user_id = @p0; INSERT INTO hm_Users (user_id, name, username, email, sendEmail) VALUES (@p0, @p1, @p1, @p1, 1)", id, email)
        ' A group of 0 means no membership.
        If group > 0 Then Sql("INSERT INTO hm_UserGroups (user_id, group_id) VALUES (@p0, @p1)", id, group)
    End Sub

    ''' <summary>"level type" of the ticket, then its history rows as "level/type".</summary>
    Private Shared Function State(ByVal id As Integer) As String
        ' For example, "1 7 1/7" is level 1, type 7 and one history row. CONCAT_WS skips NULLs, so
        ' a ticket never escalated gives "", as the tests expect.
        Return CStr(Sql("SELECT CONCAT_WS(' ', T.EscalationLevel, T.EscalationType, (SELECT GROUP_CONCAT(CONCAT(H.EscalationLevel, '/', H.EscalationType)) FROM hm_EscalationHistory H WHERE H.TicketID = T.ID)) FROM hm_Ticket T WHERE T.ID = @p0", id))
    End Function

    ''' <summary>The users of the in-app message of the given type about the ticket.</summary>
    Private Shared Function MessageUsers(ByVal id As Integer, ByVal type As Integer) As String
        ' Messages are matched by the "(#id)" text they carry. The user ids come back sorted and
        ' comma-joined, or as Nothing when there are none.
        Return CStr(Sql("SELECT GROUP_CONCAT(U.UserID ORDER BY U.UserID) FROM hm_Messages M JOIN hm_UserMessages U ON U.MessageID = M.ID WHERE M.MessageTypeID = @p1 AND M.Message LIKE @p0", "%(#" & id & ")%", type))
    End Function

    ''' <summary>
    ''' Subjects of the mails to the address since the given time.
    ''' </summary>
    Private Shared Function Subjects(ByVal email As String, ByVal since As DateTime) As String()
        Return MailsTo(email, since).Select(Function(m) m.Subject).ToArray()
    End Function

    ''' <summary>
    ''' With the escalation window closed on every day, only the SLA escalation may act.
    ''' </summary>
    <Fact>
    Public Sub OutsideTheSupportWindowOnlyTheSlaEscalates()
        ' Days "0" closes the window, while simple and due-date escalation are configured so that
        ' the idle ticket would escalate if they ran.
        Configure(Escalation("0", "SIMPLE_ESCALATION", "1", "ESCALATIONSTEPS", "60,60,60,60,60", "DESIREDATE_ESCALATION", "1", "DESIREINTERVAL", "60", "DESIREDIFF", "60"))
        Dim since As DateTime = Now
        User(521, "esc-sla@elrorix.test", 521)
        ' SLA 521 for service 521, with escalation group row (521, 1, 521, 1), whose member is the
        ' user just created.
        Sql("DELETE FROM hm_ServiceLvlAgreement WHERE ID = 521; DELETE FROM hm_ServiceEscalationGroup WHERE ServiceID = 521;" &
            "INSERT INTO hm_ServiceLvlAgreement (ID, ServiceLvlID, ServiceID) VALUES (521, 521, 521); INSERT INTO hm_ServiceEscalationGroup VALUES (521, 1, 521, 1)")
        Dim sla As Integer = Ticket("SLA", "SLAID = 521, ServiceID = 521")
        ' The level-1 time is an hour past and the level-2 time is an hour ahead, so exactly one
        ' SLA step is due.
        Sql("DELETE FROM hm_TicketEscalation WHERE TicketID = @p0; INSERT INTO hm_TicketEscalation (TicketID, currentlvl, Esc_lvl_1, Esc_lvl_2) VALUES (@p0, 0, NOW() - INTERVAL 1 HOUR, NOW() + INTERVAL 1 HOUR)", sla)
        ' Two hours idle and an hour overdue: it would escalate inside the window, so its empty
        ' state shows the window held.
        Dim idle As Integer = Ticket("liegt", "UpdateDate = NOW() - INTERVAL 2 HOUR, TicketDesireDate = NOW() - INTERVAL 1 HOUR")

        Dim service = StartService()

        ' The SLA escalation raises the ticket to level 1 with type 0.
        Assert.Equal("1 0 1/0", State(sla))
        ' The SLA record advances to level 1 and stamps the time that level was reached.
        Assert.Equal(1, CInt(Sql("SELECT currentlvl FROM hm_TicketEscalation WHERE TicketID = @p0 AND reached_lvl_1 IS NOT NULL", sla)))
        Assert.Equal("521", MessageUsers(sla, 20))
        Assert.Equal({"Brivafen Ticketing: Die Eskalationsstufe hat sich für das Serviceticket (#" & sla & ") geändert"}, Subjects("esc-sla@elrorix.test", since))
        ' A second round with the level-2 time still ahead leaves the level and history unchanged.
        RunRound(service) ' the next SLA level is not due yet
        Assert.Equal("1 0 1/0", State(sla))
        Assert.Equal("", State(idle))
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1)", sla, idle)
    End Sub

    <Fact>
    Public Sub InsideTheSupportWindowCategorySimpleAndDueDateEscalationRaiseTheirTickets()
        ' The window ends at 23:59, so in that minute the test waits past midnight so that the
        ' whole run falls in a fresh 00:00–23:59 window.
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        Configure(Escalation("1", "CATEGORY_ESCALATION", "1", "SIMPLE_ESCALATION", "1", "ESCALATIONSTEPS", "60,60,60,60,60", "DESIREDATE_ESCALATION", "1", "DESIREINTERVAL", "60", "DESIREDIFF", "60"))
        Dim since As DateTime = Now
        User(522, "esc-cat-supp@elrorix.test")
        User(523, "esc-cat-group@elrorix.test", 523)
        User(524, "esc-simple@elrorix.test", 524)
        User(525, "esc-due@elrorix.test")
        ' Category 522 has hint percents 10/50/90, steps of 1 and 2 minutes, extra addresses per
        ' step, contact notification on, and default group 523 with right 26. INSERT IGNORE is
        ' used because right 26 may already exist.
        Sql("DELETE FROM hm_Categories WHERE id = 522; DELETE FROM hm_GroupRights WHERE group_id = 523; DELETE FROM hm_Contacts WHERE contact_id = 522;" &
            "INSERT INTO hm_Categories (id, root_id, name, InformContact, DefaultGroupID, EscalationFirstHintPercent, EscalationSecondHintPercent, EscalationThirdHintPercent, EscalationFirstStepMinutes, EscalationSecondStepMinutes," &
            " EscalationFirstStepAddEmail, EscalationSecondStepAddEmail1, EscalationSecondStepAddEmail2, EscalationFirstHintSendMail, EscalationSecondHintSendMail, EscalationThirdHintSendMail)" &
            " VALUES (522, 522, 'Netzwerk', 1, 523, 10, 50, 90, 1, 2, 'esc-cat4@elrorix.test', 'esc-cat5a@elrorix.test', 'esc-cat5b@elrorix.test', 1, 1, 1);" &
            "INSERT INTO hm_GroupRights VALUES (523, 26); INSERT IGNORE INTO hm_Rights VALUES (26); INSERT INTO hm_Contacts (contact_id, name, email) VALUES (522, 'Clara Kontakt', 'esc-cat-contact@elrorix.test')")
        ' A category ticket due in three hours, expected to get the first hint (type 7) at level 1
        ' and a mail to its supporter.
        Dim fresh As Integer = Ticket("Kategorie neu", "CategoryID1 = 522, TicketDesireDate = NOW() + INTERVAL 3 HOUR")
        ' The event holds an image with a relative src, which the mail is expected to carry with
        ' the HTTPURL setting in front of it.
        Sql("UPDATE hm_TicketEvent SET EventDescr = 'Bild <img src=""index.php?bild=1"">' WHERE TicketID = @p0", fresh)
        ' Already at level 4 with type 10 and a day overdue, so the category escalation is
        ' expected to take it to level 5 with type 11.
        Dim overdue As Integer = Ticket("Kategorie Stufe 5", "CategoryID1 = 522, ContactID = 522, EscalationLevel = 4, EscalationType = 10, TicketDesireDate = NOW() - INTERVAL 1 DAY")
        Dim idle As Integer = Ticket("liegt", "UpdateDate = NOW() - INTERVAL 2 HOUR")
        Dim due As Integer = Ticket("fällig", "TicketPrioID = 3, TicketDesireDate = NOW() - INTERVAL 2 HOUR")
        ' @p0 is fresh, @p1 is idle and @p2 is due. Supporter 522 handles the category ticket,
        ' supporter 525 the overdue one, and group 524 the idle one.
        Sql("INSERT INTO hm_TicketSupporter (TicketID, UserID) VALUES (@p0, 522), (@p2, 525); INSERT INTO hm_TicketGroup (TicketID, GroupID) VALUES (@p1, 524)", fresh, idle, due)

        StartService()

        Assert.Equal("1 7 1/7", State(fresh))
        Assert.Equal({"Brivafen Ticketing: Erster Hinweis für das Ticket (#" & fresh & ")"}, Subjects("esc-cat-supp@elrorix.test", since))
        Assert.Equal("522", MessageUsers(fresh, 20))
        Assert.Contains("<img src=""" & Setting("HTTPURL") & "index.php?bild=1"">", MailsTo("esc-cat-supp@elrorix.test", since).Single().Html)
        ElroRix.sqlClientModule.CreateSQLConnection() ' the round leaves the shared connection closed
        ' With the connection reopened, the ticket class must still be able to load the ticket
        ' this round escalated.
        Assert.True((New ElroRix.newTicketClass With {.ticketID = fresh}).reloadTicketData())
        Assert.Equal("5 11 5/11", State(overdue))
        ' Level 5 mails the default group's member, both second-step addresses and the ticket's
        ' contact, once each.
        For Each address As String In {"esc-cat-group@elrorix.test", "esc-cat5a@elrorix.test", "esc-cat5b@elrorix.test", "esc-cat-contact@elrorix.test"}
            Assert.Equal({"Brivafen Ticketing: Die Eskalationsstufe hat sich für das Ticket (#" & overdue & ") geändert"}, Subjects(address, since))
        Next
        ' The first-step address is not mailed for this ticket's level-4 to level-5 step.
        Assert.Empty(Subjects("esc-cat4@elrorix.test", since))
        ' The level-5 in-app message, type 24, goes to the default group's member.
        Assert.Equal("523", MessageUsers(overdue, 24))
        ' Two hours idle against a 60-minute step gives simple escalation type 1, and the message
        ' goes to its group's member 524.
        Assert.Equal("1 1 1/1", State(idle))
        Assert.Equal({"Brivafen Ticketing: Die Eskalationsstufe hat sich für das Ticket (#" & idle & ") geändert"}, Subjects("esc-simple@elrorix.test", since))
        Assert.Equal("524", MessageUsers(idle, 20))
        ' Two hours past due against DESIREDIFF 60 gives due-date escalation type 2. The mail to
        ' the supporter shows priority 3.
        Assert.Equal("1 2 1/2", State(due))
        Assert.Contains("Priorität: 3", MailsTo("esc-due@elrorix.test", since).Single().Html)
        Assert.Equal("525", MessageUsers(due, 20))
        ' Group right rows are removed too, because group_id 523 is reused on the next run.
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1, @p2, @p3); DELETE FROM hm_GroupRights WHERE group_id = 523", fresh, overdue, idle, due)
    End Sub

    ''' <summary>
    ''' Priority escalation raises two tickets and mails the priority-specific extra recipients of
    ''' level 4 and level 5.
    ''' </summary>
    <Fact>
    Public Sub PriorityEscalationMailsTheExtraRecipientsOfLevelsFourAndFive()
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        ' Every priority uses 60-minute steps. The extras are two semicolon-separated urgent
        ' addresses with group 0 at level 4, a medium address with group 532 at level 5, and a
        ' general level-5 address.
        Configure(Escalation("1", "SIMPLE_ESCALATION", "1", "PRIORITY_ESCALATION", "1", "PRIORITY_LOW_ESCALATIONSTEPS", "60,60,60,60,60", "PRIORITY_MEDIUM_ESCALATIONSTEPS", "60,60,60,60,60",
                             "PRIORITY_HIGH_ESCALATIONSTEPS", "60,60,60,60,60", "PRIORITY_URGENT_ESCALATIONSTEPS", "60,60,60,60,60",
                             "EXTRA_NOTIF_ESCALATION", "1", "EXTRA_NOTIF_EMAIL_ACTIVE", "1", "EXTRA_NOTIF_URGENT_EMAIL_LEVEL4", "esc-urgent4a@elrorix.test;esc-urgent4b@elrorix.test", "EXTRA_NOTIF_URGENT_GROUP_LEVEL4", "0",
                             "EXTRA_NOTIF_MEDIUM_EMAIL_LEVEL5", "esc-medium5@elrorix.test", "EXTRA_NOTIF_MEDIUM_GROUP_LEVEL5", "532", "EXTRA_NOTIF_EMAIL_LEVEL5", "esc-general5@elrorix.test"))
        Dim since As DateTime = Now
        User(531, "esc-prio@elrorix.test")
        User(532, "esc-group5@elrorix.test", 532)
        Sql("DELETE FROM hm_Groups WHERE group_id = 532; INSERT INTO hm_Groups VALUES (532, 'Leitung')")
        ' The urgent ticket (priority 4) was last escalated at level 3 two hours ago and should
        ' reach level 4. The medium ticket (priority 2) at level 4 should reach level 5.
        Dim urgent As Integer = Ticket("dringend", "TicketPrioID = 4, EscalationLevel = 3, EscalationType = 1, EscalationDate = NOW() - INTERVAL 2 HOUR, UpdateDate = NOW() - INTERVAL 2 HOUR")
        Dim medium As Integer = Ticket("mittel", "TicketPrioID = 2, EscalationLevel = 4, EscalationType = 1, EscalationDate = NOW() - INTERVAL 2 HOUR, UpdateDate = NOW() - INTERVAL 2 HOUR")
        ' Both tickets share supporter 531, who is expected to get one mail for each.
        Sql("INSERT INTO hm_TicketSupporter (TicketID, UserID) VALUES (@p0, 531), (@p1, 531)", urgent, medium)

        StartService()

        Assert.Equal("4 1 4/1", State(urgent))
        Assert.Equal("5 1 5/1", State(medium))
        Dim subject As Func(Of Integer, String) = Function(id) "Brivafen Ticketing: Die Eskalationsstufe hat sich für das Ticket (#" & id & ") geändert"
        ' Both subjects are sorted before comparing, so the order the two mails were sent in
        ' doesn't matter.
        Assert.Equal({subject(urgent), subject(medium)}.OrderBy(Function(t) t), Subjects("esc-prio@elrorix.test", since).OrderBy(Function(t) t))
        For Each address As String In {"esc-urgent4a@elrorix.test", "esc-urgent4b@elrorix.test"}
            ' Each semicolon-separated level-4 address gets exactly the urgent ticket's mail.
            Assert.Equal({subject(urgent)}, Subjects(address, since))
        Next
        For Each address As String In {"esc-medium5@elrorix.test", "esc-group5@elrorix.test"}
            ' The medium level-5 address and the member of group 532 each get only the medium
            ' ticket's mail.
            Assert.Equal({subject(medium)}, Subjects(address, since))
        Next
        ' The general level-5 address is expected to get nothing when the priority-specific
        ' level-5 recipients apply.
        Assert.Empty(Subjects("esc-general5@elrorix.test", since))
        ' The level-4 message is type 23 and goes to the supporter only. The level-5 message is
        ' type 24 and also reaches group 532's member.
        Assert.Equal("531", MessageUsers(urgent, 23))
        Assert.Equal("531,532", MessageUsers(medium, 24))
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1)", urgent, medium)
    End Sub

    <Fact>
    Public Sub DueDateEscalationWaitsForTheDueDateAndRaisesATicketOnce()
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        Configure(Escalation("1", "SIMPLE_ESCALATION", "1", "ESCALATIONSTEPS", "60,60,60,60,60", "DESIREDATE_ESCALATION", "1", "DESIREINTERVAL", "60", "DESIREDIFF", "60"))
        ' Due in 30 minutes, so not yet due: the test expects it untouched.
        Dim soon As Integer = Ticket("bald fällig", "TicketDesireDate = NOW() + INTERVAL 30 MINUTE")
        Dim overdue As Integer = Ticket("überfällig", "TicketDesireDate = NOW() - INTERVAL 2 HOUR")
        Dim idle As Integer = Ticket("liegt", "UpdateDate = NOW() - INTERVAL 2 HOUR")
        ' Two required-action rows per ticket, so a join over them would return each ticket twice.
        ' The asserts expect one level and one history row anyway.
        Sql("INSERT INTO hm_TicketRequiredAction (TicketID) VALUES (@p0), (@p0), (@p1), (@p1)", overdue, idle) ' two required actions each

        StartService()

        Assert.Equal("", State(soon))
        Assert.Equal("1 2 1/2", State(overdue))
        ' An idle ticket that is not overdue gets simple escalation only: type 1 with one history
        ' row.
        Assert.Equal("1 1 1/1", State(idle))
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1, @p2); DELETE FROM hm_TicketRequiredAction WHERE TicketID IN (@p1, @p2)", soon, overdue, idle)
    End Sub

    <Fact>
    Public Sub PriorityAndActivityEscalationRaiseATicketOnceWhateverItsRows()
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        Configure(Escalation("1", "SIMPLE_ESCALATION", "1", "PRIORITY_ESCALATION", "1", "PRIORITY_LOW_ESCALATIONSTEPS", "60,60,60,60,60", "PRIORITY_MEDIUM_ESCALATIONSTEPS", "60,60,60,60,60",
                             "PRIORITY_HIGH_ESCALATIONSTEPS", "60,60,60,60,60", "PRIORITY_URGENT_ESCALATIONSTEPS", "60,60,60,60,60"))
        Dim idle As Integer = Ticket("liegt", "UpdateDate = NOW() - INTERVAL 2 HOUR")
        Dim activity As Integer = Ticket("Aktivität", "TicketDesireDate = NOW() - INTERVAL 2 HOUR")
        ' The idle ticket gets two required actions and the overdue one gets two workflow
        ' activities (541 and 542), each a duplicate row for the escalation to ignore.
        Sql("DELETE FROM hm_WF_Activity WHERE ActivityID IN (541, 542); INSERT INTO hm_TicketRequiredAction (TicketID) VALUES (@p0), (@p0);" &
            "INSERT INTO hm_WF_Activity (ActivityID, TicketID) VALUES (541, @p1), (542, @p1)", idle, activity)

        StartService()
        ' Runs the workflow activity escalation by name after the round, so the activity ticket is
        ' also checked after this escalation has run.
        Invoke(GetType(ElroRix.EscalationModule), "WFActivityEscalation", New Object() {})

        Assert.Equal("1 1 1/1", State(idle))
        ' Despite two activities, the ticket is raised once, to level 1 with type 2.
        Assert.Equal("1 2 1/2", State(activity))
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1); DELETE FROM hm_TicketRequiredAction WHERE TicketID = @p0; DELETE FROM hm_WF_Activity WHERE TicketID = @p1", idle, activity)
    End Sub

    <Fact>
    Public Sub TwoCategoriesGiveTheLongerDueTime()
        Configure(Escalation("1", "CATEGORY_ESCALATION", "1"))
        ' Two root categories with due times of 30 and 20 minutes.
        Sql("DELETE FROM hm_Categories WHERE id IN (526, 527); INSERT INTO hm_Categories (id, root_id, name, DESIRETIME_Minutes) VALUES (526, 526, 'Drucker', 30), (527, 527, 'Toner', 20)")
        StartService()
        ' Opens the shared connection before calling a module function directly, because the round
        ' leaves it closed.
        Invoke(GetType(ElroRix.sqlClientModule), "CreateSQLConnection", New Object() {})

        Dim start As DateTime = Today.AddHours(10)
        ' With both categories the longer time wins: starting at 10:00 today, the result is 10:30,
        ' not 10:20, compared as the date's string form.
        Assert.Equal(CStr(start.AddMinutes(30)), Invoke(GetType(ElroRix.sqlClientModule), "getDesireWorktime", New Object() {526, 527, start}))
        Sql("DELETE FROM hm_Categories WHERE id IN (526, 527)")
    End Sub

    <Fact>
    Public Sub CategoryEscalationTimesEachTicketFromItsOwnOnHoldAndDueDate()
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        Configure(Escalation("1", "CATEGORY_ESCALATION", "1"))
        Sql("DELETE FROM hm_Categories WHERE id = 541; INSERT INTO hm_Categories (id, root_id, name, EscalationFirstHintPercent, EscalationSecondHintPercent, EscalationThirdHintPercent, EscalationFirstStepMinutes, EscalationSecondStepMinutes) VALUES (541, 541, 'Drucker', 10, 50, 90, 1, 2)")
        ' Four category tickets. One was put on hold an hour ago, and the others show that this
        ' on-hold date and other tickets' due dates don't leak into their timing.
        Dim held As Integer = Ticket("zurückgestellt", "CategoryID1 = 541, OnHold = NOW() - INTERVAL 1 HOUR")
        Dim plain As Integer = Ticket("nicht zurückgestellt", "CategoryID1 = 541")
        ' Created now with the default due date in ten days, so only a tiny share of its time has
        ' passed.
        Dim dated As Integer = Ticket("mit Termin", "CategoryID1 = 541, CreateDate = NOW()")
        ' Created now with no due date at all.
        Dim undated As Integer = Ticket("ohne Termin", "CategoryID1 = 541, CreateDate = NOW(), TicketDesireDate = NULL")

        StartService()

        Assert.Equal("1 7 1/7", State(plain)) ' 10 % of the time from its creation 2 days ago, not from the other ticket's on-hold date
        Assert.Equal("1 7 1/7", State(undated)) ' no due date of its own, as when it comes first: not the other ticket's date in 10 days
        Sql("DELETE FROM hm_Ticket WHERE ID IN (@p0, @p1, @p2, @p3)", held, plain, dated, undated)
    End Sub

    <Fact>
    Public Sub CategoryEscalationPastTheDueDateTellsTheDefaultGroupItIsOverdue()
        ' The window ends at 23:59, so in that minute the test waits into the next window.
        If Now.ToString("HH:mm") = "23:59" Then Threading.Thread.Sleep(61000) ' the window ends at 23:59
        Configure(Escalation("1", "CATEGORY_ESCALATION", "1"))
        Dim since As DateTime = Now
        ' Two members of default group 542. The second has sendEmail turned off below.
        User(542, "esc-group-mail@elrorix.test", 542)
        User(543, "esc-group-nomail@elrorix.test", 542)
        Sql("UPDATE hm_Users SET sendEmail = 0 WHERE user_id = 543; DELETE FROM hm_Categories WHERE id = 542; DELETE FROM hm_GroupRights WHERE group_id = 542;" &
            "INSERT INTO hm_Categories (id, root_id, name, DefaultGroupID, EscalationFirstStepMinutes, EscalationSecondStepMinutes, EscalationFirstHintSendMail) VALUES (542, 542, 'Server', 542, 1, 2, 1);" &
            "INSERT INTO hm_GroupRights VALUES (542, 26); INSERT IGNORE INTO hm_Rights VALUES (26)")
        ' Due a day ago, so the first hint is expected to tell the group the ticket is overdue.
        Dim late As Integer = Ticket("Server", "CategoryID1 = 542, TicketDesireDate = NOW() - INTERVAL 1 DAY")

        StartService()

        Assert.Equal("1 7 1/7", State(late))
        Assert.Contains("überfällig", CStr(Sql("SELECT Message FROM hm_Messages WHERE MessageTypeID = 20 AND Message LIKE @p0", "%(#" & late & ")%")))
        ' Only the member with sendEmail 1 is mailed, while both members get the in-app message.
        Assert.Equal({"Brivafen Ticketing: Erster Hinweis für das Ticket (#" & late & ")"}, Subjects("esc-group-mail@elrorix.test", since))
        Assert.Empty(Subjects("esc-group-nomail@elrorix.test", since))
        Assert.Equal("542,543", MessageUsers(late, 20))
        Sql("DELETE FROM hm_Ticket WHERE ID = @p0; DELETE FROM hm_GroupRights WHERE group_id = 542", late)
    End Sub

    <Fact>
    Public Sub InAppMessagesSavedAtTheSameTimeKeepTheirOwnRecipients()
        ' No extra settings: only the service's connection is needed to save messages.
        Configure()
        StartService()
        Invoke(GetType(ElroRix.sqlClientModule), "CreateSQLConnection", New Object() {})
        ' The multi-table DELETE removes the test messages together with their recipient rows, and
        ' the LEFT JOIN also catches messages without recipients.
        Sql("DELETE U, M FROM hm_Messages M LEFT JOIN hm_UserMessages U ON U.MessageID = M.ID WHERE M.Message LIKE 'Esk gleichzeitig %'")

        ' 200 parallel saves for users 600 to 799, each message text ending in its user's id, so
        ' that every recipient can be checked against its own message.
        Threading.Tasks.Parallel.For(600, 800, Sub(user)
                                                   Dim message As New ElroRix.MessageClass With {.Message = "Esk gleichzeitig " & user, .MessageTypeID = 20}
                                                   message.toUser(user)
                                                   Assert.True(message.save())
                                               End Sub)

        ' There must be no message without a recipient and no recipient attached to another user's
        ' message text.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM hm_Messages M LEFT JOIN hm_UserMessages U ON U.MessageID = M.ID WHERE M.Message LIKE 'Esk gleichzeitig %' AND (U.UserID IS NULL OR M.Message <> CONCAT('Esk gleichzeitig ', U.UserID))")))
    End Sub

End Class
