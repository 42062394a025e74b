''' <summary>
''' Finds open tickets that have a pending due-date change request or are decider tickets near their
''' due date, and handles them automatically. CheckTickets4Accept opens the SQL connection and loads
''' candidate rows through GetTickets2Accept into a two-dimensional string array. The number of
''' filled rows comes back through the shared INDEX_REAL. A row with a request old enough is
''' accepted: the ticket is updated, an event is inserted, the request is deleted and mails go out.
''' Otherwise, for one configured company, a decider ticket's due date is pushed forward in 3-day
''' steps. Every SQL helper here uses the shared sqlConn, so it must run between CreateSQLConnection
''' and CloseSQLConnection.
''' </summary>
Module AutoAcknowledge

    ''' <summary>
    ''' Days added to the current time by GetNewDesireDate when the requested date has already
    ''' passed. The SQL in this module uses the literal 2 for the same purpose.
    ''' </summary>
    Public Const DEF_DAYS_TO_DESIRE As Double = 2
    ''' <summary>
    ''' Days a change request must age, counted from its CreateDate, before it is accepted
    ''' automatically. Used by the TimeForAction CASE in GetTickets2Accept and by IsTimeForAction.
    ''' </summary>
    Public Const DEF_DAYS_TO_ACCEPT As Double = 4

    ''' <summary>
    ''' Runs one pass over all candidate tickets. Each acceptance runs four steps in order: UPDATE,
    ''' INSERT event, DELETE request, then mails. Each step runs only if the previous ExecuteSQLCMD
    ''' returned True. A failed step is logged and the remaining steps for that ticket are skipped,
    ''' and the loop moves on to the next row.
    ''' </summary>
    Public Sub CheckTickets4Accept()

        Dim index As Integer
        Dim SQLFlag As Boolean
        ' Holds 301 rows by 31 columns because both bounds are inclusive. GetTickets2Accept fills
        ' only columns 0 to 9.
        Dim Tickets(300, 30) As String
        Dim tcktDD As String
        Dim newDesireDate As String
        ' Replaced with a freshly loaded ticket for each accepted row. The mail code below reads
        ' the contact and the short text from it.
        Dim Ticket As newTicketClass = New newTicketClass()

        Try

            SQLFlag = CreateSQLConnection()

            If SQLFlag = True Then

                ' Reset to -1 because GetTickets2Accept only writes INDEX_REAL when it read at
                ' least one row. Without the reset, an empty result would reuse the count from an
                ' earlier pass.
                INDEX_REAL = -1

                'Tickets mit Empfangsdatum + 4 Tage >= Jetzt bekommen
                'details siehe function
                Tickets = CType(GetTickets2Accept().Clone(), String(,))

                If DEBUG_MODE = True Then
                    WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Prüfe automatische Fälligkeitsannahme...")
                End If

                ' INDEX_REAL is the last filled row index, so a value of 2 means rows 0 to 2 are
                ' processed.
                If INDEX_REAL >= 0 Then

                    For index = 0 To INDEX_REAL

                        ' Column 8 is the change request's CreateDate. It is empty for rows that
                        ' matched only through the decider join, which sends those rows to the
                        ' ElseIf branch.
                        tcktDD = Tickets(index, 8)

                        If DEBUG_MODE = True Then
                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Ticket [#" & Tickets(index, 0) & "]")
                        End If

                        If tcktDD <> "" Then

                            If DEBUG_MODE = True Then
                                WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Datum des Fälligkeitsänderungsantrags: [" & tcktDD & "] ")
                            End If

                            ' Column 9 is the SQL TimeForAction flag. It is 1 when CreateDate plus
                            ' DEF_DAYS_TO_ACCEPT days is at or before now. For example, a request
                            ' created on day 10 at 09:00 becomes actionable from day 14 at 09:00.
                            ' Rows with 0 are left untouched until a later pass.
                            If CDbl(Tickets(index, 9)) > 0 Then

                                ' Loaded before the update so the mails have the ticket id, the
                                ' short text and the contact data.
                                Ticket = New newTicketClass()
                                Ticket.loadTicketID(Tickets(index, 0))
                                ' Uses the same CASE as the UPDATE below, so the mailed date
                                ' matches the stored one. The result is the requested date if it
                                ' is still in the future, otherwise the old due date plus 2 days.
                                ' For example, with an old due date of the 1st, a requested date
                                ' of the 3rd and today the 5th, the result is the 3rd.
                                newDesireDate = GetNewDesireDatePerSQL(Tickets(index, 0))

                                If DEBUG_MODE = True Then
                                    WriteLog("Element mit ID#" & index.ToString & ":[" & Tickets(index, 0).ToString & "]")
                                    WriteLog("New DD:[" & newDesireDate & "], OLD DD:[" & Tickets(index, 4).ToString & "]")
                                End If

                                ' Empty when the lookup read no row, only a NULL, or failed. In
                                ' that case the ticket is only logged and is picked up again on
                                ' the next pass.
                                If newDesireDate <> "" Then

                                    WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Starte UPDATE von hm_Ticket für TicketID=[" & Tickets(index, 0).ToString & "] ...")

                                    ' Sets status 5, clears the escalation level and date, sets
                                    ' EscalationType 11, stamps DEF_USER_ID and the current time,
                                    ' and writes the recomputed due date. The derived table covers
                                    ' all tickets, but the WHERE keeps only this ticket id.
                                    SQLFlag = ExecuteSQLCMD(String.Format("
UPDATE
    hm_Ticket
SET
    hm_Ticket.TicketStatusID = 5,
	hm_Ticket.EscalationLevel = NULL,
	EscalationDate = NULL,
	EscalationType = 11,
	UpdateUserID = {0},
	UpdateDate=GETDATE() ,
	TicketDesireDate = tmpTable.NewTicketDate
FROM
    hm_Ticket
    INNER JOIN (
		SELECT hm_Ticket.ID TicketID,
		CASE 
			WHEN hm_TicketDesireDateChange.DesireDate > GETDATE() THEN hm_TicketDesireDateChange.DesireDate
			ELSE DATEADD(day, 2, hm_Ticket.TicketDesireDate)
		END NewTicketDate
		FROM hm_Ticket
		LEFT JOIN hm_TicketDesireDateChange ON hm_TicketDesireDateChange.TicketID = hm_Ticket.ID	
	) AS tmpTable
        ON hm_Ticket.ID = tmpTable.TicketID
WHERE
    hm_Ticket.ID = {1}", DEF_USER_ID, Tickets(index, 0).ToString))

                                    If SQLFlag = True Then

                                        WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> UPDATE von hm_Ticket ohne Fehler abgeschlossen.")

                                        WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Starte INSERT in hm_TicketEvent ...")

                                        Dim tcktEventDate As String = getGermanyTime(Now)

                                        ' UserID is taken from column 3, the user who filed the
                                        ' change request. CreateUserID and UpdateUserID are
                                        ' DEF_USER_ID. EventDescr states that the due-date change
                                        ' was accepted automatically.
                                        SQLFlag = ExecuteSQLCMD("INSERT INTO hm_TicketEvent (TicketStatusID, TicketID, UserID, CreateDate, UpdateDate, EventDate, CreateUserID, UpdateUserID, EventDescr, Invoiced) VALUES (5, " & Tickets(index, 0).ToString & ", " & Tickets(index, 3).ToString & ", GETDATE(), GETDATE(), GETDATE(), " & DEF_USER_ID & "," & DEF_USER_ID & ", 'Änderung des Fälligkeitstermins wurde automatisch angenommen.', 0)")

                                        If SQLFlag = True Then

                                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> INSERT in hm_TicketEvent ohne Fehler abgeschlossen.")

                                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Starte DELETE aus hm_TicketDesireDateChange ...")
                                            ' Removing the request drops the ticket from the next
                                            ' GetTickets2Accept result, so the same request is not
                                            ' accepted twice.
                                            SQLFlag = ExecuteSQLCMD("DELETE FROM hm_TicketDesireDateChange WHERE TicketID = " + Tickets(index, 0).ToString)

                                            If SQLFlag = True Then
                                                WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> DELETE aus hm_TicketDesireDateChange ohne Fehler abgeschlossen.")
                                                WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Eine automatische Annahme einer Fristverlängerung für das TicketID [" + Tickets(index, 0).ToString + "] wurde erfolgreich abgeschlossen!")

                                                '----------------------------------------------------------------------------------------------------
                                                'Mail an den Kontakt senden...
                                                '----------------------------------------------------------------------------------------------------
                                                Try
                                                    ' Mailing runs only after all three database steps
                                                    ' succeeded. It has its own Try, so a mail error is
                                                    ' logged without reaching the outer Catch, which
                                                    ' would end the loop for all remaining tickets.
                                                    If SMTP_ACTIVE = True Then
                                                        WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Mailing ist aktiv.")

                                                        'a7DB8 Kontakt Mailbenachrichtigung nach Ticketedit per Options
                                                        If (MAIL_CONTACT_ACTIVE And MAIL_CONTACT_EDIT_ACTIVE) Then
                                                            ' Both MAIL_CONTACT_ACTIVE and
                                                            ' MAIL_CONTACT_EDIT_ACTIVE must be set. Even then, a
                                                            ' contact without an email address is only logged.
                                                            If Ticket.ticketContactEmail <> "" Then
                                                                WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Als Kontakt wird benachrichtigt:[" & Ticket.ticketContactName & ", <" & Ticket.ticketContactEmail & ">]")
                                                                ' Receives the recomputed date string, so the
                                                                ' contact sees the same value that was written by
                                                                ' the UPDATE.
                                                                SQLFlag = AAckServiceSendEmail2Contact(Ticket, newDesireDate)
                                                                If SQLFlag = True Then
                                                                    WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Kontakt wurde erfolgreich per Email benachrichtigt.")
                                                                Else
                                                                    WriteLog(" ERROR - Das Versenden von Email an Kontakt schlug fehl!")
                                                                End If
                                                            Else
                                                                WriteLog(" FEHLER - Es konnten keine Infos (Name+Email) zum Kontakt für TicketID [" + Tickets(index, 0).ToString + "] ermittelt werden!")

                                                                WriteLog("Es wird kein Kontakt per Email informiert!")
                                                            End If
                                                        Else
                                                            '<MAILCONTACT=0> oder <MAILCONTACTEDIT=0> : Es wird kein Kontakt per Email informiert
                                                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Es wird kein Kontakt per Email informiert!")
                                                        End If

                                                        'a2C3B Aktion: <Ticket editieren> Mailbenachrichtigung der Supporter per Options
                                                        If MAILSUPPORTEDITACTIVE <> "" And CDbl(MAILSUPPORTEDITACTIVE) = 1 Then
                                                            'Supporter mit aktivem Flag erhalten Email...
                                                            Dim supportCol As Hashtable = Ticket.getSupportRecipientsForUpdatedTicket

                                                            ' Supporter mails need MAILSUPPORTEDITACTIVE to be a
                                                            ' non-empty string equal to 1. VB's And is not
                                                            ' short-circuiting, so CDbl also runs when the
                                                            ' string is empty.
                                                            If supportCol.Count <> 0 Then
                                                                If DEBUG_MODE = True Then
                                                                    WriteLog("INFO - <SendEmail2SupporterNewVersion>: [" & supportCol.Count.ToString & "] Supporter als Mailempfänger ermittelt...")
                                                                End If

                                                                For Each element In supportCol

                                                                    Dim entry As DictionaryEntry
                                                                    ' Enumerating a Hashtable yields DictionaryEntry
                                                                    ' items. Value is reached late-bound for Name and
                                                                    ' Email, so the stored objects only need those
                                                                    ' members.
                                                                    entry = CType(element, DictionaryEntry)

                                                                    ' Supporters without an email address are skipped
                                                                    ' silently. A failed send is logged and the loop
                                                                    ' continues with the next supporter.
                                                                    If entry.Value.Email <> "" Then
                                                                        WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Als Supporter wird benachrichtigt:[" & entry.Value.Name & ", <" & entry.Value.Email & ">]")
                                                                        SQLFlag = AAckServiceSendEmail2Supporter(entry.Value.Name, entry.Value.Email, Ticket, newDesireDate)

                                                                        If SQLFlag = True Then
                                                                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Supporter [] wurde erfolgreich per Email benachrichtigt.")
                                                                        Else
                                                                            WriteLog(" ERROR - Das Versenden von Email an Supporter schlug fehl!")
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If

                                                        Else
                                                            '<MAILSUPPORT=0> Es werden die Supporter per Email NICHT informiert 
                                                            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> <MAILSUPPORT=0>: Es wird kein Supporter per Email informiert!")
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    WriteLog("Fehler in <CheckTickets4Accept><SendEmail>: " & ex.Message)
                                                End Try
                                                'Ende Mailversand

                                            Else
                                                WriteLog(" ERROR - DELETE aus hm_TicketDesireDateChanget schlug fehl!")
                                            End If
                                            'Ende DELETE 1

                                        Else
                                            WriteLog(" ERROR - INSERT in hm_TicketEvent schlug fehl!")
                                        End If
                                        'Ende INSERT 1

                                    Else
                                        WriteLog(" ERROR - UPDATE von hm_Ticket schlug fehl!")
                                    End If
                                    'ende UPDATE 1

                                Else

                                    'leeres neues DesireDate?
                                    WriteLog(" ERROR - Neues DesireDate für TicketID=[" & Tickets(index, 0).ToString & "] ist leer?! NEW DesireDate:[" & newDesireDate & "], OLD DesireDate:[" & Tickets(index, 1).ToString & "]")
                                    WriteLog(" ERROR - Es wird keine Aktion für dieses Ticket durchgeführt. ")

                                End If
                                'Ende if <> ""

                            End If
                            'ende time for action 

                        ElseIf HMCOMPANY = "NORDSTERN FORDERUNGSMANAGEMENT AG" Then

                            If DEBUG_MODE = True Then

                                WriteLog("INFO - <" + System.Reflection.MethodBase.GetCurrentMethod().Name + ">Änderungsdatum prüfen weil Entscheiderticket...")
                            End If

                            ' Column 7 holds the decider ticket id, converted to Integer
                            ' implicitly. The loop adds 3 days until the due date lies more than
                            ' 180 minutes ahead. For example, a ticket 2 days overdue gives -2880
                            ' minutes, which leads to one update; then +1440 minutes ends the
                            ' loop. A failed update exits the loop at once.
                            While checkIfDeciderTicketDesireDateDiffToNowIsSmaller3(Tickets(index, 7).ToString)

                                SQLFlag = UpdateDesireDateForDeciderTicketfor3Days(Tickets(index, 7).ToString)
                                If SQLFlag Then
                                    WriteLog("Das Fälligkeitsdatum vom Entscheiderticket mit ID [" + Tickets(index, 7).ToString + "] wurde um 3 Tage erhöht.")
                                Else
                                    Exit While
                                End If

                            End While

                            ' SQLFlag holds the result of the last update in the loop, or its
                            ' earlier value if the loop body did not run.
                            If SQLFlag = True Then

                                Dim tcktEventDate As String = getGermanyTime(Now)

                                ' This event uses DEF_USER_ID as UserID and has no EventDate
                                ' column. EventDescr says the due date was raised by 3 days
                                ' because a decision is still pending.
                                SQLFlag = ExecuteSQLCMD("INSERT INTO hm_TicketEvent (TicketStatusID, TicketID, UserID, CreateDate, UpdateDate, CreateUserID, UpdateUserID, EventDescr, Invoiced) VALUES (5, " & Tickets(index, 7).ToString & ", " & DEF_USER_ID & ", GETDATE(), GETDATE(), " & DEF_USER_ID & "," & DEF_USER_ID & ", 'Der Fälligkeitstermins wurde automatisch um 3 Tage erhöht, da noch eine Entscheidung aussteht.', 0)")

                                If SQLFlag Then
                                    WriteLog("Ein Ticketevent wurde für TicketID [" + Tickets(index, 7).ToString + "] eingetragen.")
                                End If

                            End If

                        End If
                        'Ende tcktDD <> ""

                    Next

                End If
                'Ende ind>=0

            Else
                ' Nothing is processed in this pass. The method returns after closing the
                ' connection, and the next call tries again.
                WriteLog("Fehler in <CheckTickets4Accept>: Die Verbindung zum SQL-Server konnte nicht hergestellt werden!")
            End If
            'Ende sqlflag = true

            CloseSQLConnection()

        Catch ex As Exception
            WriteLog("Fehler in <CheckTickets4Accept>: " & ex.Message)
            ' An exception in any ticket ends the pass here. The remaining rows wait for the next
            ' call, and the connection is still closed.
            CloseSQLConnection()

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when now is at or after the given date plus DEF_DAYS_TO_ACCEPT days. For
    ''' example, a date on the 10th at 08:00 gives True from the 14th at 08:00. Empty or unparseable
    ''' input returns False, because the CDate exception is caught and logged.
    ''' </summary>
    Private Function IsTimeForAction(ByVal eventCreateDate As String) As Boolean

        Dim timeForAction As Boolean = False
        Dim parsedCreateDate As Date
        Dim timeForAccept As Date

        Try

            If eventCreateDate <> "" Then

                parsedCreateDate = CDate(eventCreateDate)
                timeForAccept = parsedCreateDate.AddDays(DEF_DAYS_TO_ACCEPT)

                If System.DateTime.Compare(Now, timeForAccept) >= 0 Then
                    timeForAction = True
                End If

            End If

        Catch ex As Exception
            WriteLog("Fehler in <IsTimeForAction>: " & ex.Message)
        End Try

        Return timeForAction

    End Function

    ''' <summary>
    ''' Returns the requested date unchanged if it lies in the future. Otherwise it returns now plus
    ''' DEF_DAYS_TO_DESIRE days; for example, a request for the 3rd evaluated on the 5th at 10:00
    ''' gives the 7th at 10:00. Empty or unparseable input gives an empty string. The result is
    ''' formatted with the current culture's ToString.
    ''' </summary>
    Private Function GetNewDesireDate(ByVal newDesireDate As String) As String

        Dim result As String = ""
        Dim desireDate As DateTime
        Dim currentTime As DateTime

        Try

            If newDesireDate <> "" Then

                desireDate = CDate(newDesireDate)
                currentTime = Now

                If currentTime >= desireDate Then
                    result = currentTime.AddDays(DEF_DAYS_TO_DESIRE).ToString()
                Else
                    result = desireDate.ToString()
                End If

            End If

        Catch ex As Exception
            WriteLog("Fehler in <GetNewDesireDate>: " & ex.Message)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs the same NewTicketDate CASE as the acceptance UPDATE for a single ticket. It reads
    ''' every returned row, so with several change rows the last non-NULL one wins.
    ''' </summary>
    Private Function GetNewDesireDatePerSQL(ByVal TicketID As String) As String

        Dim SQLOleCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SQLOleReader As OleDb.OleDbDataReader = Nothing

        Dim SQLCMD As String
        Dim newDesireDate As DateTime

        Try

            SQLCMD = String.Format("SELECT
		CASE 
			WHEN hm_TicketDesireDateChange.DesireDate > GETDATE() THEN hm_TicketDesireDateChange.DesireDate
			ELSE DATEADD(day, 2, hm_Ticket.TicketDesireDate)
		END NewTicketDate
		FROM hm_Ticket
		LEFT JOIN hm_TicketDesireDateChange ON hm_TicketDesireDateChange.TicketID = hm_Ticket.ID	
		WHERE hm_Ticket.ID = {0}", TicketID)

            ' Runs on the shared sqlConn, so the caller must have opened it. On an exception the
            ' command and reader are released and the method falls through to return an empty
            ' string.
            SQLOleCmd = New OleDb.OleDbCommand(SQLCMD, sqlConn)
            SQLOleReader = SQLOleCmd.ExecuteReader()

            While SQLOleReader.Read
                If Not IsDBNull(SQLOleReader("NewTicketDate")) Then
                    newDesireDate = CDate(SQLOleReader("NewTicketDate")) 'Spalte NewTicketDate
                End If

            End While

            SQLOleReader.Close()
            SQLOleCmd.Dispose()

        Catch e As Exception
            WriteLog("Fehler in - <" + System.Reflection.MethodBase.GetCurrentMethod().Name + "> " + e.Message)
            SQLOleCmd.Dispose()
            If Not SQLOleReader Is Nothing Then SQLOleReader.Close()
        End Try

        ' A Date left at its default means nothing was read. That case returns an empty string,
        ' which tells the caller to take no action.
        If newDesireDate = Nothing Then
            Return ""
        End If

        ' The Date is converted implicitly to a string, formatted with the current culture.
        Return newDesireDate
    End Function

    ''' <summary>
    ''' Builds the candidate array and sets INDEX_REAL to the last filled row. Per row, columns 0 to
    ''' 9 are TicketID, DesireDate, OnHold, UserID, TicketDesireDate, ContactID, TicketDescr,
    ''' DTicketID, CreateDate and TimeForAction, all as strings.
    ''' </summary>
    Public Function GetTickets2Accept() As Array

        Dim SQLOleCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SQLOleReader As OleDb.OleDbDataReader
        Dim SQLCmd As String

        Dim Tickets(300, 30) As String
        Dim ind As Integer = 0

        Try


            'Tickets holen welche im Status <aktiv> sind und 
            '------------------------------------------------
            ' 1 - ein Datum bzgl. Fälligkeitsänderung aufweisen 
            '   und vor vier Tagen versendet wurden
            ' 2 - oder als Entscheiderticket 3 Stunden vor Fälligkeit nicht bzw. nicht rechtzeitig weiter gegeben wurden

            SQLCmd = "SELECT DISTINCT hm_TicketDesireDateChange.TicketID, hm_TicketDesireDateChange.DesireDate, hm_TicketDesireDateChange.OnHold, hm_TicketDesireDateChange.CreateDate, hm_TicketDesireDateChange.UserID, hm_Ticket.TicketDesireDate, hm_Ticket.ContactID, hm_Ticket.TicketDescr, D.ticketid DTicketID, " &
                "CASE  WHEN DATEADD(day, " & DEF_DAYS_TO_ACCEPT & ", hm_TicketDesireDateChange.CreateDate) <= GETDATE() THEN 1 ELSE 0 END TimeForAction " &
                "FROM  hm_Ticket LEFT OUTER JOIN hm_TicketDesireDateChange ON hm_TicketDesireDateChange.TicketID = hm_Ticket.ID LEFT JOIN hm_Decisor D ON D.ticketid = hm_Ticket.ID " &
                "WHERE (hm_Ticket.TicketStatusID <> 3 AND hm_Ticket.TicketStatusID <> 7) AND (hm_TicketDesireDateChange.TicketID IS NOT NULL OR (D.ticketid IS NOT NULL AND DATEDIFF(minute, GetDate(), hm_Ticket.TicketDesireDate) <= 180))" &
                "ORDER BY hm_TicketDesireDateChange.TicketID"

            ' The query takes tickets whose status is neither 3 nor 7 and that either have a
            ' change request, or have a decider row and a due date at most 180 minutes ahead,
            ' including overdue ones. DISTINCT removes duplicate rows produced by the joins.
            SQLOleCmd = New OleDb.OleDbCommand(SQLCmd, sqlConn)

            SQLOleReader = SQLOleCmd.ExecuteReader()

            While SQLOleReader.Read

                ' A row is kept when either id is present. Decider-only rows have a NULL request,
                ' so columns 1, 2 and 8 come out empty.
                If Not IsDBNull(SQLOleReader("TicketID")) Or Not IsDBNull(SQLOleReader("DTicketID")) Then

                    Tickets(ind, 0) = CheckNullNumber(SQLOleReader("TicketID")).ToString 'Spalte TicketID
                    Tickets(ind, 1) = CheckNullString(SQLOleReader("DesireDate")) 'Spalte DesireDate
                    Tickets(ind, 2) = CheckNullString(SQLOleReader("OnHold")) 'Spalte OnHold
                    Tickets(ind, 3) = CheckNullNumber(SQLOleReader("UserID")).ToString 'Spalte UserID
                    Tickets(ind, 4) = CheckNullString(SQLOleReader("TicketDesireDate")) 'Spalte TicketDesireDate
                    Tickets(ind, 5) = CheckNullNumber(SQLOleReader("ContactID")).ToString 'Spalte ContactID
                    Tickets(ind, 6) = CheckNullString(SQLOleReader("TicketDescr")) 'Spalte TicketDescr
                    Tickets(ind, 7) = CheckNullNumber(SQLOleReader("DTicketID")).ToString 'Spalte DTicketID
                    Tickets(ind, 8) = CheckNullString(SQLOleReader("CreateDate")) 'Spalte CreateDate
                    Tickets(ind, 9) = CheckNullString(SQLOleReader("TimeForAction")) 'Spalte TimeForAction
                    ' The array ends at row 300. A 302nd row raises an exception that the Catch
                    ' logs, and the rows already stored are still returned.
                    ind = ind + 1

                End If


            End While

            SQLOleReader.Close()
            SQLOleCmd.Dispose()

        Catch ex As Exception
            WriteLog("Fehler in <GetTickets2Accept>: " & ex.Message)
            SQLOleCmd.Dispose()
            If SQLOleReader IsNot Nothing Then SQLOleReader.Close()
        End Try

        ' INDEX_REAL is left unchanged when no row was stored. That is why the caller sets it to
        ' -1 beforehand.
        If ind > 0 Then
            INDEX_REAL = ind - 1
        End If

        Return Tickets

    End Function


    ''' <summary>
    ''' Returns True when the ticket's due date is at most 180 minutes after now; overdue tickets
    ''' give negative values and also count. For example, a due date 2 hours ahead gives 120, so
    ''' True. A missing ticket or an exception gives False.
    ''' </summary>
    Public Function checkIfDeciderTicketDesireDateDiffToNowIsSmaller3(ByVal TicketID As Integer) As Boolean
        Dim SQLOleCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SQLOleReader As OleDb.OleDbDataReader = Nothing
        Dim SQLCMD As String

        Dim tmpResult As Boolean = False

        Try
            SQLCMD = "SELECT DATEDIFF(minute, GetDate(), TicketDesireDate) DiffValue FROM hm_Ticket WHERE ID = " & TicketID

            SQLOleCmd = New OleDb.OleDbCommand(SQLCMD, sqlConn)
            SQLOleReader = SQLOleCmd.ExecuteReader()

            While SQLOleReader.Read
                If Not IsDBNull(SQLOleReader("DiffValue")) And SQLOleReader("DiffValue") <= 180 Then
                    tmpResult = True
                End If
            End While

            SQLOleReader.Close()
            SQLOleCmd.Dispose()

        Catch e As Exception
            WriteLog("Fehler in <checkIfDeciderTicketDesireDateDiffToNowIsSmaller3>: " & e.Message)
            SQLOleCmd.Dispose()
            If SQLOleReader IsNot Nothing Then SQLOleReader.Close()
        End Try

        Return tmpResult
    End Function

    ''' <summary>
    ''' Applies the same status 5 and escalation reset as the acceptance update, and moves the due
    ''' date forward by exactly 3 days. The result defaults to False when ExecuteSQLCMD throws.
    ''' </summary>
    Public Function UpdateDesireDateForDeciderTicketfor3Days(ByVal TicketID As Integer) As Boolean
        Dim result As Boolean

        Try

            'UPDATE DesireDate um 3 Tage
            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod().Name & "> Starte UPDATE für Entscheidert-TicketID=[" & TicketID.ToString & "] ...")
            result = ExecuteSQLCMD("UPDATE hm_Ticket SET TicketStatusID = 5, EscalationLevel = NULL, EscalationDate = NULL, EscalationType = 11, TicketDesireDate = DATEADD(day, 3, TicketDesireDate), UpdateDate= GetDate(), UpdateUserID = " & DEF_USER_ID & " WHERE ID = " & TicketID)

        Catch e As Exception
            WriteLog("Fehler in <UpdateDesireDateForDeciderTicketfor3Days>: " & e.Message)

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds the contact subject and body (flag True) and sends them to the email and name stored
    ''' on the loaded ticket. Any exception is logged and yields False.
    ''' </summary>
    Public Function AAckServiceSendEmail2Contact(ByVal Ticket As newTicketClass, ByVal newDD As String) As Boolean

        Dim result As Boolean = False

        Try

            If DEBUG_MODE = True Then
                WriteLog("DEBUG <AAckServiceSendEmail2Contact>", True)
            End If

            Dim Subject As String = AAckServiceGenerateSubject(True, Ticket.ticketID, Ticket.ticketShortText)
            Dim Body As String = AAckServiceGenerateBody(True, Ticket.ticketID, Ticket.ticketShortText, newDD)

            result = SendEmail(Ticket.ticketContactEmail, Ticket.ticketContactName, Subject, Body, Nothing, Nothing)

        Catch ex As Exception
            WriteLog("Fehler in <AAckServiceSendEmail2Contact>: " & ex.Message)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same as the contact mail but with the supporter variant of the texts (flag False), sent to
    ''' the given address. Errors are logged and yield False.
    ''' </summary>
    Public Function AAckServiceSendEmail2Supporter(ByVal Name As String, ByVal Email As String, ByVal Ticket As newTicketClass, ByVal newDD As String) As Boolean

        Dim result As Boolean = False

        Try

            Dim Subject As String = AAckServiceGenerateSubject(False, Ticket.ticketID, Ticket.ticketShortText)
            Dim Body As String = AAckServiceGenerateBody(False, Ticket.ticketID, Ticket.ticketShortText, newDD)

            result = SendEmail(Email, Name, Subject, Body, Nothing, Nothing)

        Catch ex As Exception
            WriteLog("Fehler in <AAckServiceSendEmail2Supporter>: " & ex.Message)
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Only the prefix differs between the two recipient types: "Kontakt:" or "Supporter:". The
    ''' ticket id and the short text follow.
    ''' </summary>
    Public Function AAckServiceGenerateSubject(ByVal contactFlag As Boolean, ByVal tckID As String, ByVal tckShortDescr As String) As String

        Dim result As String = ""

        Try
            If contactFlag = True Then
                result = "Kontakt: Automatische Änderung der Fälligkeit für Ticket (#" & tckID & ") - " & tckShortDescr

            Else
                result = "Supporter: Automatische Änderung der Fälligkeit für Ticket (#" & tckID & ") - " & tckShortDescr

            End If

        Catch ex As Exception
            WriteLog("Fehler in <GenerateSubject>: " & ex.Message)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds a plain-text body: a header line with the short text and id, a banner whose dash
    ''' lines match the banner text's width, the new due date, and an optional link line, separated
    ''' by vbNewLine.
    ''' </summary>
    Public Function AAckServiceGenerateBody(ByVal contactFlag As Boolean, ByVal tckID As String, ByVal tckShortDescr As String, ByVal newDesireDate As String) As String

        Dim result As String = ""

        Try

            If contactFlag = True Then
                result = "Kontakt: " & tckShortDescr & "(#" & tckID & ")" & vbNewLine
                result = result & "--------------------------------------------------------------------------------" & vbNewLine
                result = result & "- Für Ihr Ticket wurde die beantragte Fristverlängerung automatisch ausgeführt -" & vbNewLine
                result = result & "--------------------------------------------------------------------------------" & vbNewLine & vbNewLine
            Else
                result = "Supporter: " & tckShortDescr & "(#" & tckID & ")" & vbNewLine
                result = result & "----------------------------------------------------------------------" & vbNewLine
                result = result & "- Die Fristverlängerung für das Ticket wurde automatisch ausgeführt. -" & vbNewLine
                result = result & "----------------------------------------------------------------------" & vbNewLine & vbNewLine
            End If

            ' newDesireDate is inserted exactly as received, so it shows the string returned by
            ' GetNewDesireDatePerSQL.
            result = result & "Neuer Fälligkeitstermin" & vbTab & ": " & newDesireDate & vbNewLine

            ' The link is added only when MAILLINK is exactly "1" and HTTPURL is non-empty. It
            ' joins HTTPURL, SSO_OR_INDEX and a query ending in the id; for ticket 42 the query is
            ' "?module=ticket&event=show&id=42".
            If MAILLINK = "1" And HTTPURL <> "" Then
                result = result & "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & tckID & vbNewLine
            End If

            result = result & vbNewLine

        Catch ex As Exception
            WriteLog("Fehler in <GenerateBody>: " & ex.Message)
        End Try

        Return result

    End Function

End Module
