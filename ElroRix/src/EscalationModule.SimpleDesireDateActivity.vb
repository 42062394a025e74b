' Runs three escalation passes over hm_Ticket rows. Each pass opens the shared connection through
' sqlClientModule.CreateSQLConnection and builds a SELECT in either Oracle dialect (DB_TYPE
' "oci8", SYSDATE arithmetic) or SQL Server dialect (DATEDIFF/GETDATE). It then reads candidates
' with an OleDbDataReader and raises each chosen ticket's EscalationLevel by one before sending
' mail. SimpleEscalation times each step from esc_StepsArray and hands the write to
' setEscalationLevelInDB, while DesireDateEscalation and WFActivityEscalation measure overdue time
' against TicketDesireDate and write the UPDATE and the hm_EscalationHistory row themselves. A
' ticket stops being selected once its level reaches esc_Levels. When
' esc_RequiredActionNoEscalation is set, tickets with a required action are skipped.
Imports System.DirectoryServices
Imports System.Data.OleDb


Partial Module EscalationModule

    ''' <summary>
    ''' Escalates tickets that have gone unchanged for too long: the query picks candidates by
    ''' UpdateDate, and the loop applies the per-level wait from esc_StepsArray before raising the
    ''' level and sending mail.
    ''' </summary>
    Public Sub SimpleEscalation()
        Try
            If sqlClientModule.CreateSQLConnection Then
                Dim strQuery As String
                If (DB_TYPE = "oci8") Then
                    ' Oracle date subtraction yields days, so multiplying by 1440 gives minutes;
                    ' round and to_char turn the minutes since the last escalation into
                    ' EscalationDateDiff, which the loop later compares against the step time.
                    ' Drafts and tickets whose OnHold lies in the future are left out.
                    strQuery = "SELECT DISTINCT hm_Ticket.ID as ID, EscalationLevel as EscalationLevel,  to_char(round(((SYSDATE-hm_Ticket.EscalationDate)*1440))) as EscalationDateDiff FROM hm_Ticket " &
                " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID" &
                " WHERE hm_Ticket.Draft IS NULL AND (OnHold <= SYSDATE OR OnHold IS NULL)" &
                " AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL)" &
                " AND TicketStatusID <> 3 AND TicketStatusID <> 7 AND TicketStatusID <> 9 AND TicketStatusID <> 11 AND TicketStatusID <> 14 " &
                " AND TicketStatusID <> 15 AND TicketStatusID <> 16 AND TicketStatusID <> 19  "
                    ' The first condition excludes an EscalationDate in the future. The second
                    ' requires the ticket to be untouched for longer than the first step, e.g.
                    ' esc_StepsArray(0) = 30 keeps a ticket updated 45 minutes ago.
                    strQuery &= " AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > 0 ) " &
                    "AND (((SYSDATE-hm_Ticket.UpdateDate)*1440) > " & esc_StepsArray(0) & " ) "
                Else
                    ' The status filter comes from
                    ' SqlEscalationFragments.CommonWhereClauseTicketstatus, and DATEDIFF(mi, ...)
                    ' counts minutes directly.
                    strQuery = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, (DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE())) as EscalationDateDiff FROM hm_Ticket " &
                " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID" &
                " WHERE " &
                " (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus &
                " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > 0)) " &
                "AND (DATEDIFF(mi,hm_Ticket.UpdateDate,GETDATE()) > " & esc_StepsArray(0) & " ) "
                End If

                ' The LEFT JOIN leaves TRA.TicketID NULL for tickets without a required action, so
                ' this condition drops every ticket that has one.
                If esc_RequiredActionNoEscalation Then
                    strQuery = strQuery & " AND TRA.TicketID IS NULL "
                End If

                Dim clCmd As New OleDb.OleDbCommand(strQuery, sqlConn)
                Dim iEscTime As Integer
                Dim dEscLevel As Double
                Dim dTicketID As Double
                Dim bAllowEscalation As Boolean

                Dim sqlRead As OleDb.OleDbDataReader = clCmd.ExecuteReader

                If sqlRead.HasRows Then
                    While sqlRead.Read
                        dEscLevel = CheckNullNumber(sqlRead("EscalationLevel"))
                        dTicketID = CheckNullNumber(sqlRead("ID"))

                        bAllowEscalation = False
                        ' A ticket at level 0 or below escalates on the query's UpdateDate gate
                        ' alone; higher levels must also wait their own step time since the last
                        ' escalation.
                        If dEscLevel > 0 Then
                            ' The Double level is converted to an Integer index, so level 2 reads
                            ' esc_StepsArray(2). Because the query only returns levels below
                            ' esc_Levels, the array needs entries up to esc_Levels - 1.
                            iEscTime = esc_StepsArray(dEscLevel)

                            If iEscTime > 0 Then


                                ' With a step of 120 minutes, an EscalationDateDiff of 130
                                ' escalates now, while 90 leaves the ticket for a later run.
                                If CheckNullNumber(sqlRead("EscalationDateDiff")) >= iEscTime Then
                                    bAllowEscalation = True
                                End If

                            Else
                                ' A step of zero or less logs a warning, and Exit While ends the
                                ' whole loop, so the rows after this one are not examined in this
                                ' run.
                                lo = "[" & Now & "] " & vbTab & "(SimpleEscalation, WARNING):  Eskalation wird nicht gestartet, da der Wert <= 0 ist!"
                                WriteLog(lo)
                                Exit While
                            End If
                        Else
                            bAllowEscalation = True
                        End If


                        If bAllowEscalation Then

                            lo = "[" & Now & "] " & vbTab & "(SimpleEscalation):  Starte Escalation für Ticket=" & dTicketID & ", EscLevel=" & dEscLevel & "-->" & dEscLevel + 1
                            WriteLog(lo)

                            ' The current level and the ticket ID are handed over; mail goes out
                            ' only after this call returns.
                            setEscalationLevelInDB(dEscLevel, dTicketID)

                            ' The priority is passed as 0 here, whereas DesireDateEscalation
                            ' passes the ticket's TicketPrioID.
                            sendEmailForTicket(dTicketID, 0)
                        End If
                    End While
                End If
                ' The reader is closed before the connection it reads from.
                sqlRead.Close()
                CloseSQLConnection()
            Else
                lo = "[" & Now & "] " & vbTab & "(ERROR,SimpleEscalation): Die Verbindung mit der Datenbank konnte nicht hergestellt werden!"
                WriteLog(lo)
            End If

        Catch ex As Exception
            ' Err.Number and Err.Description come from the Visual Basic Err object, which is
            ' filled when the exception is caught; the connection is then closed so the next run
            ' starts fresh.
            lo = "[" & Now & "] " & vbTab & "(ERROR,SimpleEscalation): " & Err.Number & ", " & Err.Description
            WriteLog(lo)
            CloseSQLConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Escalates tickets whose desire date is overdue, at most once per esc_DesiredateInterval
    ''' minutes per ticket. For each selected row it updates the level, records history and mails
    ''' with the ticket's priority.
    ''' </summary>
    Public Sub DesireDateEscalation()

        Dim clCmd As New OleDb.OleDbCommand
        Try
            If sqlClientModule.CreateSQLConnection Then
                Dim strSQL As String
                If (DB_TYPE = "oci8") Then
                    ' Besides the status and draft filters, the Oracle branch keeps only tickets
                    ' with ServiceID NULL or 0.
                    strSQL = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, TicketPrioID FROM hm_Ticket " &
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID" &
                    " WHERE hm_Ticket.Draft IS NULL AND (OnHold <= SYSDATE OR OnHold IS NULL) AND (hm_Ticket.ServiceID IS NULL OR hm_Ticket.ServiceID = 0) " &
                    "AND (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL)" &
                    " AND TicketStatusID <> 3 AND TicketStatusID <> 7 AND TicketStatusID <> 9 AND TicketStatusID <> 11 AND TicketStatusID <> 14 " &
                    " AND TicketStatusID <> 15 AND TicketStatusID <> 16 AND TicketStatusID <> 19  "

                    ' The first condition is a cool-down: with esc_DesiredateInterval = 60, a
                    ' ticket escalated 45 minutes ago is skipped, and one escalated 61 minutes ago
                    ' is selected again.
                    strSQL = strSQL & " AND (EscalationDate IS NULL OR ((SYSDATE-hm_Ticket.EscalationDate)*1440) > " & esc_DesiredateInterval & ") " &
                    "AND (((SYSDATE-hm_Ticket.TicketDesireDate)*1440) > " & esc_DesiredateDiff & " ) "
                Else
                    ' SQL Server branch: like the Oracle branch, the desire date must be more than
                    ' esc_DesiredateDiff minutes in the past.
                    strSQL = "SELECT DISTINCT hm_Ticket.ID, EscalationLevel, TicketPrioID FROM hm_Ticket " &
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = hm_Ticket.ID" &
                    " WHERE" &
                    " (EscalationLevel < " & esc_Levels & " OR EscalationLevel IS NULL) AND " & SqlEscalationFragments.CommonWhereClauseTicketstatus &
                    " AND (EscalationDate IS NULL OR ( DATEDIFF(mi,hm_Ticket.EscalationDate,GETDATE()) > " & esc_DesiredateInterval & ") ) " &
                        "AND ( DATEDIFF(mi,hm_Ticket.TicketDesireDate,GETDATE()) > " & esc_DesiredateDiff & " ) "
                End If

                If esc_RequiredActionNoEscalation Then
                    strSQL = strSQL & " AND TRA.TicketID IS NULL "
                End If

                ' In debug mode the full SELECT text is written to the log before it runs.
                If DEBUG_MODE Then
                    lo = "[" & Now & "] " & vbTab & "(DesireDateEscalation):  DEBUG: SQL " & strSQL
                    WriteLog(lo)
                End If

                Dim clCmdEsc As New OleDb.OleDbCommand(strSQL, sqlConn)
                Dim dEscLevel As Double
                Dim dTicketID As Double
                Dim iTicketPrioID As Integer

                Dim sqlRead As OleDb.OleDbDataReader = clCmdEsc.ExecuteReader

                If sqlRead.HasRows Then
                    While sqlRead.Read
                        dEscLevel = CheckNullNumber(sqlRead("EscalationLevel"))
                        dTicketID = CheckNullNumber(sqlRead("ID"))
                        ' The priority is read only to pass it to sendEmailForTicket.
                        iTicketPrioID = CheckNullNumber(sqlRead("TicketPrioID"))

                        lo = "[" & Now & "] " & vbTab & "(DesireDateEscalation):  Starte Escalation für Ticket=" & dTicketID & ", EscLevel=" & dEscLevel & "-->" & dEscLevel + 1
                        WriteLog(lo)
                        If DB_TYPE = "oci8" Then
                            ' Setting EscalationDate to now restarts the cool-down. The new level
                            ' is the read level plus one, e.g. 1 becomes 2; with esc_Levels = 3, a
                            ' ticket raised to 3 no longer matches the query.
                            strSQL = "UPDATE hm_Ticket SET EscalationDate=SYSDATE, EscalationLevel=" & dEscLevel + 1 & ", EscalationType = 2 WHERE hm_Ticket.ID = " & dTicketID
                        Else
                            strSQL = "UPDATE hm_Ticket SET EscalationDate=getdate(), EscalationLevel=" & dEscLevel + 1 & ", EscalationType = 2 WHERE hm_Ticket.ID = " & dTicketID
                        End If

                        Dim clCmdUpdate As New OleDb.OleDbCommand(strSQL, sqlConn)
                        ' The update runs before the history insert, and both write the same
                        ' dEscLevel + 1.
                        clCmdUpdate.ExecuteNonQuery()
                        clCmdUpdate.Dispose()

                        If DB_TYPE = "oci8" Then
                            ' Each escalation also adds one hm_EscalationHistory row with
                            ' EscalationType 2 and the new level.
                            strSQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & dEscLevel + 1 & ", SYSDATE, 2, " & dTicketID & ")"
                        Else
                            strSQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & dEscLevel + 1 & ", getdate(), 2, " & dTicketID & ")"
                        End If

                        Dim clCmdHistory As New OleDb.OleDbCommand(strSQL, sqlConn)
                        clCmdHistory.ExecuteNonQuery()
                        clCmdHistory.Dispose()

                        ' Mail is sent only after both writes have run without an exception.
                        sendEmailForTicket(dTicketID, iTicketPrioID)

                    End While
                End If
                sqlRead.Close()
                CloseSQLConnection()
            Else
                lo = "[" & Now & "] " & vbTab & "(ERROR,DesireDateEscalation): Die Verbindung mit der Datenbank konnte nicht hergestellt werden!"
                WriteLog(lo)
            End If


        Catch ex As Exception
            lo = "[" & Now & "] " & vbTab & "(ERROR,DesireDateEscalation): " & Err.Number & ", " & Err.Description
            WriteLog(lo)
            CloseSQLConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Escalates overdue tickets that have at least one workflow activity, using the same
    ''' desire-date and cool-down rules as DesireDateEscalation. It mails through
    ''' sendEmailForActivity only when esc_ActivityMailing is set.
    ''' </summary>
    Public Sub WFActivityEscalation()
        Dim bAllowEscalation As Boolean = True
        Dim clCmd As New OleDb.OleDbCommand
        Try
            If sqlClientModule.CreateSQLConnection Then

                ' Values below 1 are replaced by 60 minutes. Because these variables are not
                ' local, the replacement stays in effect for later calls, DesireDateEscalation
                ' included.
                If esc_DesiredateInterval < 1 Then
                    esc_DesiredateInterval = 60
                End If

                If esc_DesiredateDiff < 1 Then
                    esc_DesiredateDiff = 60
                End If

                Dim strSQL As String
                If (DB_TYPE = "oci8") Then
                    ' The INNER JOIN limits the result to tickets with at least one workflow
                    ' activity; DISTINCT yields one row per ticket.
                    strSQL = "SELECT DISTINCT T.ID, T.EscalationLevel FROM hm_Ticket T " &
                    "INNER JOIN hm_WF_Activity A ON A.TicketID = T.ID " &
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = T.ID" &
                    " WHERE" &
                    " (T.OnHold <= SYSDATE OR T.OnHold IS NULL) AND (T.EscalationLevel < " & esc_Levels & " OR T.EscalationLevel IS NULL) " &
                    "AND T.TicketStatusID <> 3 AND T.TicketStatusID <> 7 AND T.TicketStatusID <> 9  AND TicketStatusID <> 11 AND TicketStatusID <> 14 " &
                    " AND TicketStatusID <> 15 AND TicketStatusID <> 16 AND TicketStatusID <> 19  " &
                    " AND (T.EscalationDate IS NULL OR ((SYSDATE-T.EscalationDate)*1440) > " & esc_DesiredateInterval & ") " &
                    "AND (((SYSDATE-T.TicketDesireDate)*1440) > " & esc_DesiredateDiff & " ) "
                Else
                    ' The SQL Server branch applies the same conditions as the Oracle branch,
                    ' using getdate() for the OnHold check and DATEDIFF minutes for both time
                    ' gates.
                    strSQL = "SELECT DISTINCT T.ID, T.EscalationLevel FROM hm_Ticket T " &
                    "INNER JOIN hm_WF_Activity A ON A.TicketID = T.ID " &
                    " LEFT JOIN hm_TicketRequiredAction TRA ON TRA.TicketID = T.ID" &
                    " WHERE" &
                    " (T.OnHold <= getdate() OR T.OnHold IS NULL) AND (T.EscalationLevel < " & esc_Levels & " OR T.EscalationLevel IS NULL) " &
                    "AND T.TicketStatusID <> 3 AND T.TicketStatusID <> 7 AND T.TicketStatusID <> 9  AND TicketStatusID <> 11 AND TicketStatusID <> 14 " &
                    " AND TicketStatusID <> 15 AND TicketStatusID <> 16 AND TicketStatusID <> 19  " &
                    " AND (T.EscalationDate IS NULL OR ( DATEDIFF(mi,T.EscalationDate,GETDATE()) > " & esc_DesiredateInterval & ") ) " &
                        "AND ( DATEDIFF(mi,T.TicketDesireDate,GETDATE()) > " & esc_DesiredateDiff & " )"
                End If

                If esc_RequiredActionNoEscalation Then
                    strSQL = strSQL & " AND TRA.TicketID IS NULL "
                End If

                Dim clCmdEsc As New OleDb.OleDbCommand(strSQL, sqlConn)
                Dim dEscLevel As Double
                Dim dTicketID As Double

                Dim sqlRead As OleDb.OleDbDataReader = clCmdEsc.ExecuteReader

                If sqlRead.HasRows Then
                    While sqlRead.Read
                        dEscLevel = CheckNullNumber(sqlRead("EscalationLevel"))
                        dTicketID = CheckNullNumber(sqlRead("ID"))

                        lo = "[" & Now & "] " & vbTab & "(WFActivityEscalation):  Starte Escalation für Aktivität=" & dTicketID & ", EscLevel=" & dEscLevel & "-->" & dEscLevel + 1
                        WriteLog(lo)

                        If DB_TYPE = "oci8" Then
                            ' Makes the same level update as DesireDateEscalation, including
                            ' EscalationType 2, so these escalations are not told apart in
                            ' hm_Ticket or in the history row.
                            strSQL = "UPDATE hm_Ticket SET EscalationDate=SYSDATE, EscalationLevel=" & dEscLevel + 1 & ", EscalationType = 2 WHERE hm_Ticket.ID = " & dTicketID
                        Else
                            strSQL = "UPDATE hm_Ticket SET EscalationDate=getdate(), EscalationLevel=" & dEscLevel + 1 & ", EscalationType = 2 WHERE hm_Ticket.ID = " & dTicketID
                        End If

                        Dim clCmdUpdate As New OleDb.OleDbCommand(strSQL, sqlConn)
                        clCmdUpdate.ExecuteNonQuery()
                        clCmdUpdate.Dispose()

                        If DB_TYPE = "oci8" Then
                            strSQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & dEscLevel + 1 & ", SYSDATE, 2, " & dTicketID & ")"
                        Else
                            strSQL = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & dEscLevel + 1 & ", getdate(), 2, " & dTicketID & ")"
                        End If

                        Dim clCmdHistory As New OleDb.OleDbCommand(strSQL, sqlConn)
                        clCmdHistory.ExecuteNonQuery()
                        clCmdHistory.Dispose()

                        ' The ticket ID is passed with a priority of 0; when esc_ActivityMailing
                        ' is off, the level still rises but no mail is sent.
                        If esc_ActivityMailing And bAllowEscalation Then
                            sendEmailForActivity(dTicketID, 0)
                        End If
                    End While
                End If
                sqlRead.Close()
                CloseSQLConnection()
            Else
                lo = "[" & Now & "] " & vbTab & "(ERROR,WFActivityEscalation): Die Verbindung mit der Datenbank konnte nicht hergestellt werden!"
                WriteLog(lo)
            End If


        Catch ex As Exception
            lo = "[" & Now & "] " & vbTab & "(ERROR,WFActivityEscalation): " & Err.Number & ", " & Err.Description
            WriteLog(lo)
            CloseSQLConnection()
        End Try
    End Sub

End Module
