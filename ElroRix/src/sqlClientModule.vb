Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Identity.Client

Partial Module sqlClientModule

    Dim contactNotFound As Boolean

    Private _accessTokenKlartextGemeldet As Boolean

    ''' <summary>
    ''' Builds a ticket from an incoming mail in steps, each depending on the one before: it inserts
    ''' the hm_Ticket row, reads back the new ID, links the child rows, then writes the first
    ''' history event. Only when that event is stored does it add recipients, attachments, mails and
    ''' the location path. Returns True only if the history insert succeeded. It also sets the
    ''' MainModule flag keepMailsBecauseOfServerError on most failure paths. The passed newTicket is
    ''' changed in place: its text is escaped, encoded and shortened, and its IDs and contact data
    ''' are filled in.
    ''' </summary>
    Public Function createHMTicket(ByVal newTicket As newTicketClass) As Boolean
        Dim bok As Boolean
        bok = False
        contactNotFound = False
        Dim ContactID As Integer
        Dim userid As Integer
        Dim TicketID As Integer
        Dim lastEventID As Integer
        Dim sqlstr As String
        Dim sqlres As Boolean
        ' VB array bounds are inclusive, so this holds MAX_SUPPORTER_NUMBER + 1 rows of three
        ' columns (0..2). Row 0 is filled from the default supporter, or the whole array is copied
        ' from GetSupporterArray, before SendEmail2Supporter reads it.
        Dim SupporterArray(MAX_SUPPORTER_NUMBER, 2) As String
        Dim i As Integer
        Dim myUniqID As String
        ' setSenderAdressForMandant overwrites the global sender address and name. These copies
        ' are written back after the mail block, on both the normal path and the exception path,
        ' so later tickets start from the configured sender again.
        Dim SmtpFromEmailBuffer = MainModule.SMTP_FROM
        Dim SmtpFromNameBuffer = MainModule.SMTP_FROM_NAME
        Dim revSupporterInfoStr As String
        Dim revSupporter() As String
        Dim contactInfoStr As String
        Dim contactMailActive As Integer
        Try
            ' The contact ID is stored on the ticket before setLocationDataForContact, which takes
            ' the same ID. The location data it loads is used at the end by
            ' storePysicalPathToLocation.
            ContactID = GetContactID(newTicket.ticketContactEmail, newTicket.ticketContactName)
            newTicket.ticketContactID = ContactID

            ' Standort-Daten zum Ticket-Context
            '   damit steht u.a. pysicalPath2Loc parat
            newTicket.setLocationDataForContact(ContactID)

            ' The creating user is looked up from the same mail address and name as the contact.
            ' The same user ID is later written as both CreateUserID and UpdateUserID, and it is
            ' passed to GetLastID.
            userid = GetUserID(newTicket.ticketContactEmail, newTicket.ticketContactName)
            ' Written into the UniqID column of the new hm_Ticket row.
            myUniqID = GetUniqueID()

            ' Wenn kein Wunschtermin mit vorgegeben wurde...
            If MainModule.DesireDateIsSet = False Then
                ' With no requested date, a due time is derived from category 1 and the current
                ' time. It is then converted by getGermanyTime into the dd.mm.yyyy text that both
                ' INSERT variants parse: Oracle with 'DD.MM.YYYY HH24:MI:SS', SQL Server with
                ' Convert style 104.
                Dim desiredWorktime As String = getDesireWorktime(newTicket.ticketCategory1ID, 0, Now)
                newTicket.ticketDesireDate = helpFunctions.getGermanyTime(desiredWorktime)
            End If

            newTicket.ticketCreateUserID = userid
            ' Language and display name come from the user ID, not from the mail. The language is
            ' used later for the admin mail.
            newTicket.ticketContactLang = getUserLang(userid)
            newTicket.ticketCreateUserName = GetName4SupporterID(userid)

            ' escape '
            newTicket.ticketShortText = newTicket.ticketShortText.Replace("'", "''")
            ' Doubling single quotes lets both texts sit inside SQL string literals; for example,
            ' it's becomes it''s. This runs before AutoEncoding and before the length cut, so the
            ' cut below has to respect the doubled pairs.
            newTicket.MailSubject = newTicket.MailSubject.Replace("'", "''")

            ' Logged together with the line after AutoEncoding, so the effect of the encoding can
            ' be compared in debug mode.
            If MainModule.DEBUG_MODE Then helpFunctions.WriteLog(" DEBUG - <createHMTicket>: VOR AutoEncoding: [" & newTicket.ticketShortText & "]", True)

            newTicket.ticketShortText = helpFunctions.AutoEncoding(newTicket.ticketShortText)
            newTicket.MailSubject = helpFunctions.AutoEncoding(newTicket.MailSubject)

            If MainModule.DEBUG_MODE Then helpFunctions.WriteLog(" DEBUG - <createHMTicket>: NACH AutoEncoding: [" & newTicket.ticketShortText & "]", True)

            ' Shorttext auf 500 begrenzen
            If Not String.IsNullOrEmpty(newTicket.ticketShortText) Then
                ' The limit checked is 500, but the text is cut to 490 characters, leaving
                ' headroom below the 500 limit.
                If newTicket.ticketShortText.Length > 500 Then
                    newTicket.ticketShortText = newTicket.ticketShortText.Substring(0, 490)
                    ' The first part counts the trailing quotes left after the cut (490 minus the
                    ' length without them). An odd count means an escaped '' pair was split, so
                    ' one more character is dropped. Example: the text ends in x'' followed by
                    ' another '', and the cut leaves x'''. That is 3 trailing quotes, an odd
                    ' count, so the text becomes x''.
                    If (490 - newTicket.ticketShortText.TrimEnd("'"c).Length) Mod 2 = 1 Then newTicket.ticketShortText = newTicket.ticketShortText.Substring(0, 489)
                    WriteLog(" INFO - <createHMTicket>: Der Betreff wurde auf 490 Zeichen gekürzt", False)
                End If
            End If

            If newTicket.ticketCategory1ID = 0 Then newTicket.ticketCategory1ID = 0

            ' An empty priority falls back to the configured standard priority. That value is
            ' concatenated unquoted into the INSERT, like all the other numeric columns.
            If newTicket.ticketPrio = "" Then newTicket.ticketPrio = MainModule.STANDARDPRIORITY

            ' oci8 selects Oracle syntax: TO_DATE, SYSDATE and htmlEntitiesForOracle on the short
            ' text. Otherwise SQL Server syntax is used: Convert style 104 and getdate(). Both
            ' variants leave OnHold, TicketReferenzID and CategoryID2 as NULL and take status,
            ' expense and published from the DEF_ constants.
            If MainModule.DB_TYPE = "oci8" Then
                sqlstr = "INSERT INTO hm_Ticket (ContactID, TicketDesireDate, OnHold, TicketDescr,TicketPrioID, TicketStatusID, " &
                    "TicketReferenzID, CategoryID1,CategoryID2, CreateDate, EditDate, CreateUserID, UpdateDate, UpdateUserID,Expense, " &
                    "Published, UniqID, TypeID, isProblem) " &
                    "VALUES (" & ContactID.ToString & ", TO_DATE('" & newTicket.ticketDesireDate &
                    "', 'DD.MM.YYYY HH24:MI:SS'), NULL, '" & helpFunctions.htmlEntitiesForOracle(newTicket.ticketShortText) & "', " & newTicket.ticketPrio & ", " &
                    DEF_STATUS_ID & ", NULL, " & newTicket.ticketCategory1ID & ", NULL, SYSDATE, SYSDATE," &
                    userid.ToString & ", SYSDATE, " & userid.ToString & ", " & DEF_EXPENSE & ", " & DEF_PUBLISHED & ", '" & myUniqID & "', " & newTicket.TicketTypeID.ToString & ", " & newTicket.isProblem & ")"
            Else
                sqlstr = "INSERT INTO hm_Ticket (ContactID, TicketDesireDate, OnHold, TicketDescr,TicketPrioID, TicketStatusID, " &
                    "TicketReferenzID, CategoryID1,CategoryID2, CreateDate, EditDate, CreateUserID, UpdateDate, UpdateUserID,Expense, " &
                    "Published, UniqID, TypeID, isProblem) " &
                    "VALUES (" & ContactID.ToString & ", Convert (datetime,  '" & newTicket.ticketDesireDate & "', 104) ,NULL, '" & newTicket.ticketShortText & "', " & newTicket.ticketPrio & ", " &
                    DEF_STATUS_ID & ", NULL, " & newTicket.ticketCategory1ID & ", NULL, getdate(), getdate()," &
                    userid.ToString & ", getdate(), " & userid.ToString & ", " & DEF_EXPENSE & ", " & DEF_PUBLISHED & ", '" & myUniqID & "', " & newTicket.TicketTypeID.ToString & ", " & newTicket.isProblem & ")"
            End If
            WriteLog(" INFO - Starte INSERT in hm_Ticket ...")

            If MainModule.DEBUG_MODE Then helpFunctions.WriteLog(" DEBUG - <createHMTicket>: SQL: [" & sqlstr & "]", True)

            ' If the insert fails, no ID is read and the method returns False with
            ' keepMailsBecauseOfServerError set.
            sqlres = ExecuteSQLCMD(sqlstr)

            If sqlres = True Then
                ' The new ticket's ID is fetched through the creating user's ID. A result of 0 or
                ' less is treated as "no ticket found" and ends processing with the keep-mails
                ' flag set.
                TicketID = GetLastID(userid.ToString)
                If TicketID > 0 Then
                    ' ---- ** --- <BEGIN> SETZE KONTAKTDATEN
                    addContactDataToTicket(TicketID, ContactID)

                    ' ---- ** --- <BEGIN> SETZE SUPPORTER OBLIGATORISCH
                    addSupporterToTicket(TicketID, MainModule.DEFAULT_SUPPORTER)

                    ' ---- ** --- <BEGIN> SETZE INTERessen-GRUPPEN
                    Dim grps() As String = newTicket.ticketGroupID.Split(","c)
                    ' ticketGroupID is a comma-separated list, and each entry that parses as an
                    ' integer is linked. Example: "3, x,7" links groups 3 and 7 and skips "x". An
                    ' entry of 0 parses, but addGroupToTicket inserts nothing for it.
                    Dim singleGrp As Integer
                    For Each grp As String In grps
                        If Integer.TryParse(grp.Trim(), singleGrp) Then addGroupToTicket(TicketID, singleGrp)
                    Next

                    ' ---- ** --- <BEGIN> SETZE MANDANT ...
                    If MandantenID > 0 Then
                        ' A MandantenID above 0 comes from the mailbox setting and wins. Otherwise
                        ' the mandant is derived from the contact (or the contact's organisation)
                        ' by addMandantToTicketbyContactID.
                        addMandantToTicket(TicketID, MandantenID)
                        If DEBUG_MODE = True Then
                            WriteLog(" DEBUG - <createHMTicket>: Der Ticket-Mandant wurde entsprechend der Postfacheinstellung gesetzt. MandantenID [" & MandantenID.ToString & "]", True)
                        End If
                    Else
                        ' Wenn das Mandanten-Postfach nicht explizit festgelegt wurde:
                        ' ermittel den Kontakt- bzw. Organisationsmandanten
                        addMandantToTicketbyContactID(TicketID, ContactID)
                    End If

                    ' Set before the history insert, because the history message, loadTicketData,
                    ' GetInfo2ContactID and the mail functions all read the ID from the ticket
                    ' object.
                    newTicket.ticketID = TicketID

                    ' Hier wird der Ticket-Dokumentationsstring aufgebaut bzw. in der DB abgelegt
                    '   Im Variablenstring wird nun auch die Text-version übergeben
                    WriteLog(" INFO - Starte INSERT in hm_TicketEvent für TicketID=[" & TicketID & "] ...")
                    ' This history insert decides the outcome of the method. If it fails, the
                    ' hm_Ticket row is deleted again, and the links already inserted above are
                    ' left to DeleteFailedTicket.
                    If InsertTicketIntoHistoryTbl(TicketID, newTicket.ticketLongText, True, userid, newTicket.ticketCategory1ID, newTicket.ticketCategory2ID, newTicket.ticketIFrameID, 1, newTicket.MailSubject) = True Then
                        newTicket.ticketImportStatus = "OK"

                        ' History-Meldung erzeugen
                        Dim mymessage = New MessageClass
                        ' Only DEFAULT_LANG "en" gives the English text; every other value gives
                        ' German.
                        If MainModule.DEFAULT_LANG = "en" Then
                            mymessage.Message = "A new Ticket (#" & TicketID & ") was created by mail"
                        Else
                            mymessage.Message = "Ein neues Ticket (#" & TicketID & ") wurde per Mail erstellt"
                        End If
                        mymessage.MessageTypeID = 1
                        mymessage.forTicket(newTicket, True)
                        mymessage.save()

                        Try
                            ' Recipients are attached to the newest event of this ticket, which is
                            ' the one just created by InsertTicketIntoHistoryTbl. Any exception in
                            ' this block is only logged, and the ticket still counts as created.
                            lastEventID = GetLastTicketEventID(TicketID)

                            ' Column 0 holds the address and column 1 the name, matching the
                            ' name-then-address order of the From call below. Rows with an empty
                            ' address are skipped.
                            For i = newTicket.CCsArray.GetLowerBound(0) To newTicket.CCsArray.GetUpperBound(0)
                                If newTicket.CCsArray(i, 0) <> "" Then AddRecipients(lastEventID, "CC", newTicket.CCsArray(i, 1), newTicket.CCsArray(i, 0))
                            Next i

                            For i = newTicket.RecipientsArray.GetLowerBound(0) To newTicket.RecipientsArray.GetUpperBound(0)
                                If newTicket.RecipientsArray(i, 0) <> "" Then AddRecipients(lastEventID, "To", newTicket.RecipientsArray(i, 1), newTicket.RecipientsArray(i, 0))
                            Next i

                            AddRecipients(lastEventID, "From", newTicket.ticketRealContactName, newTicket.ticketRealContactEmail)

                        Catch ex As Exception
                            WriteLog("Fehler in <createHMTicket><AddRecipients>: " & ex.Message)
                        End Try

                        '***
                        '*** Anlage neuer Ticket-Attachment-Pfade zum Ticket
                        '***
                        Try

                            ' Any failure here is only logged and does not change the return
                            ' value.
                            If newTicket.ticketAttachments <> "" Then
                                If AddAttachments(TicketID, newTicket.ticketAttachments, newTicket.ticketCreateUserID, newTicket.ticketCreateUserName, False, "") Then
                                    WriteLog(" INFO - Attachments zum Ticket mit ID=[" & TicketID & "] wurden erfolgreich angelegt.")
                                Else
                                    WriteLog(" FEHLER - Attachments zum Ticket mit ID=[" & TicketID & "] konnten nicht angelegt werden.")
                                End If
                            End If
                        Catch ex As Exception
                            WriteLog("Fehler in <createHMTicket><AddAttachments>: " & ex.Message)
                        End Try

                        ' Mail sending sits in its own Try, so a mail error cannot undo a ticket
                        ' that has already been created. The catch branch restores the sender
                        ' globals as well.
                        Try
                            '***
                            '*** Ticket per Email weiterleiten...
                            ' ---- ** --- <BEGIN> WEITERLEITUNG an KONTAKT, SUPPORTER
                            If MainModule.SMTP_ACTIVE Then
                                ' durch multimandantenfähigkeit kann emailadresse anhand bestehendem ticket ermittelt werden. ticket muss daher bereits existieren und geladen werden:
                                newTicket.loadTicketData()

                                'Der Pfad und das Logo können erst NACH dem ticketcreate ermittelt werden
                                setSenderAdressForMandant(newTicket.MandantenSendFromAdress)

                                ' The admin is told about a sender that is not a known contact. On
                                ' success, the admin mail is recorded on the ticket's event with
                                ' FAILED_SMTP_TO as the address.
                                If contactNotFound = True Then
                                    ' informiere den Administrator ueber eingehendes ticket eines unbekannten Absenders.......
                                    If mailClientModule.SendEmail2Admin(newTicket.ticketContactName, newTicket.ticketContactEmail, True, newTicket.ticketContactLang) = True Then
                                        StoreSendingMailForEvent(lastEventID, MainModule.FAILED_SMTP_TO, MainModule.SMTP_FROM_NAME, "Admin")
                                        WriteLog(" INFO - HM-Admin wurde erfolgreich über einen neuen (unbekannten) Kontakt informiert.")
                                    Else
                                        WriteLog("Der Mail2Ticket-Admin wurde nicht über ein ticket von einem unbekannten Kontakt informiert.")
                                    End If
                                End If

                                ' With autoreply on, the sender gets the confirmation mail. If
                                ' M2T_REPLYJUST2CONTACTS is also set, unknown senders are skipped.
                                If REPLAY_TO_SENDER_ACTIVE Then
                                    ' s.o. wenn dies gesetzt ist, wird kein unbekannter kontakt (contactNotFound) auf kontakt benachrichtigt.
                                    If contactNotFound And M2T_REPLYJUST2CONTACTS Then
                                        WriteLog(" INFO - AUTOREPLY To Sender: Unbekannter Absender wurde aufgrund der Einstellung nicht per Email benachrichtigt.")
                                    Else
                                        If mailClientModule.SendEmail2Sender(newTicket, True) = True Then
                                            WriteLog(" INFO - AUTOREPLY To Sender: Absender wurde erfolgreich per Email benachrichtigt.")
                                        Else
                                            WriteLog(" INFO - AUTOREPLY To Sender: Das Versenden von Email an den Absender schlug fehl!")
                                        End If
                                    End If
                                Else ' Mail To Sender-Reply wurde nicht gesetzt
                                    ' Without autoreply, the contact stored on the ticket is
                                    ' mailed only if contact mails and mails on open are both
                                    ' enabled.
                                    WriteLog(" INFO - Absender wurde nicht per AutoReply benachrichtigt.")
                                    ' Mailversand an Sender = deaktiviert: d.h. es wird geprüft, ob ein Kontakt ueberhaupt per Email informiert werden soll
                                    If MAIL_CONTACT_ACTIVE And MAIL_CONTACT_ONOPEN_ACTIVE Then
                                        ' The result is read as "name;email;language;flag", and
                                        ' the fields overwrite the contact fields on newTicket. An
                                        ' empty string means no contact data was found, and no
                                        ' mail is sent.
                                        contactInfoStr = GetInfo2ContactID(newTicket.ticketID)

                                        If contactInfoStr <> "" Then
                                            Dim revContact() As String = contactInfoStr.Split(";"c)
                                            newTicket.ticketContactName = revContact(0)
                                            newTicket.ticketContactEmail = revContact(1)
                                            newTicket.ticketContactLang = revContact(2)
                                            contactMailActive = 0

                                            ' Only a flag of 1 lets the contact receive mail; any
                                            ' other value just logs that mail is disabled.
                                            If revContact(3) = 1 Then contactMailActive = 1 Else WriteLog(" INFO - Der Mailempfang ist für den Kontakt [" & newTicket.ticketContactName & "] deaktiviert.")
                                        Else
                                            WriteLog(" INFO - Es konnten keine Infos(Name+Email) zum Kontakt zum Ticket mit ID=[" & TicketID & "] ermittelt werden!")
                                            WriteLog(" INFO - Es wird kein Kontakt per Email informiert!")
                                            contactMailActive = 0
                                        End If

                                        ' Both conditions are needed, because contactMailActive
                                        ' stays 0 whenever the info string was empty.
                                        If contactInfoStr <> "" And contactMailActive = 1 Then
                                            WriteLog(" INFO - Als Kontakt wird benachrichtigt:[" & newTicket.ticketContactName & ", <" & newTicket.ticketContactEmail & ">]")
                                            If mailClientModule.SendEmail2Contact(newTicket, True, False) = True Then
                                                WriteLog(" INFO - Kontakt wurde erfolgreich per Email benachrichtigt.")
                                            Else
                                                WriteLog(" ERROR - Das Versenden von Email an Kontakt schlug fehl!")
                                            End If
                                        Else
                                            WriteLog(" INFO - Mailversand an Kontakt in Kontakteinstellung deaktiviert: Es wird kein Kontakt per Email informiert!")
                                        End If

                                    Else
                                        WriteLog(" INFO - Es wird kein Kontakt per Email informiert!")
                                    End If
                                End If

                            End If

                            ' WEITERLEITUNG an SUPPORTER
                            If SMTP_ACTIVE = True And MAIL_SUPPORT_ACTIVE = True Then
                                ' A configured default supporter is the only recipient, placed in
                                ' row 0 as name;email;language fields. With no default supporter,
                                ' the recipients come from the ticket's groups and category 1.
                                If DEFAULT_SUPPORTER > 0 Then
                                    revSupporterInfoStr = GetInfo2SupporterID(DEFAULT_SUPPORTER)
                                    If revSupporterInfoStr <> "" Then
                                        ' Supporter revSupporterInfoStr aufteilen und dem SupporterArray zuweisen
                                        revSupporter = revSupporterInfoStr.Split(";"c)
                                        SupporterArray(0, 0) = revSupporter(0)
                                        SupporterArray(0, 1) = revSupporter(1)
                                        SupporterArray(0, 2) = revSupporter(2)
                                    Else
                                        WriteLog(" INFO - Es konnten keine Infos(Name+Email) zum Supporter mit ID=[" & DEFAULT_SUPPORTER & "] ermittelt werden!")
                                        WriteLog(" INFO - Es wird kein Supporter per Email informiert!")
                                    End If
                                Else
                                    Array.Copy(GetSupporterArray(newTicket.ticketGroupID, newTicket.ticketCategory1ID), SupporterArray, 300)
                                End If
                                If mailClientModule.SendEmail2Supporter(newTicket, SupporterArray, True, False) = True Then
                                    WriteLog(" INFO - Supporter wurde(n) erfolgreich per Email benachrichtigt.")
                                Else
                                    WriteLog(" ERROR - Das Versenden von Email an Supporter schlug fehl!")
                                End If
                            Else
                                ' Reached when SMTP or supporter mail is switched off. The
                                ' separate MAILSUPPORTCREATEACTIVE setting then chooses the other
                                ' notification route, sendMailToSupporter.
                                If MAILSUPPORTCREATEACTIVE = 1 Then
                                    If mailClientModule.sendMailToSupporter(newTicket, True) = True Then
                                        WriteLog(" INFO - Supporter wurde(n) erfolgreich per Email benachrichtigt.")
                                    Else
                                        WriteLog(" INFO - Es wurden keine Supporter benachrichtigt.")
                                    End If
                                Else
                                    WriteLog(" INFO - Es wird kein Supporter per Email informiert!")
                                End If
                            End If

                            '*** Replace mit alter Absender-Email-Adresse, da die E-Mail-Adresse global verändert wurde!!
                            MainModule.SMTP_FROM = SmtpFromEmailBuffer
                            ' The sender globals are restored here only after both the contact
                            ' mail part and the supporter mail part are done.
                            MainModule.SMTP_FROM_NAME = SmtpFromNameBuffer

                        Catch ex As Exception
                            WriteLog("Fehler in <createHMTicket><SendEmail>: " & ex.Message)
                            ' Restores the sender globals after an exception, so that
                            ' setSenderAdressForMandant cannot leave another mandant's address
                            ' behind.
                            MainModule.SMTP_FROM = SmtpFromEmailBuffer
                            MainModule.SMTP_FROM_NAME = SmtpFromNameBuffer
                        End Try

                        '***
                        '*** Physischen Attachments-Pfad zum Standort ablegen
                        '***
                        Try
                            ' Uses the location data loaded by setLocationDataForContact at the
                            ' start. A failure here is only logged.
                            storePysicalPathToLocation(newTicket)
                        Catch ex As Exception
                            WriteLog("Fehler in <createHMTicket><storePysicalPathToLocation>: " & ex.Message)
                        End Try

                        ' Success needs only the ticket row and its first history event.
                        ' Recipients, attachments, mails and the location path may each have
                        ' failed and been logged.
                        bok = True
                        WriteLog(" INFO - Das Ticket mit ID=[" & TicketID & "] wurde erfolgreich erstellt.")
                        MainModule.keepMailsBecauseOfServerError = False
                    Else
                        WriteLog("Fehler in <createHMTicket>: Es konnte kein INSERT in hm_TicketEvent ausgeführt werden! Starte Rollback ... ")
                        ' The ticket row is removed so the mail can be processed again, and
                        ' keepMailsBecauseOfServerError is set only when this delete succeeds. If
                        ' the delete fails, the flag keeps its previous value.
                        If DeleteFailedTicket(TicketID) Then
                            WriteLog(" INFO - Das Ticket mit ID=[" & TicketID & "] wurde erfolgreich aus hm_Ticket gelöscht.")
                            MainModule.keepMailsBecauseOfServerError = True
                        Else
                            WriteLog("Fehler in <createHMTicket>: Das Ticket mit ID=[" & TicketID & "] konnte aus hm_Ticket nicht gelöscht werden!")
                        End If
                    End If
                Else
                    WriteLog("Fehler in <createHMTicket>: Die ID des neu angelegten Tickets konnte nicht ermittelt werden!")
                    MainModule.keepMailsBecauseOfServerError = True
                End If
            Else
                WriteLog("Fehler in <createHMTicket>: Das Erstellen vom Ticket schlug fehl!")
                MainModule.keepMailsBecauseOfServerError = True
            End If

        Catch ex As Exception
            ' Any exception not caught by the inner Try blocks lands here. It keeps the mails and
            ' returns whatever bok held, which is False unless the failure happened after bok was
            ' set.
            WriteLog("Fehler in <createHMTicket>: " & ex.Message)
            MainModule.keepMailsBecauseOfServerError = True
        End Try

        createHMTicket = bok

    End Function

    ''' <summary>
    ''' Like the other link functions below, this inserts one row and returns ExecuteSQLCMD's
    ''' result. Assigning Nothing to a Boolean return value gives False, so an exception is logged
    ''' and False is returned.
    ''' </summary>
    Public Function addContactDataToTicket(ByVal TicketID As Integer, ByVal ContactID As Integer) As Boolean
        addContactDataToTicket = Nothing
        Try
            addContactDataToTicket = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_TicketContactDate (TicketID, ContactID) " &
                                                           "VALUES (" & TicketID & "," & ContactID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addContactDataToTicket>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' createHMTicket calls this with DEFAULT_SUPPORTER, without checking whether the value is
    ''' above 0.
    ''' </summary>
    Public Function addSupporterToTicket(ByVal TicketID As Integer, ByVal UserID As Integer) As Boolean
        addSupporterToTicket = Nothing
        Try
            addSupporterToTicket = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_TicketSupporter (TicketID, UserID) " &
                                                           "VALUES (" & TicketID & "," & UserID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addSupporterToTicket>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links a device to a ticket through hm_TicketDevice; the same pattern applies: one insert,
    ''' and False on an exception.
    ''' </summary>
    Public Function addAssetToTicket(ByVal TicketID As Integer, ByVal DeviceID As Integer) As Boolean
        addAssetToTicket = Nothing
        Try
            addAssetToTicket = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_TicketDevice (TicketID, DeviceID) " &
                                                           "VALUES (" & TicketID & "," & DeviceID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addAssetToTicket>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' A GroupID of 0 or less inserts nothing and returns False. Because of this, createHMTicket
    ''' can pass every parsed entry without filtering.
    ''' </summary>
    Public Function addGroupToTicket(ByVal TicketID As Integer, ByVal GroupID As Integer) As Boolean
        addGroupToTicket = Nothing
        Try
            If GroupID > 0 Then
                addGroupToTicket = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_TicketGroup (TicketID, GroupID) " &
                                                           "VALUES (" & TicketID & "," & GroupID & " ) ")
            End If
        Catch ex As Exception
            WriteLog("Fehler in <addGroupToTicket>: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes the mandant chosen from the mailbox setting; the contact-based alternative is
    ''' addMandantToTicketbyContactID.
    ''' </summary>
    Public Function addMandantToTicket(ByVal TicketID As Integer, ByVal MandantenID As Integer) As Boolean
        addMandantToTicket = Nothing
        Try
            addMandantToTicket = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_TicketMandant (TicketID, MandantenID) " &
                                                           "VALUES (" & TicketID & "," & MandantenID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addMandantToTicket>: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' hm_Interest uses the column names ticket_id and user_id, unlike the TicketID-style columns
    ''' of the other tables here.
    ''' </summary>
    Public Function addUserToInteresst(ByVal TicketID As Integer, ByVal UserID As Integer) As Boolean
        addUserToInteresst = Nothing
        Try
            addUserToInteresst = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_Interest (ticket_id, user_id) " &
                                                           "VALUES (" & TicketID & "," & UserID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addUserToInteresst>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Group interests go to hm_InterestGroup. Unlike addGroupToTicket, this does not check for
    ''' GroupID 0.
    ''' </summary>
    Public Function addGroupToInteresst(ByVal TicketID As Integer, ByVal GroupID As Integer) As Boolean
        addGroupToInteresst = Nothing
        Try
            addGroupToInteresst = sqlClientModule.ExecuteSQLCMD("INSERT INTO hm_InterestGroup (TicketID, GroupID) " &
                                                           "VALUES (" & TicketID & "," & GroupID & " ) ")
        Catch ex As Exception
            WriteLog("Fehler in <addGroupToInteresst>: " & ex.Message)
        End Try
    End Function


End Module
