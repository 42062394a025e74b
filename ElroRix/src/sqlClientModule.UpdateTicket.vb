' Imports an email's content into an existing help-desk ticket and keeps the Message-ID
' bookkeeping for the mail import. updateHMTicket loads the stored ticket and may redirect to a
' referenced parent ticket. It then writes the mail as a history event, updates the ticket row,
' records recipients and attachments, and sends notifications while temporarily switching the
' module-wide SMTP sender. StoreMsgIDInDB, GetMsgIDFromDB and CheckIsErrorMessageInDB write and
' read hm_TicketFromEmail rows keyed by Message-ID, so a mail can be recognised as already
' imported or as previously failed. checkAutoReply classifies a message as automatic by its
' headers, subject and body, and all database calls share the module's sqlConn and branch on
' DB_TYPE for Oracle versus SQL Server syntax.
Imports System.Data.SqlClient
Imports System.IO
Imports ElroRix.mailClientModule
Imports ElroRix.globalFunctions
Imports ElroRix.assignModul
Imports System.Text.RegularExpressions
Imports ElroRix.helpFunctions
Imports Limilabs.Mail.Headers

Partial Module sqlClientModule

    '***************************************************************************************************
    '* Die Funktion bearbeitet ein bestehendes Ticket mit dem Inhalt einer Mail
    '* Return:
    '*      True / False
    Function updateHMTicket(ByVal newTicket As newTicketClass) As Boolean
        Dim strSQL As String = ""
        Dim bolResult As Boolean
        Dim Attachments(300, 2) As String
        Dim bolResult2 As Boolean
        Dim newEventID As Integer
        Dim lngTN As Integer
        Dim ii As Integer
        Dim Expense As Double
        Dim lngCreateUser As Integer
        ' intImportStatusOK is the status handed to the history insert: 2 by default, switched to
        ' 13 when the sender is not a supporter.
        Dim intImportStatusOK As Integer = 2
        ' newTicketStatus goes both into the UPDATE of hm_Ticket and into the MessageTypeID of the
        ' history message, so both always carry the same value.
        Dim newTicketStatus As Integer = DEF_UPDATE_STATUS_ID
        Dim ContactDataArray() As String
        Dim ContactDataStr As String
        Dim ContactName As String
        Dim ContactMail As String
        Dim AutoNoteMessage As String = ""
        Dim contactMailActive As Integer = 0

        ' Expense stays 0 in this function, so "Expense = Expense + 0" in the UPDATE leaves the
        ' stored effort unchanged.
        Expense = 0

        Const __FUNCTION_NAME__ As String = "updateHMTicket"

        ' The module-wide SMTP_FROM and SMTP_FROM_NAME are saved here because the notification
        ' step overwrites them with the mandant's sender; both exits of that step restore these
        ' copies.
        Dim OldSenderMail As String = SMTP_FROM
        Dim OldSenderMailName As String = SMTP_FROM_NAME

        ' The result is preset to False so every early exit and every failure path reports failure
        ' unless the success branch later sets True.
        UpdateHMTicket = False

        Dim tmp_alleFelder As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ' contactNotFound is not declared here; resetting it at the start keeps an earlier mail's
        ' value from triggering the admin mail later in this call.
        contactNotFound = False

        Try
            '1. prüfe Ticketexistenz in der HM-DB
            lngTN = newTicket.ticketID

            ' All ticket columns come back as strings in one dictionary; an empty TicketDescr is
            ' taken below as meaning the ticket does not exist.
            tmp_alleFelder = GetInfo2TicketID(lngTN)

            ' When child tickets may not be edited and the ticket references another one, the mail
            ' is applied to the referenced ticket instead. Example: a mail for ticket 120 with
            ' TicketReferenzID 87 calls this function again with ticketID 87 and a body prefixed
            ' by a link to ticket 120; lngTN still holds 120 for that link. The recursive call's
            ' result becomes this call's result.
            If M2T_EDITABLE_CHILDTICKETS = False AndAlso tmp_alleFelder.ContainsKey("TicketReferenzID") AndAlso CDbl(tmp_alleFelder("TicketReferenzID")) > 0 Then
                With newTicket
                    .ticketID = tmp_alleFelder("TicketReferenzID")
                    .ticketLongText = "<span class='RefTicketEdit'>Das referenzierte Ticket <a href='index.php?module=ticket&event=show&id=" & lngTN.ToString() & "'> " & tmp_alleFelder("TicketDescr") & " (#" & lngTN.ToString() & ")</a> sollte per Mail mit folgenden Inhalt bearbeitet werden:</span> <br/>" & newTicket.ticketLongText
                    UpdateHMTicket = UpdateHMTicket(newTicket)
                End With
                ' Leaving here means the child ticket itself gets no history entry, status change
                ' or notification.
                Exit Function

            End If

            ' Stored subject, dates and status overwrite whatever the mail parser put into
            ' newTicket, so later steps and notifications see the ticket's own values.
            If tmp_alleFelder("TicketDescr") <> "" Then
                newTicket.ticketShortText = tmp_alleFelder("TicketDescr")
                newTicket.ticketDesireDate = tmp_alleFelder("TicketDesireDate")
                newTicket.ticketCreateDate = tmp_alleFelder("CreateDate")
                newTicket.ticketStatus = tmp_alleFelder("TicketStatusID")
                newTicket.ticketStatusText = tmp_alleFelder("TicketStatusDescr")

                'ermittle UserID und Name vom Supporter, der das Ticket bearbeitet hat:

                lngCreateUser = GetUserID(newTicket.ticketContactEmail, newTicket.ticketContactName)
                ' GetUserID was given the mail sender's address and name, which are still in the
                ' contact fields at this point; further down those fields are replaced with the
                ' stored contact, so this lookup has to stay before that.
                newTicket.ticketCreateUserID = lngCreateUser
                newTicket.ticketCreateUserName = GetName4SupporterID(lngCreateUser)
                ' A result of 0 means no internal user matched the sender; the update still goes
                ' ahead and writes UpdateUserID 0.
                If lngCreateUser = 0 Then
                    WriteLog(" INFO - UserID für den Absender [" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">] konnte nicht ermittelt werden! (=0).")
                Else
                    WriteLog(" INFO - Absender [" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">] wurde intern mit UserID=[" & lngCreateUser.ToString & "] verknüpft.")
                End If

                intImportStatusOK = 2

                ' The status is compared as the string "3"; the log treats this case as a closed
                ' ticket, which is reopened with REOPENED_STATUS_ID and gets an automatic history
                ' note.
                If (newTicket.ticketStatus = "3") Then
                    newTicketStatus = REOPENED_STATUS_ID 'TicketStatusID = 6 (OPEN AGAIN) 
                    newTicket.ticketStatusText = "WIEDER OFFEN"

                    WriteLog(" INFO - Das Ticket war inzwischen geschlossen und wird wieder geöffnet!")
                    AutoNoteMessage = "Das Ticket wurde wieder geöffnet"
                Else
                    ' CDbl throws on a non-numeric stored status, which ends in the outer Catch.
                    ' Status 8 still goes through the supporter/non-supporter choice below but
                    ' also queues a note saying the deferral was removed.
                    If CDbl(newTicket.ticketStatus) = 8 Then
                        AutoNoteMessage = "Das Ticket wurde per Email bearbeitet. Die Zurückstellung wurde entfernt."
                    End If
                    'wenn Absender in hm_Supporters => Status <AKTIV>
                    'wenn Absender nicht in hm_Supporters => Status <RESPONSE>
                    If isSupporter(lngCreateUser) Then
                        ' A supporter's mail sets DEF_UPDATE_STATUS_ID; the UPDATE below clears
                        ' OnHold and the escalation fields on every path, not only this one.
                        newTicketStatus = DEF_UPDATE_STATUS_ID 'Active => setzt Supporter als Bollwerk und beendet Zurückstellung
                        newTicket.ticketStatusText = "AKTIV"
                        WriteLog(" INFO - Absender [" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">] wurde intern mit UserID=[" & lngCreateUser.ToString & "] verknüpft und als Supporter identifiziert.")
                    Else

                        WriteLog(" INFO - Absender [" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">] wurde intern mit UserID=[" & lngCreateUser.ToString & "] ist kein Supporter => Ticketstatus RESPONSE.")

                        ' For a non-supporter all three status values are set to 13, so the ticket
                        ' row, the history event and the history message agree on the RESPONSE
                        ' state.
                        newTicket.ticketStatusText = "RESPONSE"
                        newTicket.ticketStatus = 13
                        newTicketStatus = 13
                        intImportStatusOK = 13
                    End If

                End If

                'Hier können wir die Informationen holen:

                newTicket.ticketContactID = tmp_alleFelder("ContactID")
                ' From here on the contact fields hold the ticket's stored contact, not the mail
                ' sender; the sender's own address is used below only through
                ' ticketRealContactEmail and ticketRealContactName.
                newTicket.ticketContactEmail = tmp_alleFelder("ContactEmail")
                newTicket.ticketContactName = tmp_alleFelder("ContactName")
                'Die notwendigen Daten sind vorhanden und wir legen als nächstes den Beitrag als HistoryEvent an:
                WriteLog(" INFO - Starte INSERT in hm_TicketEvent für TicketID=[" & CStr(lngTN) & "] ...")
                ' The mail text is stored first as a history event; only if that insert succeeds
                ' is the ticket row updated, so a failed insert leaves hm_Ticket untouched.
                bolResult = InsertTicketIntoHistoryTbl(lngTN, newTicket.ticketLongText, False, newTicket.ticketCreateUserID, newTicket.ticketCategory1ID, newTicket.ticketCategory2ID, newTicket.ticketIFrameID, intImportStatusOK, newTicket.MailSubject)
                If bolResult Then
                    'Insert History OK
                    If DB_TYPE = "oci8" Then
                        ' Both variants differ only in the current-date function: SYSDATE for
                        ' Oracle (DB_TYPE "oci8") and getdate() otherwise. Values are concatenated
                        ' into the statement text, so the status and user ID have to be numeric.
                        strSQL = "UPDATE hm_Ticket SET Expense = Expense + " & Expense & ", TicketStatusID = " & newTicketStatus & ", UpdateDate = SYSDATE, UpdateUserID = " & newTicket.ticketCreateUserID.ToString & ", EscalationLevel = NULL, OnHold = NULL,EscalationDate = NULL WHERE ID = " & lngTN.ToString
                    Else
                        strSQL = "UPDATE hm_Ticket SET Expense = Expense + " & Expense & ", TicketStatusID = " & newTicketStatus & ", UpdateDate = getdate(), UpdateUserID = " & newTicket.ticketCreateUserID.ToString & ", EscalationLevel = NULL, OnHold = NULL, EscalationDate = NULL WHERE ID = " & lngTN.ToString
                    End If
                    WriteLog(" INFO - Starte UPDATE vom hm_Ticket ...")
                    ' bolResult2 stays False when this branch is skipped, so a failed history
                    ' insert also ends in the failure branch further down.
                    bolResult2 = ExecuteSQLCMD(strSQL)
                Else
                    ' This flag is set together with a False result on each database failure path
                    ' of this function.
                    keepMailsBecauseOfServerError = True
                    WriteLog("Fehler in <" & __FUNCTION_NAME__ & ">: Es konnte kein INSERT in hm_TicketEvent ausgeführt werden!")
                    UpdateHMTicket = False
                End If

                ' Everything below runs only after both the history insert and the ticket UPDATE
                ' succeeded; recipients, attachments and mail each have their own Try, so their
                ' failure neither undoes the import nor changes the result.
                If bolResult2 Then
                    newTicket.ticketImportStatus = IMPORT_STATUS_OK
                    ' Create new History Message
                    '-------------------------------
                    Dim newMessage As MessageClass = New MessageClass
                    ' The message text follows DEFAULT_LANG; any value other than "en" gives
                    ' German.
                    If DEFAULT_LANG = "en" Then
                        newMessage.Message = "Ticket (#" & lngTN & ") was edited by mail"
                    Else
                        newMessage.Message = "Ticket (#" & lngTN & ") wurde per Mail bearbeitet"
                    End If
                    newMessage.MessageTypeID = newTicketStatus
                    newMessage.forTicket(newTicket, False)
                    newMessage.save()
                    ' Create new History for Ticket Event
                    '-------------------------------
                    ' speichere Sendeevents
                    Try
                        ' neue EreignisID zum eintragen der empfänger aus hm_TicketEvent holen

                        newEventID = GetLastTicketEventID(lngTN)

                        ' newEventID is read as the latest event of this ticket, which relies on
                        ' the history insert above being the most recent one. Recipient arrays are
                        ' two-dimensional: column 0 holds the address and column 1 the display
                        ' name, matching the name-then-address order AddRecipients gets for the
                        ' sender below. Rows with an empty address are skipped.
                        For ii = newTicket.CCsArray.GetLowerBound(0) To newTicket.CCsArray.GetUpperBound(0)
                            If newTicket.CCsArray(ii, 0) <> "" Then
                                AddRecipients(newEventID, "CC", newTicket.CCsArray(ii, 1), newTicket.CCsArray(ii, 0))
                            End If

                        Next

                        For ii = newTicket.RecipientsArray.GetLowerBound(0) To newTicket.RecipientsArray.GetUpperBound(0)
                            If newTicket.RecipientsArray(ii, 0) <> "" Then
                                AddRecipients(newEventID, "To", newTicket.RecipientsArray(ii, 1), newTicket.RecipientsArray(ii, 0))
                            End If
                        Next

                        ' Absender speichern
                        AddRecipients(newEventID, "From", newTicket.ticketRealContactName, newTicket.ticketRealContactEmail)

                    Catch _err As Exception
                        WriteLog("Fehler in <" & __FUNCTION_NAME__ & "><AddRecipients>: " & _err.Message)
                    End Try
                    ' Create new attachments
                    '-------------------------------
                    Try
                        ' Attachments arrive as one string; an empty string means the mail had
                        ' none. A failure here is only logged and does not affect the return
                        ' value.
                        If newTicket.ticketAttachments <> "" Then

                            bolResult2 = AddAttachments(lngTN, newTicket.ticketAttachments, newTicket.ticketCreateUserID, newTicket.ticketCreateUserName, False, "")
                            If bolResult2 Then
                                WriteLog(" INFO - Attachments zum Ticket mit ID=[" & CStr(lngTN) & "] wurden erfolgreich angelegt.")
                            Else
                                WriteLog(" FEHLER - Attachments zum Ticket mit ID=[" & CStr(lngTN) & "] konnten nicht angelegt werden.")
                            End If
                        End If
                    Catch _err As Exception
                        WriteLog("Fehler in <" & __FUNCTION_NAME__ & "><AddAttachments>: " & _err.Message)
                    End Try
                    ' Send Notification
                    '-------------------------------
                    '-------------------------------------
                    Try
                        If SMTP_ACTIVE = True Then

                            ' Ticket data is reloaded right before the sender address is taken
                            ' from newTicket.MandantenSendFromAdress.
                            newTicket.loadTicketData()

                            '-------------------------------------------------------
                            'use sender address of the mandant

                            setSenderAdressForMandant(newTicket.MandantenSendFromAdress)

                            '-------------------------------------------------------


                            'informieren des Admin über einen unbekannten Kontakt

                            If contactNotFound = True Then
                                ' The admin mail goes out only when contactNotFound became True
                                ' during this call; on success the sending is recorded for the new
                                ' event under FAILED_SMTP_TO and the current sender name.
                                bolResult2 = mailClientModule.SendEmail2Admin(newTicket.ticketContactName, newTicket.ticketContactEmail, False, newTicket.ticketContactLang)
                                If bolResult2 Then
                                    StoreSendingMailForEvent(newEventID, FAILED_SMTP_TO, SMTP_FROM_NAME, "Admin")
                                    WriteLog(" INFO - HM-Admin wurde erfolgreich über einen neuen(unbekannten) Kontakt informiert.")
                                Else
                                    WriteLog(" FEHLER - Das Versenden des Email an HM-Admin schlug fehl!")
                                End If
                            End If

                            ' Name and address are saved because the contact block below swaps in
                            ' the values read from the database for SendEmail2Contact and swaps
                            ' them back afterwards.
                            ContactName = newTicket.ticketContactName 'save original value
                            ContactMail = newTicket.ticketContactEmail 'save original value

                            ' GetInfo2ContactID is called with the ticket ID and returns one
                            ' semicolon-separated string. Example: "A;B;de;1" sets name A, address
                            ' B, language de and, through the fourth field, enables contact mail.
                            ContactDataStr = GetInfo2ContactID(lngTN)

                            If ContactDataStr <> "" Then
                                'ContactDataStr = Name + ";" + Email + ";" + Lang + ";" + EditMessageAutoSend

                                ContactDataArray = ContactDataStr.Split(";"c)

                                newTicket.ticketContactName = ContactDataArray(0) 'Feldfolge entsprechend oben
                                newTicket.ticketContactEmail = ContactDataArray(1)
                                newTicket.ticketContactLang = ContactDataArray(2)

                                contactMailActive = 0
                                ' The contact is notified only when the fourth field is 1. A
                                ' missing field causes an exception that skips all notifications.
                                If ContactDataArray(3) = 1 Then
                                    contactMailActive = 1
                                End If

                            Else
                                WriteLog(" FEHLER - Es konnten keine Infos(Name+Email) zum Kontakt zum Ticket mit ID=[" & CStr(lngTN) & "] ermittelt werden!")
                                WriteLog(" FEHLER - Es wird kein Kontakt per Email informiert!")
                                contactMailActive = 0
                            End If
                            '----------------------------------------------
                            'Nachricht an den Kontakt senden:
                            If ContactDataStr <> "" And MAIL_CONTACT_ACTIVE And MAIL_CONTACT_EDIT_ACTIVE Then
                                ' An internal-note default and a sender who is the contact each
                                ' veto the contact mail, even when the contact's own setting
                                ' allows it.
                                If DEFAULTINTERN Then
                                    WriteLog(" INFO - Die Bearbeitung wurde als Interne Notiz angelegt, der Kontakt wird nicht informiert.")
                                    contactMailActive = 0
                                End If

                                If newTicket.ticketRealContactEmail = newTicket.ticketContactEmail Then
                                    WriteLog(" INFO - Die Mailadresse des Absenders entspricht der des Kontakts: Keine Benachrichtigung an Kontakt extra versenden.")
                                    contactMailActive = 0
                                End If

                                If contactMailActive = 1 Then
                                    WriteLog(" INFO - Als Kontakt wird benachrichtigt:[" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">]")
                                    ' SendEmail2Contact works on newTicket, so it sees the contact
                                    ' name, address and language just read from the database.
                                    If SendEmail2Contact(newTicket, False, False) = True Then
                                        WriteLog(" INFO - Kontakt wurde erfolgreich per Email benachrichtigt.")
                                    Else
                                        WriteLog(" ERROR - Das Versenden von Email an Kontakt schlug fehl!")
                                    End If
                                Else
                                    WriteLog(" INFO - Mailversand an Kontakt in Kontakteinstellung deaktiviert: Es wird kein Kontakt per Email informiert!")
                                End If

                                newTicket.ticketContactName = ContactName 'original value recover
                                newTicket.ticketContactEmail = ContactMail 'original value recover
                            Else
                                WriteLog(" INFO - <MAILCONTACT=0> und/oder <MAILCONTACTOPEN=0>: Es wird kein Kontakt per Email informiert!")
                            End If
                        End If

                        'Mail zum Supporter versenden:

                        If SMTP_ACTIVE And MAIL_SUPPORT_ACTIVE Then
                            'ticket bearbeiten ist immer ein existierendes Ticket
                            bolResult2 = sendEmailForExistTicket(lngTN, newTicket)

                            If bolResult2 Then
                                WriteLog(" INFO - Emailversand erfolgreich abgeschlossen.")
                            Else
                                WriteLog(" INFO - Das Versenden von Email(s) schlug fehl!")
                            End If

                        ElseIf MAILSUPPORTEDITACTIVE = 1 Then
                            ' This branch runs when SMTP_ACTIVE or MAIL_SUPPORT_ACTIVE is off;
                            ' MAILSUPPORTEDITACTIVE = 1 then still sends through
                            ' sendMailToSupporter.
                            bolResult2 = sendMailToSupporter(newTicket, False)
                            If bolResult2 Then
                                WriteLog(" INFO - Emailversand erfolgreich abgeschlossen.")
                            Else
                                WriteLog(" INFO - Das Versenden von Email(s) schlug fehl!")
                            End If
                        Else
                            WriteLog(" INFO - <MAILSUPPORT=0>: Es wird kein Supporter per Email informiert!")
                        End If

                        ' set original system sender 
                        SMTP_FROM = OldSenderMail
                        ' The original sender is restored both here and in the Catch, so a failure
                        ' while mailing does not leave the mandant's address as sender for later
                        ' mails.
                        SMTP_FROM_NAME = OldSenderMailName

                    Catch _err As Exception
                        WriteLog("Fehler in <" & __FUNCTION_NAME__ & "><SendEmail>: " & _err.Message)
                        SMTP_FROM = OldSenderMail
                        SMTP_FROM_NAME = OldSenderMailName

                    End Try

                    '-------------------------------------

                    UpdateHMTicket = True 'Wir sind also fast fertig ...
                    ' True is returned once the ticket row is updated, regardless of whether
                    ' recipients, attachments or notifications succeeded.
                    WriteLog(" INFO - Das Ticket mit ID=[" & CStr(lngTN) & "] wurde erfolgreich bearbeitet.")

                    'Wenn ein AutoNoteMessage <> "" dann wird diese in  die History gestellt:
                    If AutoNoteMessage <> "" Then
                        ' The automatic note (reopened, or deferral removed) is written as a
                        ' second history event with status 5 and no subject; its insert result
                        ' does not affect the return value.
                        bolResult = InsertTicketIntoHistoryTbl(lngTN, AutoNoteMessage, False, newTicket.ticketCreateUserID, newTicket.ticketCategory1ID, newTicket.ticketCategory2ID, "", 5, "")
                        AutoNoteMessage = ""
                    End If
                Else
                    WriteLog("Fehler in <" & __FUNCTION_NAME__ & ">: Das Bearbeiten vom Ticket schlug fehl!")
                    keepMailsBecauseOfServerError = True
                    UpdateHMTicket = False
                End If

            Else
                WriteLog("Achtung: Das Bearbeiten vom Ticket mit ID=[" & CStr(lngTN) & "] ist nicht möglich, weil ID in der HM-DB nicht vorhanden ist.")
                UpdateHMTicket = False
            End If


        Catch ex As Exception
            ' Any exception, including one from the lookups above, yields False, sets the
            ' server-error flag and closes the shared sqlConn when it exists.
            UpdateHMTicket = False
            WriteLog("Fehler in <" & __FUNCTION_NAME__ & ">: " & ex.Message)
            keepMailsBecauseOfServerError = True

            If Not IsNothing(sqlConn) Then
                Try
                    CloseSQLConnection()
                Catch __err As Exception
                    WriteLog("Fehler in <" & __FUNCTION_NAME__ & "><SQLCloseConnection>: " & __err.Message)
                End Try
            End If
        End Try

    End Function

    '*****************************************************************************************
    '* Die Funktion speichert den Wert der Message-ID des Email in die HM-DB - über diesen Weg 
    '* kann redundanter re-import eines Beitrags verhindert werden, falls die Mailsammeldatei 
    '* nicht gelöscht werden kann (Grund z.B. fehlende Zugriffsrechte...)
    '* 
    '* Parameter:
    '*      - MsgID: Message-ID aus dem Mailheader
    '*      - newTicket:  die werte vom neuen/updateten ticket, also die form-werte
    '* 
    '* Return:
    '*      True / False
    Function StoreMsgIDInDB(ByVal MsgID As String, ByVal newTicket As newTicketClass) As Boolean
        ' Writes one hm_TicketFromEmail row linking the Message-ID to newTicket.ticketID, its
        ' creating user and its import status. errCode ends as -1 on success and 0 on failure;
        ' converted to the Boolean return type, -1 becomes True and 0 becomes False.
        Dim tmp_currentDate As String
        Dim errCode As Integer = 0
        Dim strSQL As String
        Dim err_msg As String
        Dim tmp_germanyDate As String


        ' Now is turned into a string and passed to getGermanyTime; only the SQL Server branch
        ' uses the result.
        tmp_currentDate = Now
        tmp_germanyDate = getGermanyTime(tmp_currentDate)

        strSQL = ""

        Try
            If DB_TYPE = "oci8" Then

                ' Oracle takes the database's SYSDATE as creation date, so the computed local time
                ' is not used here.
                strSQL = "INSERT INTO hm_TicketFromEmail (TicketID, MessageID, ImportStatus, CreateDate, CreateUserID) VALUES ( " & newTicket.ticketID.ToString & ", ?, ?, SYSDATE, " & newTicket.ticketCreateUserID.ToString & ")"
            Else
                ' CONVERT style 104 parses a dd.mm.yyyy date, so getGermanyTime has to return text
                ' in that format for this insert to succeed.
                strSQL = "INSERT INTO hm_TicketFromEmail (TicketID, MessageID, ImportStatus, CreateDate, CreateUserID) VALUES ( " & newTicket.ticketID.ToString & ", ?, ?, Convert (datetime,  '" & tmp_germanyDate & "', 104), " & newTicket.ticketCreateUserID.ToString & ")"
            End If

            ' OleDb binds positional ? markers: the first added parameter fills MessageID and the
            ' second ImportStatus. The names given to AddWithValue are not used for matching, so
            ' the order of these calls has to match the order in the SQL.
            Dim sqlCmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            ' Nothing is replaced by an empty string before binding, both here and for the import
            ' status.
            sqlCmd.Parameters.AddWithValue("@MessageID", If(MsgID, ""))
            sqlCmd.Parameters.AddWithValue("@ImportStatus", If(newTicket.ticketImportStatus, ""))

            sqlCmd.ExecuteNonQuery()

            ' Reached only when ExecuteNonQuery did not throw.
            errCode = -1

            sqlCmd.Dispose()

        Catch ex As Exception
            err_msg = ex.Message
            WriteLog("Fehler in <StoreMsgIDInDB>: " & err_msg)
        End Try

        Return errCode
    End Function

    '*****************************************************************************************
    '* Die Funktion gibt die TicketID wieder falls bereits ein Eintrag mit dieser MsgID und
    '* mit dem Import-Status OK existiert (wenn ja wurde es bereits importiert,
    '* und soll nicht 2 Mal als Ticket importiert werden)
    '* Parameter:
    '*      - MsgID: die Message-ID
    '* Return:
    '*      - Integer (TicketID, 0 wenn nicht vorhanden, -1 bei Fehler) 
    Function GetMsgIDFromDB(ByVal MsgID As String) As Integer
        ' Result convention: the highest TicketID with an 'OK' row for this Message-ID, 0 when
        ' none exists, -1 when the query fails.
        Dim result As Integer = 0
        Dim rc As OleDb.OleDbDataReader
        Dim cmd_rc As New OleDb.OleDbCommand
        Dim err_msg As String
        Dim strSQL As String

        Const str_FUNCTION_NAME As String = "GetMsgIDFromDB"

        Try
            ' MAX always returns one row; with no matching row its value is NULL, which leaves
            ' result at 0.
            strSQL = "SELECT MAX(TicketID) as tck_id FROM hm_TicketFromEmail WHERE ImportStatus = 'OK' AND MessageID = ?"

            cmd_rc = New OleDb.OleDbCommand(strSQL, sqlConn)
            cmd_rc.Parameters.AddWithValue("@MessageID", If(MsgID, ""))

            rc = cmd_rc.ExecuteReader(CommandBehavior.SingleRow)

            ' Read is called once because the aggregate always yields exactly one row.
            rc.Read()
            If Not IsDBNull(rc("tck_id")) Then
                ' Example: two 'OK' rows for the same Message-ID with TicketIDs 41 and 57 give 57.
                result = rc("tck_id")
            End If

            rc.Close()
            cmd_rc.Dispose()

        Catch ex As Exception
            err_msg = ex.Message
            WriteLog("Fehler in <" & str_FUNCTION_NAME & ">: " & err_msg)


            ' -1 lets callers tell a failed lookup apart from a Message-ID that was never
            ' imported.
            result = -1
        End Try

        Return result


    End Function

    '*****************************************************************************************
    '* Die Funktion prüft ob die Msg ID bereits mit dem Import-Status FEHLER
    '* in der HM-DB vorhanden ist
    Function CheckIsErrorMessageInDB(ByVal MsgID As String) As Integer
        ' Returns the number of 'FEHLER' rows for the Message-ID; 0 means none. A failing query
        ' also returns 0, so an error reads the same as no earlier failure.
        Dim result As Integer = 0
        Dim rc As OleDb.OleDbDataReader
        Dim cmd_rc As New OleDb.OleDbCommand
        Dim err_msg As String
        Dim strSQL As String

        Const str_FUNCTION_NAME As String = "GetMsgIDFromDB"

        Try
            ' COUNT(*) yields one row even with no match, so the reader always has a value to
            ' read.
            strSQL = "SELECT COUNT(*) as exist FROM hm_TicketFromEmail WHERE ImportStatus = 'FEHLER' AND MessageID = ?"

            cmd_rc = New OleDb.OleDbCommand(strSQL, sqlConn)
            cmd_rc.Parameters.AddWithValue("@MessageID", If(MsgID, ""))

            rc = cmd_rc.ExecuteReader(CommandBehavior.SingleRow)

            rc.Read()
            If Not IsDBNull(rc("exist")) Then
                result = rc("exist")
            End If

            rc.Close()
            cmd_rc.Dispose()

        Catch ex As Exception
            err_msg = ex.Message
            WriteLog("Fehler in <" & str_FUNCTION_NAME & ">: " & err_msg)

            result = 0
        End Try

        Return result


    End Function

    '*****************************************************************************************
    '* Die Funktion überprüft, ob es sich um eine automatisch generierte Antwort handelt,
    '* entweder durch Absender oder durch ein Subject Filter
    Function checkAutoReply(ByVal msg As Limilabs.Mail.IMail) As Boolean

        ' Each check below is skipped once an earlier one has flagged the mail, except the three
        ' header checks, which all run inside the CHECKAUTOREPLYS block. Only that block depends
        ' on CHECKAUTOREPLYS; subject filters depend on M2T_SUBJECTFILTER, the body check on
        ' M2T_CHECKMAILBODY, and the 'Abwesend:' and Return-Path checks always run.
        Dim tmp_MailHeaderValue As String
        Dim tmp_subjectfilters(30) As String
        ' The flag is set to CInt(True), which is -1. That matters for the Not tests below: Not is
        ' bitwise on Integers, so Not 0 = -1 (True) and Not -1 = 0 (False).
        Dim tmp_isAutoReply As Integer = 0

        If DEBUG_MODE Then
            WriteLog(" DEBUG - Prüfung nach AutoReply...", True)
        End If

        Try

            If CHECKAUTOREPLYS Then
                If DEBUG_MODE Then
                    WriteLog(" DEBUG - ... Prüfung Header...", True)
                End If

                'check ob Mailheader 'Auto-Submitted' oder 'auto-submitted' enthält

                If msg.Document.Root.Headers("Auto-Submitted") <> Nothing Then
                    ' Any value other than empty or "no" counts, e.g. "auto-replied"; "No" is
                    ' excluded as well because of ToLower.
                    tmp_MailHeaderValue = msg.Document.Root.Headers("Auto-Submitted")
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG - <checkAutoReply>  Mail-Header: 'Auto-Submitted' => '" & tmp_MailHeaderValue & "' ", True)
                    End If
                    If "" <> tmp_MailHeaderValue And "no" <> tmp_MailHeaderValue.ToLower Then
                        WriteLog("checkAutoReply - Die Mail wurde als automatische Antwort erkannt: Mail-Header: 'Auto-Submitted' => '" & tmp_MailHeaderValue & "' ")
                        tmp_isAutoReply = CInt(True)
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG - ...isAutoReply = true... ", True)
                        End If
                    End If
                End If
                ' The lowercase header name is checked separately with the same rule; a match on
                ' either spelling sets the flag.
                If msg.Document.Root.Headers("auto-submitted") <> Nothing Then
                    tmp_MailHeaderValue = msg.Document.Root.Headers("auto-submitted")
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG - <checkAutoReply>  Mail-Header: 'auto-submitted' => '" & tmp_MailHeaderValue & "' ", True)
                    End If
                    If "" <> tmp_MailHeaderValue And "no" <> tmp_MailHeaderValue.ToLower Then
                        WriteLog("checkAutoReply - Die Mail wurde als automatische Antwort erkannt: Mail-Header: 'auto-submitted' => '" & tmp_MailHeaderValue & "' ")
                        tmp_isAutoReply = CInt(True)
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG - ...isAutoReply = true... ", True)
                        End If
                    End If
                End If

                'check ob Mailheader 'Action:' enthält  und Status -> fehlgeschlagene Zustellung
                If msg.Document.Root.Headers("Action") <> Nothing Then
                    ' Action "failed" (any case) together with any non-empty Status header marks
                    ' the mail as automatic; the Action value is logged even when it is not
                    ' "failed".
                    tmp_MailHeaderValue = msg.Document.Root.Headers("Action")
                    WriteLog("checkAutoReply - Im Mailheader wurde der Vermerk Action gefunden. Wert: [" & tmp_MailHeaderValue & "] ")
                    If tmp_MailHeaderValue.ToLower = "failed" Then
                        If msg.Document.Root.Headers("Status") <> Nothing Then
                            tmp_MailHeaderValue = msg.Document.Root.Headers("Status")
                            If tmp_MailHeaderValue <> "" Then
                                WriteLog("checkAutoReply - Die Mail wurde als automatische Antwort erkannt: Mail-Header: 'Status' => '" & tmp_MailHeaderValue & "' ")
                                tmp_isAutoReply = CInt(True)
                                If DEBUG_MODE Then
                                    WriteLog(" DEBUG - ...isAutoReply = true... ", True)
                                End If
                            End If
                        End If
                    End If
                End If


            End If

            'checkAutoReply für Subject Filter

            If M2T_SUBJECTFILTER Then
                If Not tmp_isAutoReply Then
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG - ...Prüfe Betreff... ", True)
                    End If
                    ' Empty entries are skipped in the loop; an array whose upper bound is 0, i.e.
                    ' with one element, skips the whole loop.
                    tmp_subjectfilters = getSubjectFilters()
                    If tmp_subjectfilters.GetUpperBound(0) > 0 Then
                        Dim tmp_subjval As String = ""
                        For tmp_sub = 0 To tmp_subjectfilters.GetUpperBound(0)
                            If tmp_subjectfilters(tmp_sub) <> "" Then
                                tmp_subjval = tmp_subjectfilters(tmp_sub)

                                ' The backslash is escaped first so the backslashes added by the
                                ' later replacements are not doubled. Example: the filter "(auto)"
                                ' becomes "\(auto\)" and then matches the literal text.
                                tmp_subjval = tmp_subjval.Replace("\", "\\")
                                tmp_subjval = tmp_subjval.Replace("$", "\$")
                                tmp_subjval = tmp_subjval.Replace("^", "\^")
                                tmp_subjval = tmp_subjval.Replace("{", "\{")
                                tmp_subjval = tmp_subjval.Replace("}", "\}")
                                tmp_subjval = tmp_subjval.Replace("]", "\]")
                                tmp_subjval = tmp_subjval.Replace("[", "\[")
                                tmp_subjval = tmp_subjval.Replace("(", "\(")
                                tmp_subjval = tmp_subjval.Replace("|", "\|")
                                tmp_subjval = tmp_subjval.Replace(")", "\)")
                                tmp_subjval = tmp_subjval.Replace("*", "\*")
                                tmp_subjval = tmp_subjval.Replace("+", "\+")
                                tmp_subjval = tmp_subjval.Replace("?", "\?")

                                If DEBUG_MODE Then
                                    WriteLog(" DEBUG- <checkAutoReply> prüfe nach Betrefffilter [" & tmp_subjectfilters(tmp_sub) & "] ([" & tmp_subjval & "])", True)
                                End If

                                ' Split yields more than one piece only if the pattern occurred in
                                ' the subject. Example: the filter "Out of Office" on the subject
                                ' "Re: Out of Office" splits into "Re: " and "", length 2. The
                                ' match is case-sensitive.
                                Dim subjectFilterRegex As Regex = New Regex(tmp_subjval)
                                Dim arr() As String = subjectFilterRegex.Split(msg.Subject)

                                If arr.Length > 1 Then
                                    If DEBUG_MODE Then
                                        WriteLog(" DEBUG - ...String [" & tmp_subjectfilters(tmp_sub) & "] im Betreff gefunden => isAutoReply = true... ", True)
                                    End If
                                    tmp_isAutoReply = CInt(True)
                                    WriteLog("checkAutoReply - Die Mail wurde als automatische Antwort erkannt: Betreff enthält String: '" & tmp_subjectfilters(tmp_sub) & "' ")
                                    ' The first matching filter ends the loop.
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            'checkAutoReply for Mail with body containing Action: and Status: 5.0.0
            If Not tmp_isAutoReply Then
                If M2T_CHECKMAILBODY = 1 Then
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG- Prüfe auf Status: [4|5.x.x] ... ", True)
                    End If
                    ' Matches e.g. "Action: failed", whitespace, then "Status: 5.1.1"; only codes
                    ' starting with 4 or 5 count, and the unescaped dots in the pattern match any
                    ' character.
                    If Regex.IsMatch(msg.Text, ("Action:[ \t\r\n]+(failed)[ \t\r\n]+Status:[ \t\r\n]+([4-5].[0-9].[0-9])")) Then
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG- [Action: failed] und Status: [4|5.x.x] wurde im Text gefunden.Die Mail wird als automatische Antwort erkannt.", True)
                        End If
                        tmp_isAutoReply = CInt(True)
                    Else
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG- [Action: failed] und Status: [4|5.x.x] wurde NICHT im Text gefunden... ", True)
                        End If
                    End If
                End If
            End If

            'check ob Betreff mit Abwesend: beginnt
            If Not tmp_isAutoReply Then
                If DEBUG_MODE Then
                    WriteLog(" DEBUG- Prüfe auf Betreff: 'Abwesend:' ... ", True)
                End If

                ' The pattern is anchored at the start and case-sensitive: "Abwesend: bis Montag"
                ' splits into "" and "" (length 2), while "AW: Abwesend: ..." does not match.
                Dim tmp_regex_Autoreply As Regex = New Regex("^Abwesend:.*")
                Dim tmp_regex_ARSplit() As String = tmp_regex_Autoreply.Split(msg.Subject)

                If tmp_regex_ARSplit.Length > 1 Then
                    tmp_isAutoReply = CInt(True)
                    WriteLog("checkAutoReply - Die Mail wurde als automatische Antwort erkannt: Betreff beginnt mit 'Abwesend:'")

                End If
            End If

            'check ob Mailheader RETURN-PATH:<MAILER-DAEMON@n.n.n.de> enthält

            If Not tmp_isAutoReply Then
                If DEBUG_MODE Then
                    WriteLog(" DEBUG- Prüfe auf Header Return-Path: 'MAILER-DAEMON'", True)
                End If
                If msg.Document.Root.Headers("Return-Path") <> Nothing Then
                    tmp_MailHeaderValue = msg.Document.Root.Headers("Return-Path")
                    WriteLog("checkAutoReply - Im Mailheader wurde der Vermerk Return-Path gefunden. Wert: [" & tmp_MailHeaderValue & "] ")
                    ' Only the exact value "<MAILER-DAEMON>" in any case counts; an address such
                    ' as "<MAILER-DAEMON@host>" does not match, though the header is logged either
                    ' way.
                    If tmp_MailHeaderValue.ToUpper = "<MAILER-DAEMON>" Then
                        WriteLog("checkAutoReply - Die Mail wurde als Meldung vom Maildaemon erkannt: Mail-Header: 'Return-Path' => '" & tmp_MailHeaderValue & "' ")
                        tmp_isAutoReply = CInt(True)
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG - ...isAutoReply = true... ", True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' An exception ends the checks early but the flag is returned as set so far, so a
            ' partial result can still be True.
            WriteLog("Fehler in <checkAutoReply>: " & ex.Message)
        End Try
        If DEBUG_MODE Then
            WriteLog(" DEBUG - ...Beende checkAutoReply Funktion.", True)
        End If

        ' CBool(-1) is True and CBool(0) is False.
        Return CBool(tmp_isAutoReply)

    End Function



    ''' <summary>
    ''' Builds an Oracle descriptor-style connection string: TCP to strHost on the fixed port 1521,
    ''' a dedicated server, and strListener used as SERVICE_NAME. Arguments are inserted as given,
    ''' without quoting. Example: host "db1" and listener "ORCL" give "(HOST=db1)(PORT=1521)" and
    ''' "(SERVICE_NAME=ORCL)".
    ''' </summary>
    Function BuildConnectionString(ByVal strUserName As String, ByVal strUserPassword As String, ByVal strListener As String, ByVal strHost As String) As String
        Return "Data Source=" & _
           "(DESCRIPTION=" & _
           "(ADDRESS_LIST=" & _
           "(ADDRESS=(PROTOCOL=TCP)(HOST=" & strHost & ")(PORT=1521))" & _
           ")(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=" & strListener & ")));" & _
           "User Id=" & strUserName & ";Password=" & strUserPassword & ";"
    End Function


End Module
