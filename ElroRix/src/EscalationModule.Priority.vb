' Escalates open tickets by priority, running one pass each for TicketPrioID 1 to 4 in that order.
' Each pass queries tickets whose last update is older than that priority's first step and whose
' escalation level is still below esc_Levels. It then checks each row for whether enough minutes
' have passed since its last escalation. A ticket that qualifies goes to setEscalationLevelInDB,
' which raises its level by one, stamps the time and writes a history row, and then to
' sendEmailForTicket with the priority number. The Oracle ("oci8") dialect and the other OleDb
' dialect each get their own SQL, and both measure elapsed time in minutes.
Imports System.Data.OleDb
Imports System.ServiceProcess

Partial Module EscalationModule

    ''' <summary>
    ''' The four passes share one connection and reuse the same command and reader variables. Each
    ''' reader is closed before the next pass opens a new one. An exception in any pass jumps to the
    ''' Catch, so the passes after it do not run in that call.
    ''' </summary>
    Public Sub SimplePrioEscalation()
        Try
            ' The level is held as a Double and is still used directly as an index into the step
            ' arrays, where VB converts it to an integer index.
            Dim tmpEscalationLevel As Double
            Dim tmpTicketID As Double
            ' Holds the minutes that must pass since the last escalation before the next level is
            ' allowed, read from the step array at index = current level.
            Dim tmpEscDaffNeeded As Integer
            Dim tmpSQLString As String
            Dim tmpIF_CanEscalade As Boolean

            ' If no connection can be made, none of the four passes runs and only the error at the
            ' Else branch is logged.
            If sqlClientModule.CreateSQLConnection() = True Then
                '################# LOW #################
                If (DB_TYPE = "oci8") Then
                    ' Oracle date subtraction yields days, so multiplying by 1440 gives minutes.
                    ' to_char(round(...)) turns EscalationDateDiff into whole minutes as text,
                    ' which CheckNullNumber reads later. Index 0 of the step array is the minutes
                    ' since UpdateDate a ticket must exceed to be picked up at all.
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID as ID, EscalationLevel as EscalationLevel, to_char(round(((SYSDATE-hm_Ticket.EscalationDate)*1440))) as EscalationDateDiff, EscalationType as EscalationType, CategoryID1 as CategoryID1, CategoryID2 as CategoryID2, TicketPrioID as TicketPrioID, TicketDescr as TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE hm_Ticket.Draft IS NULL AND (OnHold <= SYSDATE OR OnHold IS NULL)  " & _
                          "AND (hm_Ticket.ServiceID IS NULL OR hm_Ticket.ServiceID = 0) " & _
                          "AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND TicketStatusID <> 3 " & _
                          "AND TicketStatusID <> 7 " & _
                          "AND TicketStatusID <> 9 " & _
                          "AND TicketStatusID <> 11 " & _
                          "AND TicketStatusID <> 14  " & _
                          "AND TicketStatusID <> 15 " & _
                          "AND TicketStatusID <> 16 " & _
                          "AND TicketStatusID <> 19   " & _
                          "AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > 0) " & _
                          "AND (((SYSDATE-hm_Ticket.UpdateDate)*1440) > " & esc_PrioLow_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 1"
                Else
                    ' DATEDIFF(mi, ...) counts minute boundaries crossed between the two dates.
                    ' EscalationDateDiff is therefore minutes since the last escalation, and it
                    ' stays NULL when EscalationDate is NULL. The status filter comes from
                    ' SqlEscalationFragments instead of being spelled out as in the Oracle branch.
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, (DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE())) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE  (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus & _
                          " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > 0)) " & _
                          "AND (DATEDIFF(mi,hm_Ticket.UpdateDate,GETDATE()) > " & esc_PrioLow_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 1"
                End If

                ' This is appended after the whole WHERE clause, so it must stay an AND term. It
                ' keeps only rows where the LEFT JOIN found no required action. Without it,
                ' DISTINCT keeps a ticket with several required-action rows to one row.
                If (esc_RequiredActionNoEscalation) Then
                    tmpSQLString &= " AND TRA.TicketID IS NULL "
                End If

                ' The full SQL is written to the log only in debug mode, so the exact query each
                ' pass runs can be checked.
                If (DEBUG_MODE = True) Then
                    lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-LOW):  DEBUG: SQL " & tmpSQLString
                    Call WriteLog(lo)
                End If

                ' The command runs on sqlConn, the connection that CreateSQLConnection prepared
                ' above.
                Dim sqlCmd As New OleDbCommand(tmpSQLString, sqlConn)
                Dim sqlReader As OleDbDataReader = sqlCmd.ExecuteReader()

                ' HasRows guards the loop, so an empty result skips straight to closing the
                ' reader.
                If sqlReader.HasRows = True Then
                    Do While sqlReader.Read()
                        ' Level and ID are read before any check, so the log lines and the update
                        ' below use the values from this row.
                        tmpEscalationLevel = CheckNullNumber(sqlReader("EscalationLevel"))
                        tmpTicketID = CheckNullNumber(sqlReader("ID"))
                        ' Reset for each row so a decision from the previous ticket cannot carry
                        ' over.
                        tmpIF_CanEscalade = False
                        ' A level above 0 means the ticket has been escalated before, so it must
                        ' also wait the per-level interval. At level 0 the SQL filter on
                        ' UpdateDate age has already enforced the first step.
                        If (tmpEscalationLevel > 0) Then
                            ' Example: a ticket at level 2 uses esc_PrioLow_StepsArray(2). If that
                            ' is 120 and EscalationDateDiff is 150, then 150 >= 120 and the ticket
                            ' moves to level 3. A level beyond the array's upper bound throws, and
                            ' the Catch then ends all passes.
                            tmpEscDaffNeeded = esc_PrioLow_StepsArray(tmpEscalationLevel)
                            If (tmpEscDaffNeeded > 0) Then
                                ' The comparison is in whole minutes, and the SQL already excluded
                                ' rows whose EscalationDate lies in the future.
                                If (CheckNullNumber(sqlReader("EscalationDateDiff")) >= tmpEscDaffNeeded) Then
                                    tmpIF_CanEscalade = True
                                End If
                            Else
                                ' A step value of 0 or below is treated as a configuration stop.
                                ' The warning is logged and Exit Do leaves the loop, so the
                                ' remaining rows of this priority are not processed. The passes
                                ' for the following priorities still run.
                                lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-LOW, WARNING):  Eskalation wird nicht gestartet, da der Wert <= 0 ist!"
                                Call WriteLog(lo)
                                Exit Do
                            End If
                        Else
                            ' Level 0 escalates immediately because its only time condition,
                            ' UpdateDate age beyond step 0, is part of the WHERE clause.
                            tmpIF_CanEscalade = True
                        End If

                        If (tmpIF_CanEscalade = True) Then
                            ' The + binds tighter than &, so the message shows the next level as a
                            ' number. For example, level 1 logs "EscLevel=1-->2".
                            lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-LOW):  Starte Escalation für Ticket=" & tmpTicketID & ", EscLevel=" & tmpEscalationLevel & "-->" & tmpEscalationLevel + 1
                            Call WriteLog(lo)

                            ' The level is written first and the mail sent afterwards.
                            ' setEscalationLevelInDB catches its own errors, so the mail goes out
                            ' even if the update failed.
                            Call setEscalationLevelInDB(tmpEscalationLevel, tmpTicketID)
                            ' The second argument is the priority ID of this pass, so the LOW pass
                            ' passes 1 to match its TicketPrioID = 1 filter.
                            Call sendEmailForTicket(tmpTicketID, 1)
                        End If
                    Loop
                End If
                ' The reader must be closed before the next pass runs a new command on the same
                ' connection.
                sqlReader.Close()

                '################# MEDIUM #################
                If DB_TYPE = "oci8" Then
                    ' Same shape as the LOW query, but it filters TicketPrioID = 2 and takes its
                    ' first-step threshold from esc_PrioMedium_StepsArray(0).
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID as ID, EscalationLevel, to_char(round(((SYSDATE-hm_Ticket.EscalationDate)*1440))) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (OnHold <= SYSDATE OR OnHold IS NULL) " & _
                          "AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND TicketStatusID <> 3 " & _
                          "AND TicketStatusID <> 7 " & _
                          "AND TicketStatusID <> 9 " & _
                          "AND TicketStatusID <> 11 " & _
                          "AND TicketStatusID <> 14  " & _
                          "AND TicketStatusID <> 15 " & _
                          "AND TicketStatusID <> 16 " & _
                          "AND TicketStatusID <> 19 " & _
                          "AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > 0) " & _
                          "AND (((SYSDATE-hm_Ticket.UpdateDate)*1440) > " & esc_PrioMedium_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 2"
                Else
                    ' SQL Server-style counterpart for priority 2, again using the shared status
                    ' fragment.
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, (DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE())) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus & _
                          " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > 0)) " & _
                          "AND (DATEDIFF(mi,hm_Ticket.UpdateDate,GETDATE()) > " & esc_PrioMedium_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 2"
                End If

                ' Appended last so it joins the WHERE clause as one more AND condition, as in the
                ' LOW pass.
                If (esc_RequiredActionNoEscalation) Then
                    tmpSQLString &= " AND TRA.TicketID IS NULL "
                End If

                If (DEBUG_MODE = True) Then
                    lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-MEDIUM):  DEBUG: SQL " & tmpSQLString
                    Call WriteLog(lo)
                End If

                ' A new command replaces the LOW pass's command in the same variable, and its
                ' reader replaces the closed one.
                sqlCmd = New OleDbCommand(tmpSQLString, sqlConn)
                sqlReader = sqlCmd.ExecuteReader()

                If sqlReader.HasRows = True Then
                    Do While sqlReader.Read()
                        tmpEscalationLevel = CheckNullNumber(sqlReader("EscalationLevel"))
                        tmpTicketID = CheckNullNumber(sqlReader("ID"))
                        tmpIF_CanEscalade = False
                        If (tmpEscalationLevel > 0) Then
                            ' Per-level minute intervals for priority 2. Index 1 is the wait after
                            ' the first escalation, index 2 the wait after the second, and so on.
                            tmpEscDaffNeeded = esc_PrioMedium_StepsArray(tmpEscalationLevel)
                            If (tmpEscDaffNeeded > 0) Then
                                If (CheckNullNumber(sqlReader("EscalationDateDiff")) >= tmpEscDaffNeeded) Then
                                    tmpIF_CanEscalade = True
                                End If
                            Else
                                lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-MEDIUM, WARNING):  Eskalation wird nicht gestartet, da der Wert <= 0 ist!"
                                Call WriteLog(lo)
                                ' As in the LOW pass, this ends only the MEDIUM loop, and the HIGH
                                ' pass still runs.
                                Exit Do
                            End If
                        Else
                            tmpIF_CanEscalade = True
                        End If

                        If (tmpIF_CanEscalade = True) Then
                            lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-MEDIUM):  Starte Escalation für Ticket=" & tmpTicketID & ", EscLevel=" & tmpEscalationLevel & "-->" & tmpEscalationLevel + 1
                            Call WriteLog(lo)

                            Call setEscalationLevelInDB(tmpEscalationLevel, tmpTicketID)
                            ' Priority 2 is passed to the mail routine, matching this pass's
                            ' filter.
                            Call sendEmailForTicket(tmpTicketID, 2)
                        End If
                    Loop
                End If
                sqlReader.Close()

                '################# HIGH #################
                If (DB_TYPE = "oci8") Then
                    ' Priority 3 query, with its first step taken from esc_PrioHigh_StepsArray(0).
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID as ID, EscalationLevel, to_char(round(((SYSDATE-hm_Ticket.EscalationDate)*1440))) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (OnHold <= SYSDATE OR OnHold IS NULL) " & _
                          "AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND TicketStatusID <> 3 " & _
                          "AND TicketStatusID <> 7 " & _
                          "AND TicketStatusID <> 9 " & _
                          "AND TicketStatusID <> 11 " & _
                          "AND TicketStatusID <> 14  " & _
                          "AND TicketStatusID <> 15 " & _
                          "AND TicketStatusID <> 16 " & _
                          "AND TicketStatusID <> 19 " & _
                          "AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > 0) " & _
                          "AND (((SYSDATE-hm_Ticket.UpdateDate)*1440) > " & esc_PrioHigh_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 3"
                Else
                    ' SQL Server-style query for priority 3, using the same fragment and minute
                    ' arithmetic as the passes above.
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, (DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE())) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus & _
                          " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > 0)) " & _
                          "AND (DATEDIFF(mi,hm_Ticket.UpdateDate,GETDATE()) > " & esc_PrioHigh_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 3"
                End If

                If (esc_RequiredActionNoEscalation) Then
                    tmpSQLString &= " AND TRA.TicketID IS NULL "
                End If

                ' This pass runs its query without the debug SQL log written by the other passes.
                sqlCmd = New OleDbCommand(tmpSQLString, sqlConn)
                sqlReader = sqlCmd.ExecuteReader()

                If sqlReader.HasRows = True Then
                    Do While sqlReader.Read()
                        tmpEscalationLevel = CheckNullNumber(sqlReader("EscalationLevel"))
                        tmpTicketID = CheckNullNumber(sqlReader("ID"))
                        tmpIF_CanEscalade = False
                        If (tmpEscalationLevel > 0) Then
                            ' Per-level interval for priority 3, indexed by the ticket's current
                            ' level.
                            tmpEscDaffNeeded = esc_PrioHigh_StepsArray(tmpEscalationLevel)
                            If (tmpEscDaffNeeded > 0) Then
                                If (CheckNullNumber(sqlReader("EscalationDateDiff")) >= tmpEscDaffNeeded) Then
                                    tmpIF_CanEscalade = True
                                End If
                            Else
                                lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-HIGH, WARNING):  Eskalation wird nicht gestartet, da der Wert <= 0 ist!"
                                Call WriteLog(lo)
                                ' Stops processing the remaining priority-3 rows after a
                                ' non-positive step value has been logged.
                                Exit Do
                            End If
                        Else
                            tmpIF_CanEscalade = True
                        End If

                        If (tmpIF_CanEscalade = True) Then
                            lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-HIGH):  Starte Escalation für Ticket=" & tmpTicketID & ", EscLevel=" & tmpEscalationLevel & "-->" & tmpEscalationLevel + 1
                            Call WriteLog(lo)

                            Call setEscalationLevelInDB(tmpEscalationLevel, tmpTicketID)
                            ' Priority 3 goes to the mail routine for tickets escalated in this
                            ' pass.
                            Call sendEmailForTicket(tmpTicketID, 3)
                        End If
                    Loop
                End If
                sqlReader.Close()

                '################# URGENT #################
                If (DB_TYPE = "oci8") Then
                    ' Priority 4 query, with its first-step threshold taken from
                    ' esc_PrioUrgent_StepsArray(0).
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID as ID, EscalationLevel, to_char(round(((SYSDATE-hm_Ticket.EscalationDate)*1440))) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (OnHold <= SYSDATE OR OnHold IS NULL) " & _
                          "AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND TicketStatusID <> 3 " & _
                          "AND TicketStatusID <> 7 " & _
                          "AND TicketStatusID <> 9 " & _
                          "AND TicketStatusID <> 11 " & _
                          "AND TicketStatusID <> 14  " & _
                          "AND TicketStatusID <> 15 " & _
                          "AND TicketStatusID <> 16  " & _
                          "AND TicketStatusID <> 19  " & _
                          "AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > 0) " & _
                          "AND (((SYSDATE-hm_Ticket.UpdateDate)*1440) > " & esc_PrioUrgent_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 4"
                Else
                    ' SQL Server-style query for priority 4, built the same way as the other
                    ' passes.
                    tmpSQLString = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, (DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE())) as EscalationDateDiff, EscalationType, CategoryID1, CategoryID2, TicketPrioID, TicketDescr FROM hm_Ticket " & _
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID " & _
                    "WHERE (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) " & _
                          "AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus & _
                       " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > 0)) " & _
                       "AND (DATEDIFF(mi,hm_Ticket.UpdateDate,GETDATE()) > " & esc_PrioUrgent_StepsArray(0) & " ) " & _
                          "AND TicketPrioID = 4"
                End If

                If (esc_RequiredActionNoEscalation) Then
                    tmpSQLString &= " AND TRA.TicketID IS NULL "
                End If

                If (DEBUG_MODE = True) Then
                    lo = "[" & Now() & "] " & vbTab & "(DEBUG, PrioEscalation - Urgent): SQL: " & tmpSQLString
                    Call WriteLog(lo)
                End If

                sqlCmd = New OleDbCommand(tmpSQLString, sqlConn)
                sqlReader = sqlCmd.ExecuteReader()

                If sqlReader.HasRows = True Then
                    Do While sqlReader.Read()
                        tmpEscalationLevel = CheckNullNumber(sqlReader("EscalationLevel"))
                        tmpTicketID = CheckNullNumber(sqlReader("ID"))
                        ' Only this pass logs each ticket ID before deciding, which shows in debug
                        ' mode which urgent rows the query returned.
                        If (DEBUG_MODE = True) Then
                            lo = "[" & Now() & "] " & vbTab & "(DEBUG, PrioEscalation - Urgent): TicketID: " & tmpTicketID
                            Call WriteLog(lo)
                        End If
                        tmpIF_CanEscalade = False
                        If (tmpEscalationLevel > 0) Then
                            ' Per-level interval for priority 4. Example: level 1 with a step
                            ' value of 30 escalates once EscalationDateDiff reaches 30.
                            tmpEscDaffNeeded = esc_PrioUrgent_StepsArray(tmpEscalationLevel)
                            If (tmpEscDaffNeeded > 0) Then
                                If (CheckNullNumber(sqlReader("EscalationDateDiff")) >= tmpEscDaffNeeded) Then
                                    tmpIF_CanEscalade = True
                                End If
                            Else
                                lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-URGENT, WARNING):  Eskalation wird nicht gestartet, da der Wert <= 0 ist!"
                                Call WriteLog(lo)
                                ' Ends the URGENT loop. Control then continues to the reader close
                                ' and the connection close below.
                                Exit Do
                            End If
                        Else
                            tmpIF_CanEscalade = True
                        End If

                        If (tmpIF_CanEscalade = True) Then
                            lo = "[" & Now() & "] " & vbTab & "(PrioEscalation-URGENT):  Starte Escalation für Ticket=" & tmpTicketID & ", EscLevel=" & tmpEscalationLevel & "-->" & tmpEscalationLevel + 1
                            Call WriteLog(lo)

                            Call setEscalationLevelInDB(tmpEscalationLevel, tmpTicketID)
                            ' Priority 4 goes to the mail routine.
                            Call sendEmailForTicket(tmpTicketID, 4)
                        End If
                    Loop
                End If
                ' The last reader is closed before the connection, so nothing stays open on it.
                sqlReader.Close()

                ' The connection is closed here only after all four passes have finished, or in
                ' the Catch below.
                Call sqlClientModule.CloseSQLConnection()
            Else
                ' Logged in German: the connection to the database could not be established.
                lo = "[" & Now() & "] " & vbTab & "(ERROR,PrioEscalation): Die Verbindung mit der Datenbank konnte nicht hergestellt werden!"
                Call WriteLog(lo)
            End If
        Catch ex As Exception
            ' Err.Number and Err.Description are the VB error object that a Catch fills in. The
            ' connection is then closed so an open reader is not left behind, and the passes that
            ' were not reached are skipped in this call.
            lo = "[" & Now() & "] " & vbTab & "(ERROR,PrioEscalation): " & Err.Number & ", " & Err.Description
            Call WriteLog(lo)
            Call sqlClientModule.CloseSQLConnection()
        End Try

    End Sub
    ''' <summary>
    ''' Raises a ticket's escalation level by one, stamps EscalationDate with the server's current
    ''' time and sets EscalationType = 1. It then writes a matching row to hm_EscalationHistory.
    ''' Because EscalationDate is reset, the EscalationDateDiff of the next run counts from this
    ''' moment, which is how the per-level wait in SimplePrioEscalation restarts after each step.
    ''' </summary>
    Private Sub setEscalationLevelInDB(ByVal tmpEscalationLevel As Double, ByVal tmpTicketID As Double)
        Try
            If sqlClientModule.CreateSQLConnection() = True Then
                Dim sqlString As String
                If (DB_TYPE = "oci8") Then
                    ' The + is evaluated before &, so the SQL receives the incremented level. For
                    ' example, tmpEscalationLevel = 2 and tmpTicketID = 4711 give
                    ' "EscalationLevel=3 ... WHERE hm_Ticket.ID = 4711".
                    sqlString = "UPDATE hm_Ticket SET EscalationDate=SYSDATE, EscalationLevel=" & tmpEscalationLevel + 1 & ", EscalationType = 1 WHERE hm_Ticket.ID = " & tmpTicketID
                Else
                    sqlString = "UPDATE hm_Ticket SET EscalationDate=getdate(), EscalationLevel=" & tmpEscalationLevel + 1 & ", EscalationType = 1 WHERE hm_Ticket.ID = " & tmpTicketID
                End If
                ' The UPDATE runs before the history INSERT. If it throws, the Catch skips the
                ' INSERT, so no history row is written for a level that was not set.
                Dim sqlCmd = New OleDbCommand(sqlString, sqlConn)
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Dispose()

                ' The debug line, in German, records which ticket was set to which level.
                If (DEBUG_MODE = True) Then
                    lo = "[" & Now() & "] " & vbTab & "(setEscalationLevelInDB):  Esk.Stufe für TicketID [" & tmpTicketID & "] auf [" & tmpEscalationLevel + 1 & "] gesetzt."
                    Call WriteLog(lo)
                End If

                ' The history row uses the same new level and type 1 as the UPDATE, with the
                ' timestamp taken from the database clock in both dialects.
                If DB_TYPE = "oci8" Then
                    sqlString = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES (" & tmpEscalationLevel + 1 & ", SYSDATE, 1, " & tmpTicketID & ")"
                Else
                    sqlString = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES (" & tmpEscalationLevel + 1 & ", getdate(), 1, " & tmpTicketID & ")"
                End If
                sqlCmd = New OleDbCommand(sqlString, sqlConn)
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Dispose()
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed here rather than passed to the caller, so
            ' SimplePrioEscalation continues with the mail and the next row. This method does not
            ' close the connection.
            lo = "[" & Now() & "] " & vbTab & "(ERROR,setEscalationLevelInDB): " & Err.Number & ", " & Err.Description
            Call WriteLog(lo)
        End Try
    End Sub
End Module
