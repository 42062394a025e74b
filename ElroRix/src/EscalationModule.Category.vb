' Runs one pass of category-based ticket escalation: it reads every ticket that passes the
' filters, below escalation level 5, together with its category and contact. For each ticket it
' works out the next escalation level and type, and asks getStartDate_Worktime when that step
' becomes due. A due ticket gets its new level and type written to hm_Ticket, a row appended to
' hm_EscalationHistory, and a call to sendEmailForTicket_esc. The escalation parameters are read
' per ticket from the category chosen by root_id, through a second reader that runs while the
' ticket reader is still open on the same sqlConn. The function returns True after a complete
' pass, and False when an exception ends it early.
Imports ElroRix.MainModule
Imports System.Data.OleDb


Partial Module EscalationModule

    ''' <summary>
    ''' Only a run that finishes the query and the whole loop assigns True; when the Catch path is
    ''' taken the function keeps the Boolean default False.
    ''' </summary>
    Private Function CATEscalation_Only_Worktime() As Boolean
        Dim createDate As String
        Dim CREATE_DATE As String
        Dim escLevel_db As Integer
        Dim escLevelIst As String
        Dim escLevelNeu As String
        Dim TicketID As Integer
        Dim RootID As Integer
        Dim ticketDesireUpdateDate, ticketDesireDate, onHoldDate, updateDate As String
        Dim EscType_db As String

        Dim SQL As String
        Dim StartDate As Date
        ' Despite the suffix these hold DateTime values, filled by implicit conversion from the
        ' text timestamps read from the ticket row.
        Dim createDateDbl, updateDateDbl As DateTime
        ' Becomes True for a ticket that has a TicketDesireUpdateDate; from then on, that
        ' timestamp replaces the create date as the start of the escalation clock.
        Dim originalDesireUpdateDate As Boolean = False

        Dim esc1Hinweis, esc2Hinweis, esc3Hinweis, esc1Step, esc2Step As String
        Dim esc_AddEmail As String
        Dim esc_AddEmail1 As String
        Dim esc_AddEmail2 As String
        Dim defaultGroup As Integer
        Dim SendCountDate As String
        Dim SendEsclationText As Integer
        Dim SendEsclationText2 As Integer
        Dim SendEsclationText3 As Integer
        Dim updateResult As Boolean
        Dim isDisasterRecoveryCat As Boolean
        Dim escalateImmediately As Boolean

        Dim ONHOLD_DATE As Date
        Dim DESIRE_DATE As Date
        Dim ONHOLD_DEFINED As Boolean = False
        Dim INFORM_CONTACT As Double
        Dim CONTACT_NAME As String
        Dim CONTACT_EMAIL As String
        ' Declared outside the Try so that the Finally block can close it whether or not the loop
        ' completes.
        Dim reader_Tickets As OleDbDataReader = Nothing

        'SQL-Befehle vorbereiten
        'DB-Verbindung aufbauen
        CreateSQLConnection()

        ' Captured once before the loop, so every ticket in this pass is compared against the same
        ' instant, and the second counts for the mails use it too.
        Dim NOW_DATE As Date = Date.Now

        Try
            If DEBUG_MODE = True Then
                lo = "[" & Now & "] " & vbTab & "(CATEscalation_Only_Worktime):  DB-Verbindung aufgebaut "
                WriteLog(lo)
            End If

            ' The oci8 variant formats each date column with TO_CHAR as 'YYYY-MM-DD HH24:MI:SS',
            ' so the loop receives text. It also filters out drafts, tickets whose OnHold lies in
            ' the future, tickets with a ServiceID and the listed status IDs.
            If DB_TYPE = "oci8" Then
                SQL = "SELECT hm_Ticket.ID, TO_CHAR(hm_Ticket.OnHold, 'YYYY-MM-DD HH24:MI:SS') OnHold, TO_CHAR(hm_Ticket.TicketDesireDate, 'YYYY-MM-DD HH24:MI:SS') TicketDesireDate, TO_CHAR(hm_Ticket.TicketDesireUpdateDate, 'YYYY-MM-DD HH24:MI:SS') TicketDesireUpdateDate, TO_CHAR(hm_Ticket.CreateDate, 'YYYY-MM-DD HH24:MI:SS') CreateDate, TO_CHAR(hm_Ticket.UpdateDate, 'YYYY-MM-DD HH24:MI:SS') UpdateDate, hm_Ticket.EscalationLevel, hm_Ticket.EscalationType, CASE WHEN (hm_Categories.UseRootEscalation IS NULL OR hm_Categories.UseRootEscalation <> 1 ) THEN hm_Ticket.CategoryID1 ELSE hm_Categories.root_id END root_id, hm_Categories.InformContact, hm_Contacts.name AS ContactName, hm_Contacts.email AS ContactEmail FROM hm_Ticket  INNER JOIN hm_Categories ON hm_Ticket.CategoryID1 = hm_Categories.id LEFT JOIN hm_Contacts ON (hm_Ticket.ContactID = hm_Contacts.contact_id AND hm_Contacts.sendEmails = 1)  LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID WHERE hm_Ticket.Draft IS NULL AND (OnHold <= SYSDATE OR OnHold IS NULL)  AND (hm_Ticket.ServiceID IS NULL OR hm_Ticket.ServiceID = 0) AND (EscalationLevel < 5 OR EscalationLevel IS NULL) AND TicketStatusID <> 3 AND TicketStatusID <> 7 AND TicketStatusID <> 9 AND TicketStatusID <> 11 AND TicketStatusID <> 14 AND TicketStatusID <> 15 AND TicketStatusID <> 16  AND TicketStatusID <> 19 "

            Else
                ' In both variants root_id is the category's root_id only when UseRootEscalation
                ' is 1, and otherwise the ticket's own CategoryID1. Contacts join only when
                ' sendEmails = 1, and level 5 tickets are left out because no higher level exists.
                ' Here the status filter comes from
                ' SqlEscalationFragments.CommonWhereClauseTicketstatus.
                SQL = "SELECT hm_Ticket.ID, hm_Ticket.OnHold, hm_Ticket.TicketDesireDate, hm_Ticket.TicketDesireUpdateDate, hm_Ticket.CreateDate, hm_Ticket.UpdateDate, hm_Ticket.EscalationLevel, hm_Ticket.EscalationType, CASE WHEN (hm_Categories.UseRootEscalation IS NULL OR hm_Categories.UseRootEscalation <> 1 ) THEN hm_Ticket.CategoryID1 ELSE hm_Categories.root_id END root_id, hm_Categories.InformContact, hm_Contacts.name AS ContactName, hm_Contacts.email AS ContactEmail FROM hm_Ticket INNER JOIN hm_Categories ON hm_Ticket.CategoryID1 = hm_Categories.id LEFT JOIN hm_Contacts ON (hm_Ticket.ContactID = hm_Contacts.contact_id AND hm_contacts.sendEmails = 1)  LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID WHERE  (EscalationLevel < 5 OR EscalationLevel IS NULL) AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus
            End If

            ' With the LEFT JOIN, TRA.TicketID is null only for tickets without a
            ' hm_TicketRequiredAction row, so this excludes every ticket that has a required
            ' action.
            If esc_RequiredActionNoEscalation Then
                SQL = SQL & " AND TRA.TicketID IS NULL "
            End If

            If DEBUG_MODE = True Then
                lo = "[" & Now & "] " & vbTab & "(CATEscalation_Only_Worktime):  DEBUG: SQL " & SQL
                WriteLog(lo)
            End If


            '+++++++++++++++++++++++++++++++++++
            '+++ Textbausteine für E-Mailversand setzen
            '+++++++++++++++++++++++++++++++++++
            Dim cmdd As New OleDbCommand(SQL, sqlConn)
            ' This reader stays open for the whole loop; the category lookup and the UPDATE/INSERT
            ' statements for each ticket run on the same sqlConn while it is open.
            reader_Tickets = cmdd.ExecuteReader

            If reader_Tickets.HasRows Then

                Do While reader_Tickets.Read()

                    ' A stored EscalationLevel of -1 is mapped to level 0 a few lines below.
                    escLevel_db = CheckNullNumber(reader_Tickets("EscalationLevel"))

                    TicketID = CheckNullNumber(reader_Tickets("ID"))

                    RootID = CheckNullNumber(reader_Tickets("root_id"))

                    EscType_db = CheckNullString(reader_Tickets("EscalationType"))

                    INFORM_CONTACT = CheckNullNumber(reader_Tickets("InformContact"))

                    'Setzte die Variablen vor jedem Durchlauf zurück
                    isDisasterRecoveryCat = False
                    escalateImmediately = False
                    originalDesireUpdateDate = False
                    ONHOLD_DEFINED = False

                    ' A ticket whose resolved category id is zero or negative has no parameters to
                    ' look up, so it is logged and skipped without any update.
                    If RootID <= 0 Then
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation):  Escalation für das Ticket=" & TicketID & " wird nicht ausgeführt, da keine Kategorie gesetzt ist!"
                        helpFunctions.WriteLog(lo)
                        Continue Do
                    End If

                    '+++++++++++++++++++++++++++++++++++
                    '+++ Ticketdaten auslesen und verarbeiten
                    '+++++++++++++++++++++++++++++++++++
                    createDate = CheckNullString(reader_Tickets("CreateDate"))
                    CREATE_DATE = createDate

                    ticketDesireDate = CheckNullString(reader_Tickets("TicketDesireDate"))
                    ticketDesireUpdateDate = CheckNullString(reader_Tickets("TicketDesireUpdateDate"))
                    onHoldDate = CheckNullString(reader_Tickets("OnHold"))
                    updateDate = CheckNullString(reader_Tickets("UpdateDate"))

                    ' escLevelIst is a String; the numeric level is stored in it as text and
                    ' converted back wherever it is compared or added.
                    If escLevel_db = -1 Then
                        escLevelIst = 0
                    Else
                        escLevelIst = escLevel_db
                    End If

                    '++++++++++++++++++++++++++++++
                    '+++ Wenn diese Werte gefüllt sind, werden diese für die Time Berechnung hergenommen
                    '+++ und von nun an als Original Timestamp für die Berechnung von Esc gesehen.
                    If createDate <> "" Then createDateDbl = createDate
                    ' Assigning Nothing to a Date gives Date.MinValue, so a ticket without a
                    ' desire date later compares as having the earliest possible desire date.
                    If ticketDesireDate <> "" Then DESIRE_DATE = ticketDesireDate Else DESIRE_DATE = Nothing
                    If updateDate <> "" Then updateDateDbl = updateDate

                    ' A non-empty OnHold value is passed on as ONHOLD_DATE, together with
                    ' ONHOLD_DEFINED = True, as the last argument of getStartDate_Worktime.
                    If onHoldDate <> "" Then
                        If onHoldDate.Equals(Date.MinValue) = False Then
                            ONHOLD_DATE = onHoldDate
                            ONHOLD_DEFINED = True
                            If DEBUG_MODE = True Then
                                WriteLog("(CATEscalation_Only_Worktime-DEBUG): onHoldDate is nicht leer => Zurückstellungsdatum für Ticketeskalation verenden [" & onHoldDate & "]")
                            End If
                        End If
                    End If

                    ' Overrides the create date taken above, so the worktime calculation for this
                    ' ticket starts at the changed desire date; CREATE_DATE keeps the original
                    ' value for the debug log.
                    If ticketDesireUpdateDate <> "" Then
                        createDateDbl = ticketDesireUpdateDate
                        originalDesireUpdateDate = True
                    End If

                    '++++++++++++++++++++++++++++++
                    '+++ ESK-TYP ermitteln
                    '+++ 1= von Operator (Reminder) zu ESK-Level 1 (Dispatcher), 5= von Operator (Reminder) zu ESK-Level 5, 6= von Operator (Reminder) zu Operator
                    '+++ 11 = someway, => geordeneter Durchlauf der Esk.Stufen nur im getriggerten Modus möglich
                    '+++ 7 = hochsetzten eines Tickets auf den Dipatcher-Level, ohne Benachrichtigung. Aufruf nur durch Sup.Modul
                    If EscType_db <> "" Then
                        ' Types 7 to 10 fix the current level at 1 to 4, whatever the
                        ' EscalationLevel column holds; the type therefore decides where the
                        ' ticket stands.
                        If EscType_db = 7 Then
                            escLevelIst = 1
                        End If
                        If EscType_db = 8 Then
                            escLevelIst = 2
                        End If
                        If EscType_db = 9 Then
                            escLevelIst = 3
                        End If
                        If EscType_db = 10 Then
                            escLevelIst = 4
                        End If

                        ' A type of 11 or more at level 0 restarts the chain at type 7 when the
                        ' desire date was changed. Without a desire-update date, type and level
                        ' stay as read, so the new level becomes 1.
                        If EscType_db >= 11 And escLevelIst = 0 Then
                            If originalDesireUpdateDate = True Then
                                EscType_db = 7
                                escLevelIst = 0

                                createDate = ticketDesireUpdateDate

                                If DEBUG_MODE = True Then
                                    lo = "[" & Now & "] " & vbTab & "(CATEskalation): Für das Ticket=" & TicketID & " wurde Fälligkeitstermin geändert."
                                    WriteLog(lo)
                                    lo = "[" & Now & "] " & vbTab & "(CATEskalation): Das Ausrechnen von Terminen für die Hinweise fängt nicht ab CreateDate, sondern ab TicketDesireUpdateDate=[" & ticketDesireUpdateDate & "]"
                                    helpFunctions.WriteLog(lo)
                                End If
                            End If
                        Else
                            ' A stored type of 0 is handled like a new incident: level 0 and type
                            ' 7, so the first step leads to level 1.
                            If escLevelIst = "" Or EscType_db = 0 Then
                                ' Neuestarteter Vorfall
                                ' lege Esc-Typ fest.
                                escLevelIst = 0
                                EscType_db = 7
                            Else

                                ' A type above 11, for example a stored 12, jumps straight to type
                                ' 11 and level 5 and marks the ticket for the disaster-recovery
                                ' timing below.
                                If EscType_db > 11 Then
                                    EscType_db = 11
                                    escLevelIst = 5

                                    isDisasterRecoveryCat = True
                                    lo = "[" & Now & "] " & vbTab & "(CATEskalation,disaster_recovery): Setze max. Escalationsstufe(=5) für das Ticket=" & TicketID & ", da Fälligkeitstermin längst überschritten wurde."
                                    helpFunctions.WriteLog(lo)
                                Else
                                    ' Keeps the type in step with the level. A stored type 8 gives
                                    ' level 2 and becomes type 9 with new level 3; on the next
                                    ' pass type 9 gives level 3, then type 10 with new level 4;
                                    ' then type 11 with level 5, after which the query no longer
                                    ' returns the ticket.
                                    EscType_db = EscType_db + 1
                                End If

                            End If
                        End If
                    Else
                        ' Neuestarteter Vorfall
                        ' lege Esc-Typ fest.
                        EscType_db = 7
                    End If

                    ' Because one operand is numeric, + adds rather than concatenates: "3" + 1
                    ' gives 4, not "31". The cap keeps a ticket that was forced to level 5 at 5.
                    escLevelNeu = escLevelIst + 1
                    If escLevelNeu > 5 Then escLevelNeu = 5

                    ' The text createDate now carries the desire-update timestamp as well; only
                    ' createDateDbl is used for the start-time calculation.
                    If originalDesireUpdateDate = True Then
                        createDate = ticketDesireUpdateDate
                    End If

                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    '+++ Esk-Parameter auslesen und für die weiteren Berechnungen vorbereiten
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    SQL = "SELECT DefaultGroupID, EscalationFirstHintPercent, EscalationSecondHintPercent, EscalationThirdHintPercent, EscalationFirstStepMinutes, EscalationSecondStepMinutes, EscalationFirstStepAddEmail, EscalationSecondStepAddEmail1, EscalationSecondStepAddEmail2, EscalationFirstHintSendMail, EscalationSecondHintSendMail, EscalationThirdHintSendMail From hm_Categories WHERE (id = " & RootID & ")"
                    ' The parameters come from the root category resolved in the ticket query, so
                    ' all sub-categories that use root escalation share one parameter set.
                    Dim cmd As New OleDbCommand(SQL, sqlConn)
                    Dim reader_Categories As OleDbDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow)
                    ' Read is called before HasRows is tested; HasRows reports whether the
                    ' single-row query found the category at all.
                    reader_Categories.Read()

                    If reader_Categories.HasRows Then
                        esc1Hinweis = CheckNullString(reader_Categories("EscalationFirstHintPercent"))
                        esc2Hinweis = CheckNullString(reader_Categories("EscalationSecondHintPercent"))
                        esc3Hinweis = CheckNullString(reader_Categories("EscalationThirdHintPercent"))
                        esc1Step = CheckNullString(reader_Categories("EscalationFirstStepMinutes"))
                        esc2Step = CheckNullString(reader_Categories("EscalationSecondStepMinutes"))
                        esc_AddEmail = CheckNullString(reader_Categories("EscalationFirstStepAddEmail"))
                        esc_AddEmail1 = CheckNullString(reader_Categories("EscalationSecondStepAddEmail1"))
                        esc_AddEmail2 = CheckNullString(reader_Categories("EscalationSecondStepAddEmail2"))
                        defaultGroup = CheckNullNumber(reader_Categories("DefaultGroupID"))
                        SendEsclationText = CheckNullNumber(reader_Categories("EscalationFirstHintSendMail"))
                        SendEsclationText2 = CheckNullNumber(reader_Categories("EscalationSecondHintSendMail"))
                        SendEsclationText3 = CheckNullNumber(reader_Categories("EscalationThirdHintSendMail"))
                    Else
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation):  Escalation für das Ticket=" & TicketID & " wird nicht ausgeführt, da zur Kategorie mit ID=" & RootID & " keine Esk.Parameter gefunden wurden."
                        helpFunctions.WriteLog(lo)
                        ' The category reader is closed before skipping, so that the next ticket
                        ' can open its own reader on the shared connection.
                        reader_Categories.Close()

                        Continue Do
                    End If

                    reader_Categories.Close()

                    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    '+++ Esk start time ermitteln
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    If esc1Hinweis = "" And esc2Hinweis = "" And esc3Hinweis = "" And esc1Step = "" And esc2Step = "" Then
                        ' Reached only when all five hint-percent and step-minute values are
                        ' empty; the three send-mail flags are not part of this test.
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation):  Escalation für das Ticket=" & TicketID & " wird nicht ausgeführt, da zur Kategorie mit ID=" & RootID & " keine Esk.Parameter gesetzt wurden."
                        helpFunctions.WriteLog(lo)
                        Continue Do
                    End If


                    If DEBUG_MODE = True Then
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):  TICKET_ID=[" & TicketID & "]"
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    ESC_TYPE=[" & EscType_db & "]"
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    CREATE_DATE=[" & CREATE_DATE & "] => " & CREATE_DATE
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    UPDATE_DATE=[" & updateDate & "] => " & updateDateDbl
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    ONHOLD_DATE=[" & onHoldDate & "] => " & ONHOLD_DATE
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    DESIRE_DATE=[" & ticketDesireDate & "] => " & DESIRE_DATE
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    DESIRE_UPDATE_DATE=[" & ticketDesireUpdateDate & "] => " & originalDesireUpdateDate
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    INFORM_CONTACT=[" & INFORM_CONTACT & "]"
                        WriteLog(lo)
                    End If

                    ' When escalateImmediately is set, the start time is the current moment and
                    ' getStartDate_Worktime is bypassed.
                    If escalateImmediately Then
                        StartDate = Date.Now
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation):  Escalation für das Ticket=" & TicketID & " wird sofort ausgeführt, da Fälligkeitsdatum längst überschritten wurde!"
                        helpFunctions.WriteLog(lo)

                    Else

                        If DEBUG_MODE = True Then
                            lo = "[" & Now & "] " & vbTab & _
                                "(CATEscalation_Only_Worktime-DEBUG): Aufruf von getStartDate_Worktime mit " & _
                                "NewCreateDate: [" & createDateDbl & "], " & _
                                "updateDateDbl: [" & updateDateDbl & "], " & _
                                "NewOnHoldDate: [" & ONHOLD_DATE & "], " & _
                                "NewDesireDate: [" & DESIRE_DATE & "], " & _
                                "esk1Hinweis: [" & esc1Hinweis & "], " & _
                                "esk2Hinweis: [" & esc2Hinweis & "], " & _
                                "esk3Hinweis: [" & esc3Hinweis & "], " & _
                                "esk1Step: [" & esc1Step & "], " & _
                                "esk2Step: [" & esc2Step & "], " & _
                                "eskLevelIst: [" & escLevelIst & "]"
                            WriteLog(lo)
                        End If

                        ' All timing inputs, including the current level and the on-hold flag, go
                        ' to getStartDate_Worktime, which returns the moment from which this
                        ' escalation step is due.
                        StartDate = getStartDate_Worktime(createDateDbl, updateDateDbl, ONHOLD_DATE, DESIRE_DATE, esc1Hinweis, esc2Hinweis, esc3Hinweis, esc1Step, esc2Step, escLevelIst, ONHOLD_DEFINED)

                    End If

                    If DEBUG_MODE = True Then
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    Ermittelter Wert für den Start: " & StartDate & " => [" & StartDate & "]"
                        WriteLog(lo)
                        lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    NOW > START?: " & NOW_DATE & ">=" & StartDate & "? (NOW_DATE=[" & NOW_DATE & "])"
                        WriteLog(lo)
                        If NOW_DATE >= StartDate Then
                            lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    NOW >= START? : JA"
                        Else
                            lo = "[" & Now & "] " & vbTab & "(CATEskalation-DEBUG):    NOW >= START? : NEIN"
                        End If
                        WriteLog(lo)
                    End If

                    ' Only tickets whose start moment has been reached are escalated in this pass;
                    ' the others are picked up again by a later call.
                    If NOW_DATE >= StartDate Then

                        ' Contact data is read from the current ticket row only now. Because of
                        ' the join condition, these values are empty unless the ticket's contact
                        ' has sendEmails = 1.
                        CONTACT_NAME = CheckNullString(reader_Tickets("ContactName"))
                        CONTACT_EMAIL = CheckNullString(reader_Tickets("ContactEmail"))

                        lo = "[" & Now & "] " & vbTab & "(CATEscalation):  Starte Escalation für Ticket=" & TicketID & ", EscLevel=" & escLevelIst & "-->" & escLevelNeu & ", EscType=" & EscType_db
                        helpFunctions.WriteLog(lo)

                        ' The level, the type and the escalation date are written in one
                        ' statement; the date comes from the database clock, SYSDATE or getdate(),
                        ' not from NOW_DATE.
                        If DB_TYPE = "oci8" Then
                            SQL = "UPDATE hm_Ticket SET EscalationDate=SYSDATE, EscalationLevel=" & escLevelNeu & ", EscalationType = " & EscType_db & " WHERE hm_Ticket.ID = " & TicketID
                        Else
                            SQL = "UPDATE hm_Ticket SET EscalationDate=getdate(), EscalationLevel=" & escLevelNeu & ", EscalationType = " & EscType_db & " WHERE hm_Ticket.ID = " & TicketID
                        End If

                        ExecuteSQLCMD(SQL)

                        ' One history row is added per executed step, after the ticket row has
                        ' been updated, with the same level and type values.
                        If DB_TYPE = "oci8" Then
                            SQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & escLevelNeu & ", SYSDATE, " & EscType_db & ", " & TicketID & ")"
                        Else
                            SQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & escLevelNeu & ", getdate(), " & EscType_db & ", " & TicketID & ")"
                        End If

                        ExecuteSQLCMD(SQL)

                        '+++++++++++++++++++++++++++++++++++++++++++++
                        '+++ Zeitaufwand für Esc berechnen
                        '++++++++++++++++++++++++++++++++++++++++++++++

                        If StartDate > DESIRE_DATE Then

                            ' When the step is due only after the desire date, updateResult is
                            ' True only for new levels below 4. A ticket without a desire date has
                            ' DESIRE_DATE = Date.MinValue and takes this branch for any later
                            ' StartDate.
                            If CDbl(escLevelNeu) < 4 Then
                                updateResult = True
                            Else
                                updateResult = False
                            End If

                            ' Counts the seconds from the desire date up to now, for example 1800
                            ' when the desire date was half an hour ago.
                            SendCountDate = DateDiff("s", DESIRE_DATE, NOW_DATE)
                        Else

                            ' Counts the seconds from now until the desire date; the result is
                            ' negative once the desire date has already passed.
                            SendCountDate = DateDiff("s", NOW_DATE, DESIRE_DATE)
                        End If

                        ' The disaster-recovery case overrides both branches above: updateResult
                        ' is always True, and the count is taken from now to the desire date.
                        If isDisasterRecoveryCat = True Then
                            updateResult = True
                            SendCountDate = DateDiff("s", NOW_DATE, DESIRE_DATE)

                        ElseIf SendCountDate < 0 Then
                            ' Example: desire date 10:00, now 10:30, StartDate 09:00 gives -1800
                            ' here, so updateResult becomes True and the count turns into 1800.
                            updateResult = True
                            SendCountDate = SendCountDate * -1
                        ElseIf StartDate <= DESIRE_DATE Then
                            ' A step that is due no later than the desire date, and whose desire
                            ' date still lies ahead, leaves updateResult False.
                            updateResult = False
                        End If

                        ' SendCountDate holds the second count as text until here; getFormatedDate
                        ' turns it into the value passed to the mail call.
                        SendCountDate = getFormatedDate(SendCountDate)


                        Dim sendMail As Boolean = False

                        '+++++++++++++++++++++++++++++++++++++++++++++++++
                        '+++ Esk-E-Mail verschicken (nur für die definierte Stufen)
                        '+++++++++++++++++++++++++++++++++++++++++++++++++
                        ' ++ Für Esk.Stufe <= 3 muss Versand-Flag überprüft werden!

                        If escLevelNeu <= 3 Then
                            ' For new levels 1 to 3, each level has its own category flag, and
                            ' only the value 1 enables mail for that level.
                            If (escLevelNeu = 1 And SendEsclationText = 1) Then
                                sendMail = True
                            ElseIf (escLevelNeu = 2 And SendEsclationText2 = 1) Then
                                sendMail = True
                            ElseIf (escLevelNeu = 3 And SendEsclationText3 = 1) Then
                                sendMail = True
                            Else
                                lo = "[" & Now & "] " & vbTab & "(CATEscalation, Mailing): Für das Ticket=" & TicketID & ", EscLevel=" & escLevelIst & "-->" & escLevelNeu & " werden keine Emails verschickt, da der Email-Versand in dieser Esk.Stufe deaktiviert wurde."
                                helpFunctions.WriteLog(lo)
                            End If

                        Else
                            ' Esk.Stufe >= 4
                            ' Eine Email soll immer verschickt werden, auch wenn der Versand-Flag nicht vorhanden ist.
                            sendMail = True
                        End If

                        ' The mail routine is called for every executed step; sendMail is passed
                        ' as an argument instead of deciding whether the call happens. A non-zero
                        ' InformContact becomes True.
                        sendEmailForTicket_esc(TicketID, esc_AddEmail, esc_AddEmail1, esc_AddEmail2, defaultGroup, SendCountDate, CONTACT_NAME, CONTACT_EMAIL, updateResult, INFORM_CONTACT <> 0, sendMail)
                    End If 'If NOW_DATE>=StartDate

                Loop
            Else
                If DEBUG_MODE = True Then
                    lo = "[" & Now & "] " & vbTab & "(CATEscalation_Only_Worktime):  DEBUG: Kein Ticket gefunden "
                    WriteLog(lo)
                End If
            End If

            ' Set only after the loop has worked through every row, including rows skipped with
            ' Continue Do.
            CATEscalation_Only_Worktime = True

        Catch ex As Exception
            ' Fehlerbehandlung, falls ein Fehler auftritt

            lo = "[" & Now & "] " & vbTab & "(ERROR,CATEscalation_Only_Worktime): " & Err.Number & ", " & Err.Description
            ' An exception ends the whole pass, so the remaining tickets are not processed until
            ' the next call; steps already written for earlier tickets remain in the database.
            WriteLog(lo)

        Finally
            ' Closes the ticket reader on both the normal path and the error path; the category
            ' readers are closed inside the loop.
            If reader_Tickets IsNot Nothing Then reader_Tickets.Close()
        End Try


    End Function

End Module
