' Sends ticket notification mails to a set of supporters and reads supporter, contact and ticket
' details from the database through sqlConn. The send routine first picks a body template by
' whether the ticket is new or edited (a reopen when the status is "3") and fills its placeholders
' from the ticket. It then loops over the hashtable and sends one shared subject and body to each
' qualifying supporter, recording each delivery on the ticket's latest event. The three lookups
' return a semicolon-joined string or a dictionary, and they log errors through WriteLog instead
' of throwing them.
Imports System.Net.Mail
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic


Partial Module sqlClientModule
    ''' <summary>
    ''' Returns True when no supporters are given or every attempted send completed, and False when
    ''' preparation or any single send threw. Each hashtable value is read late-bound, so it must
    ''' expose Email, Name, sendmail, UserID and language_type. isNewTicket selects the create or
    ''' edit template and setting, and T2TMail selects which generator builds the body when no
    ''' template body exists.
    ''' </summary>
    Public Function SendEmail2SupporterNewVersion(ByVal Ticket As newTicketClass, ByVal Supporters As Hashtable, ByVal isNewTicket As Boolean, ByVal T2TMail As Boolean) As Boolean
        Dim SupporterEmailBody As String = ""
        Dim SupporterEmailSubject As String = ""
        ' The event ID is fetched once before sending, so every recipient stored by
        ' StoreSendingMailForEvent is attached to the same event.
        Dim lastTicketEventID As Integer = GetLastTicketEventID(Ticket.ticketID)

        Dim allReceiverSentMailSuccess As Boolean = True

        ' An empty hashtable counts as success, so callers see no failure when nobody is to be
        ' notified.
        If Supporters.Count = 0 Then
            WriteLog("INFO - <SendEmail2SupporterNewVersion>: Keine Supporter als Mailempfänger ermittelt. Es werden keine Benachrichtigungen verschickt.")

            Return True
        End If

        If DEBUG_MODE Then WriteLog("INFO - <SendEmail2SupporterNewVersion>: [" & Supporters.Count.ToString & "] Supporter als Mailempfänger ermittelt...")

        Try
            '############################
            ' Content & Subject ermitteln. Nach gleicher Art wie beim Kontakt wird hier ein gemeinsamer Text für
            ' alle Supporter erzeugt
            '#######################
            If SMTP_ACTIVE Then

                ' The send loop checks this same condition again. With SMTP or the matching
                ' setting switched off, the body stays empty, nothing is sent and the function
                ' still returns True.
                If (isNewTicket And MAILSUPPORTCREATEACTIVE = 1) Or ((Not isNewTicket) And MAILSUPPORTEDITACTIVE = 1) Then

                    If isNewTicket Then
                        ' getReplyContent is indexed with 0 for the subject and 1 for the body.
                        ' For a new ticket only the body is taken, so the subject is later built
                        ' by GenerateSubject.
                        SupporterEmailBody = getReplyContent("ServiceOpen", Ticket.MandantenID)(1)
                    Else
                        'TicketReopen
                        If Ticket.ticketStatus = "3" Then
                            ' A status of "3" is handled as a reopen: both subject and body come
                            ' from the SupportReopen template, and Ticket.loadTicketData is called
                            ' before the ticket fields are read into the subject.
                            SupporterEmailSubject = getReplyContent("SupportReopen", Ticket.MandantenID)(0)
                            SupporterEmailBody = getReplyContent("SupportReopen", Ticket.MandantenID)(1)

                            Ticket.loadTicketData()
                            ' If the template subject is empty, a fixed German subject with the
                            ' ticket ID and short text is used instead.
                            If SupporterEmailSubject = "" Then
                                SupporterEmailSubject = "Ihr Ticket wurde wieder eröffnet:  (#" & Ticket.ticketID.ToString & ") - " & Ticket.ticketShortText
                            Else

                                ' These steps normalise placeholder spellings so that one Replace
                                ' per name matches all of them. For example, "[% $TicketID %]"
                                ' becomes "[%$TicketID%]" and then "[%TicketID%]", which is then
                                ' replaced by the ID.
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[% ", "[%")
                                SupporterEmailSubject = SupporterEmailSubject.Replace(" %]", "%]")
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%$", "[%")

                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%TicketID%]", Ticket.ticketID.ToString())
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%ticketID%]", Ticket.ticketID.ToString())
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%ShortText%]", Ticket.ticketShortText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%PrioText%]", Ticket.ticketPrioText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%TicketStatus%]", Ticket.ticketStatusText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%Title%]", Ticket.ticketShortText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%Priority%]", Ticket.ticketPrioText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%Status%]", Ticket.ticketStatusText)
                                SupporterEmailSubject = SupporterEmailSubject.Replace("[%TicketTypeName%]", Ticket.TicketTypeName)

                            End If
                        End If

                        ' The ServiceEdit body is used for plain edits and also for a reopen whose
                        ' template body is empty.
                        If SupporterEmailBody = "" Then
                            SupporterEmailBody = getReplyContent("ServiceEdit", Ticket.MandantenID)(1)
                        End If
                    End If

                    ' Placeholders are filled only when a template body exists. Otherwise the body
                    ' is generated in the Else branch.
                    If Not SupporterEmailBody = "" Then

                        ' The iframe markers are removed from the ticket object itself. The
                        ' caller's Ticket therefore keeps the stripped long text and last event
                        ' description after this call.
                        Ticket.ticketLongText = Ticket.ticketLongText.Replace("[iframe=" & Ticket.ticketIFrameID & "]", "")
                        Ticket.ticketLongText = Ticket.ticketLongText.Replace("[/iframe]", "")

                        Ticket.LastEventDescription = Ticket.LastEventDescription.Replace("[iframe=" & Ticket.ticketIFrameID & "]", "")
                        Ticket.LastEventDescription = Ticket.LastEventDescription.Replace("[/iframe]", "")

                        ' The order matters. Spaces are trimmed first, then the gettext wrapper is
                        ' cut away before "[%$" is shortened, otherwise its prefix would no longer
                        ' match. For example, "[% $user->gettext('Hello') %]" becomes
                        ' "[%$user->gettext('Hello')%]", then "[%$user->gettext('Hello", and
                        ' finally "Hello".
                        SupporterEmailBody = SupporterEmailBody.Replace("[% ", "[%")
                        SupporterEmailBody = SupporterEmailBody.Replace(" %]", "%]")
                        SupporterEmailBody = SupporterEmailBody.Replace("')%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%$user->gettext('", "")

                        ' Aufgrund Quoting
                        SupporterEmailBody = SupporterEmailBody.Replace("[%$", "[%")

                        ' Both "Description" and "ticketLongText" map to the same long text, and
                        ' both "ContactMail" and "ContactEmail" map to the same address, so
                        ' templates using either name are filled.
                        SupporterEmailBody = SupporterEmailBody.Replace("[%TicketID%]", Ticket.ticketID.ToString())
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Status%]", Ticket.ticketStatusText)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Title%]", Ticket.ticketShortText)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Description%]", Ticket.ticketLongText)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ticketLongText%]", Ticket.ticketLongText)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%CreateDate%]", Ticket.ticketCreateDate)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%DesireDate%]", Ticket.ticketDesireDate)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactMail%]", Ticket.ticketContactEmail)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactEmail%]", Ticket.ticketContactEmail)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactName%]", Ticket.ticketContactName)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%LastEvent%]", Ticket.LastEventDescription)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Priority%]", Ticket.ticketPrioText)
                        ' The ticket link is built from HTTPURL, SSO_OR_INDEX and a query
                        ' selecting the ticket module's show event for this ticket ID.
                        SupporterEmailBody = SupporterEmailBody.Replace("[%TicketURL%]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & Ticket.ticketID.ToString())
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Category1%]", Ticket.Category1Name)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Category2%]", Ticket.Category2Name)

                        SupporterEmailBody = SupporterEmailBody.Replace("[%CreateBy%]", Ticket.CreateUserName)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UpdateDate%]", Ticket.UpdateDate)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UpdateBy%]", Ticket.UpdateUserName)
                        ' The expense placeholder is always blanked in supporter mails.
                        SupporterEmailBody = SupporterEmailBody.Replace("[%TicketExpense%]", "")

                        ' These supporter fields come from the ticket's assigned supporter, not
                        ' from the recipient, so every recipient sees the same values.
                        SupporterEmailBody = SupporterEmailBody.Replace("[%SupporterName%]", Ticket.SupporterName)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%SupporterEMail%]", Ticket.SupporterEMail)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%SupporterGroup%]", Ticket.GroupName)

                        SupporterEmailBody = SupporterEmailBody.Replace("[%ImportantContact%]", Ticket.ImportantContact)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactCompany%]", Ticket.ContactCompany)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactStreet%]", Ticket.ContactStreet)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactZip%]", Ticket.ContactZip)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactCity%]", Ticket.ContactCity)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactPhone%]", Ticket.ContactPhone)

                        ' User, reference and event-list placeholders have no source here and are
                        ' replaced by empty text, so they do not survive to the bracket escaping
                        ' below.
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserName%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserMail%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserCompany%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserStreet%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserZip%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserCity%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%UserPhone%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%TicketReference%]", "")
                        SupporterEmailBody = SupporterEmailBody.Replace("[%Ticketevents%]", "")

                        ' neues Feld ab version 943
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactPrename%]", Ticket.ContactPrename)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactSurname%]", Ticket.ContactSurname)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%ContactSalutation%]", Ticket.ContactSalutation)
                        SupporterEmailBody = SupporterEmailBody.Replace("[%TicketTypeName%]", Ticket.TicketTypeName)

                        ' This must stay last. Any brackets still left, from unknown placeholders
                        ' or from ticket text, become the HTML entities &#91; and &#93;, and any
                        ' placeholder Replace placed after this would no longer match.
                        SupporterEmailBody = SupporterEmailBody.Replace("[", "&#91;")
                        SupporterEmailBody = SupporterEmailBody.Replace("]", "&#93;")

                    Else
                        ' Without a template body, the body is generated, with True passed as the
                        ' first argument. T2TMail chooses the template-to-ticket variant.
                        If T2TMail Then
                            SupporterEmailBody = GenerateBodyForTemplate2Ticket(True, Ticket, isNewTicket)
                        Else
                            SupporterEmailBody = GenerateBody(True, Ticket, isNewTicket)
                        End If
                    End If

                End If
            Else
                WriteLog("Der Mailversand ist nicht aktiviert. Die Mail wurde nicht gesendet.")
            End If
            ' END of prepare


            '##############################
            ' Loop over the supporters
            '##############################

            Dim i As Integer = 0
            ' i counts only the entries that pass the address, name and sendmail check, and it
            ' numbers the log lines. The inner Try lets one failed recipient clear the success
            ' flag without stopping the loop.
            For Each Supporter As DictionaryEntry In Supporters
                ' Für jeden Supporter die Daten abholen und entsprechende Mail versenden

                Try
                    If (SMTP_ACTIVE And ((isNewTicket And MAILSUPPORTCREATEACTIVE = 1) Or ((Not isNewTicket) And MAILSUPPORTEDITACTIVE = 1))) Then

                        ' An entry is skipped silently, without affecting the result, when its
                        ' Email or Name is empty or its sendmail flag is false.
                        If ((Supporter.Value.Email <> "") And (Supporter.Value.Name <> "") And Supporter.Value.sendmail) Then
                            i += 1
                            If DEBUG_MODE Then WriteLog("INFO - <SendEmail2SupporterNewVersion>: " & i.ToString & "ter Durchlauf: Supporter [" & Supporter.Value.Name & " <" & Supporter.Value.Email & ">] Supporter als Mailempfänger ermittelt...")

                            ' The entry is copied into a fresh User. SentToType is taken from the
                            ' entry only when it is a User with a non-empty SentToType, and
                            ' otherwise defaults to "Supporter". That value is stored with the
                            ' delivery record.
                            Dim SupportUser As User = New User
                            SupportUser.UserID = Supporter.Value.UserID
                            SupportUser.Name = Supporter.Value.Name
                            SupportUser.Email = Supporter.Value.Email
                            SupportUser.sendmail = Supporter.Value.sendmail
                            SupportUser.language_type = Supporter.Value.language_type

                            Dim SupporterAsUser As User = TryCast(Supporter.Value, User)
                            If SupporterAsUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(SupporterAsUser.SentToType) Then
                                SupportUser.SentToType = SupporterAsUser.SentToType
                            Else
                                SupportUser.SentToType = "Supporter"
                            End If

                            ' When check4MailLoop reports a match, the logged reason is that the
                            ' address equals the POP3 user's. Both the send and the event record
                            ' are skipped, and the result is not marked as failed.
                            If helpFunctions.check4MailLoop(SupportUser.Email) Then
                                WriteLog("INFO - <SendEmail2SupporterNewVersion>: To-Email-Adresse vom Supporter '" & SupportUser.Name & "'<" & SupportUser.Email & "> und die Email-Adreese vom POP3-User sind identisch!")
                                WriteLog("INFO - <SendEmail2SupporterNewVersion>: Um Mail-Loop zu vermeiden wird keine Email an Supporter verschickt. Bitte ändern Sie die Email-Adresse vom Supporter!")
                            Else
                                ' The subject is generated only while it is still empty. The first
                                ' sending supporter's language_type therefore decides the subject
                                ' for all later recipients, and a reopen subject from the template
                                ' is never regenerated.
                                If SupporterEmailSubject = "" Then
                                    SupporterEmailSubject = GenerateSubject(False, Ticket.ticketID, Ticket.ticketShortText, isNewTicket, SupportUser.language_type, Ticket)
                                End If
                                mailClientModule.SendEmail(SupportUser.Email, SupportUser.Name, SupporterEmailSubject, SupporterEmailBody, Nothing, Nothing)

                                ' The delivery is stored on the event only after SendEmail returns
                                ' without an exception. A throwing send reaches the Catch below
                                ' and is not recorded.
                                If DEBUG_MODE Then WriteLog("INFO - <SendEmail2SupporterNewVersion>: Benachrichtigung an '" & SupportUser.Name & "'<" & SupportUser.Email & "> wurde versendet")

                                '###########################################################
                                ' Jetzt wird im Event gespeichert, an welche Adresse die Mail gesendet wurde.
                                '###########################################################
                                StoreSendingMailForEvent(lastTicketEventID, SupportUser.Email, SupportUser.Name, SupportUser.SentToType)
                            End If

                        End If
                    End If

                Catch ex As Exception
                    ' The number logged is the count of qualifying supporters reached so far, not
                    ' the position in the hashtable.
                    WriteLog("FEHLER - <SendEmail2SupporterNewVersion>: Fehler beim Versand der " & i.ToString & " Benachrichtigung.")
                    allReceiverSentMailSuccess = False
                End Try
            Next

        Catch ex As Exception
            ' An exception here, for example while the template is prepared, stops all sending,
            ' and no later supporter is notified.
            WriteLog("Fehler in <SendEmail2SupporterNewVersion>: " & ex.Message)
            allReceiverSentMailSuccess = False
        End Try

        Return allReceiverSentMailSuccess
    End Function

    ''' <summary>
    ''' Returns "name;email;language_type" for the user, or "" when the name is NULL or the lookup
    ''' fails. When no user matches, reading the item throws, and the error is logged before "" is
    ''' returned.
    ''' </summary>
    Public Function GetInfo2SupporterID(ByVal userID As Integer) As String
        Dim result As String = ""
        Dim cmd As New OleDbCommand
        Dim sqlquery As String
        Dim Reader As OleDbDataReader

        Try
            sqlquery = "SELECT DISTINCT hm_Users.name, hm_Users.email, hm_Users.language_type FROM hm_Users WHERE hm_Users.user_id = " & userID.ToString()
            cmd = New OleDbCommand(sqlquery, sqlConn)
            ' SingleRow means only the first matching row is read.
            Reader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)

            Reader.Read()
            ' Only the name is checked for NULL. A NULL email or language_type becomes an empty
            ' field, for example "name;;".
            If Not IsDBNull(Reader.Item("name")) Then
                result = Reader.Item("name").ToString & ";" & Reader.Item("email").ToString & ";" & Reader.Item("language_type").ToString
            End If

            Reader.Close()
            cmd.Dispose()

        Catch ex As Exception
            WriteLog("Fehler in <GetInfo2SupporterID>: " & ex.Message)
            If Reader IsNot Nothing Then Reader.Close()
            cmd.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns "name;email;language_type;sendemails" for the ticket's contact, or "". The RIGHT
    ''' OUTER JOIN keeps the ticket row even when no contact matches, so such a ticket yields a NULL
    ''' name and "". The language comes from the user linked to the contact through the LEFT JOIN
    ''' and is empty when there is none.
    ''' </summary>
    Public Function GetInfo2ContactID(ByVal ticketID As Integer) As String
        Dim result As String = ""
        Dim cmd As New OleDbCommand
        Dim sqlquery As String
        Dim Reader As OleDbDataReader

        Try
            sqlquery = "SELECT  hm_Contacts.name, hm_Contacts.email, hm_Users.language_type, hm_Contacts.sendemails FROM hm_Contacts RIGHT OUTER JOIN hm_Ticket ON hm_Contacts.contact_id = hm_Ticket.ContactID  LEFT JOIN hm_Users ON hm_Users.user_id = hm_Contacts.user_id WHERE hm_Ticket.ID = " & ticketID.ToString()
            cmd = New OleDbCommand(sqlquery, sqlConn)
            Reader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)

            Reader.Read()
            If Not IsDBNull(Reader.Item("name")) Then
                result = Reader.Item("name").ToString & ";" & Reader.Item("email").ToString & ";" & Reader.Item("language_type").ToString & ";" & Reader.Item("sendemails").ToString
            End If

            Reader.Close()
            cmd.Dispose()

        Catch ex As Exception
            WriteLog("Fehler in <GetInfo2ContactID>: " & ex.Message)
            If Reader IsNot Nothing Then Reader.Close()
            cmd.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns ticket details keyed by name. All nine keys are present only when the ticket exists
    ''' and its TicketDescr is not NULL. Otherwise the only entry is TicketDescr with "", so callers
    ''' can test that key, although after a logged error the dictionary may be empty.
    ''' </summary>
    Public Function GetInfo2TicketID(ByVal ticketID As Integer) As Dictionary(Of String, String)
        Dim cmd As New OleDbCommand
        Dim result As New Dictionary(Of String, String)
        Dim sqlquery As String
        Dim Reader As OleDbDataReader

        Try
            sqlquery = "SELECT hm_Ticket.ContactID, hm_Contacts.email ContactEmail, hm_Contacts.name ContactName, " &
                " hm_Ticket.TicketDescr, hm_Ticket.TicketDesireDate, hm_Ticket.CreateDate, " &
                "hm_Ticket.TicketStatusID, hm_ticketstatus.descr, hm_Ticket.TicketReferenzID " &
                "FROM hm_Ticket LEFT JOIN hm_ticketstatus ON hm_Ticket.TicketStatusID = hm_ticketstatus.id " &
                "LEFT JOIN hm_Contacts ON hm_Ticket.ContactID = hm_Contacts.Contact_id " &
                "WHERE hm_Ticket.ID = " & ticketID.ToString()

            cmd = New OleDbCommand(sqlquery, sqlConn)
            Reader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)

            Reader.Read()
            ' Read is called before HasRows. A missing ticket then falls to the Else branch
            ' instead of reading any column.
            If Reader.HasRows Then
                If Not IsDBNull(Reader.Item("TicketDescr")) Then

                    result.Add("TicketDescr", Reader.Item("TicketDescr").ToString)
                    result.Add("TicketDesireDate", Reader.Item("TicketDesireDate").ToString)
                    result.Add("CreateDate", Reader.Item("CreateDate").ToString)
                    result.Add("TicketStatusID", Reader.Item("TicketStatusID").ToString)
                    ' The status column is read through its name descr and stored under the key
                    ' TicketStatusDescr.
                    result.Add("TicketStatusDescr", Reader.Item("descr").ToString)
                    result.Add("ContactID", Reader.Item("ContactID").ToString)
                    result.Add("ContactEmail", Reader.Item("ContactEmail").ToString)
                    result.Add("ContactName", Reader.Item("ContactName").ToString)
                    ' The reference ID goes through CheckNullNumber and then CInt, so the stored
                    ' text is an integer string; a column value of 12 gives "12".
                    result.Add("TicketReferenzID", CStr(CInt(CheckNullNumber(Reader.Item("TicketReferenzID")))))

                Else
                    result.Add("TicketDescr", "")
                End If

            Else
                result.Add("TicketDescr", "")

            End If

            Reader.Close()
            cmd.Dispose()

        Catch ex As Exception
            WriteLog("Fehler in <GetInfo2TicketID>: " & ex.Message)
            ' Only the command is disposed here, and the partially or un-filled dictionary is
            ' still returned.
            cmd.Dispose()

        End Try

        Return result

    End Function

End Module
