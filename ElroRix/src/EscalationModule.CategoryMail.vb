' Sends escalation notices for one ticket. It loads the ticket, then builds a short stored-message
' text and a German e-mail subject and body, chosen by escalation level and the overdue flag.
' Recipients come from the ticket's own supporters. Only when there are none does it fall back to
' the default mail group, then to category supporters, or, for an uncategorized ticket, to
' everyone holding right 26. Extra addresses for levels 4 and 5, the contact and the master
' address follow, all sharing one address hashtable so each address is mailed at most once per
' call, and the stored message is saved once at the end.
Imports System.Data.OleDb

Partial Module EscalationModule

    ''' <summary>
    ''' verschickt e-mails an supporter mit de rechten ticketst bearbeiten und saved messages
    ''' </summary>
    Public Sub sendEmailForTicket_esc(ByVal ticketID As Double, ByVal eskStep1Mail As String, ByVal eskStep2Mail1 As String, ByVal eskStep2Mail2 As String, ByVal defMailGroup As Integer, ByVal diffTime As String, ByVal contactName As String, ByVal contactEmail As String, ByVal toLateFlag As Boolean, ByVal informContact As Boolean, ByVal hinweisSendMail As Boolean)
        Dim sql As String
        Dim subject As String = ""
        Dim body As String = ""
        ' Collects recipient user IDs through toUser across every recipient stage and is saved
        ' only once, after all stages have run, so an exception before that point means no stored
        ' message is written.
        Dim newMsg As New MessageClass
        Dim sendToUser As User
        ' Keyed by e-mail address and shared by every stage below, so an address already mailed as
        ' a supporter is skipped later as a group member, extra recipient, contact or master
        ' address; Hashtable compares string keys case-sensitively, so only identical spellings
        ' count as duplicates.
        Dim mailHash As New Hashtable
        Dim categoryFlag As Boolean
        ' Declared outside the Try so the Finally block can still close a reader left open by an
        ' exception thrown mid-read.
        Dim reader As OleDbDataReader = Nothing

        Try
            Dim t As New newTicketClass
            ' Everything used later comes from this loaded ticket: short and long text, escalation
            ' level, category IDs, supporters and category supporters.
            t.loadTicketID(ticketID)

            'Kategorien vorhanden wenn größer 0
            If t.ticketCategory1ID > 0 Or t.ticketCategory2ID > 0 Then
                categoryFlag = True
            Else
                categoryFlag = False
            End If

            Dim sqlCmd As New OleDbCommand
            Dim sqlCmd2 As New OleDbCommand
            ' The numeric level is converted to Boolean, so any nonzero level runs the whole
            ' notification, while level 0 skips every mail and the stored message and only writes
            ' the log line in the Else branch.
            If t.EscalationLevel Then
                ' Overdue wording is chosen when the caller passes toLateFlag or when the level is
                ' above 3 regardless of the flag, e.g. level 4 with toLateFlag False still reads
                ' as overdue by diffTime.
                If toLateFlag Or t.EscalationLevel > 3 Then   'wenn bereits im überfälligem Bereich
                    ' DEFAULT_LANG only switches the stored message between English and German;
                    ' the mail subject and body built below are always German.
                    If DEFAULT_LANG = "en" Then
                        newMsg.Message = "Escalation: Ticket '" & t.ticketShortText & "' (#" & CStr(ticketID) + ") has not been edited, it is " & diffTime & " overdue."
                    Else
                        newMsg.Message = "Eskalation: Das Ticket '" & t.ticketShortText & "' (#" & CStr(ticketID) + ") wurde nicht Fristgerecht bearbeitet, es ist " & diffTime & " überfällig."
                    End If
                Else
                    If DEFAULT_LANG = "en" Then
                        newMsg.Message = "Escalation: Ticket '" & t.ticketShortText & "' (#" & CStr(ticketID) + ") is due in " & diffTime & ". "
                    Else
                        newMsg.Message = "Eskalation: Das Ticket '" & t.ticketShortText & "' (#" & CStr(ticketID) + ") wird in " & diffTime & " fällig. "
                    End If
                End If

                'allgemeine Email Vorlagen
                newMsg.MessageTypeID = 19 + t.EscalationLevel

                'Esc.Level=1
#Region "Esc.Level 1"
                ' Levels 1 to 3 build the same body, overdue or due-in depending only on
                ' toLateFlag, and differ solely in the ordinal word of the subject.
                If t.EscalationLevel = 1 Then
                    If (toLateFlag = True) Then
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wurde nicht Fristgerecht bearbeitet, es ist " & diffTime & " überfällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    Else
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wird in " & diffTime & " fällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    End If
                    ' The subject carries only the ticket number; the short text and diffTime
                    ' appear in the body alone.
                    subject = "Brivafen Ticketing: Erster Hinweis für das Ticket (#" & CStr(ticketID) + ")"
                End If
#End Region

                'Esc.Level=2
#Region "Esc.Level 2"
                If t.EscalationLevel = 2 Then
                    If (toLateFlag = True) Then
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wurde nicht Fristgerecht bearbeitet, es ist " & diffTime & " überfällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    Else
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wird in " & diffTime & " fällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    End If
                    subject = "Brivafen Ticketing: Zweiter Hinweis für das Ticket (#" & CStr(ticketID) + ")"
                End If
#End Region

                'Esc.Level=3
#Region "Esc.Level 3"
                If t.EscalationLevel = 3 Then
                    If (toLateFlag = True) Then
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wurde nicht Fristgerecht bearbeitet, es ist " & diffTime & " überfällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    Else
                        body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wird in " & diffTime & " fällig." & vbNewLine _
                        & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                        & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    End If
                    subject = "Brivafen Ticketing: Dritter Hinweis für das Ticket (#" & CStr(ticketID) + ")"
                End If
#End Region

                'Esc.Level>3
#Region "Esc.Level > 3"
                ' Above level 3 the body is always the overdue variant, matching the
                ' stored-message choice above, and the subject announces a changed escalation
                ' level instead of a numbered notice.
                If t.EscalationLevel > 3 Then
                    body = vbNewLine & "Das Ticket '" & t.ticketShortText & "' wurde nicht Fristgerecht bearbeitet, es ist " & diffTime & " überfällig." & vbNewLine _
                    & vbNewLine & "Beschreibung :" & vbNewLine & t.ticketLongText & vbNewLine & vbNewLine _
                    & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & CStr(ticketID) & vbNewLine
                    subject = "Brivafen Ticketing: Die Eskalationsstufe hat sich für das Ticket (#" & CStr(ticketID) + ") geändert"
                End If
#End Region

                'Formatierungszeichen ersetzen!
                body = body.Replace("&auml;", "ä")
                ' The replacements run after the body is assembled, so HTML entities coming from
                ' the ticket's short and long text become plain characters in the mail body only;
                ' subject and stored message are left as they are. Chr(147) and Chr(132) are
                ' mapped through the current ANSI code page.
                body = body.Replace("&Auml;", "Ä")
                body = body.Replace("&ouml;", "ö")
                body = body.Replace("&Ouml;", "Ö")
                body = body.Replace("&uuml;", "ü")
                body = body.Replace("&Uuml;", "Ü")
                body = body.Replace("&szlig;", "ß")
                body = body.Replace("&minus;", "–")
                body = body.Replace("&hellip;", "…")
                body = body.Replace("&quot;", Chr(34))
                body = body.Replace("&ldquo;", Chr(147))
                body = body.Replace("&bdquo;", Chr(132))

                ' When the ticket has its own supporters, only they are used; the default-group,
                ' category and right-26 fallbacks are skipped entirely, though extra, contact and
                ' master recipients below are still handled.
                If t.Supporters.Count > 0 Then  'es ist ein Supporter vorhanden
                    ' Ticket supporters are held in a dictionary whose values are User objects;
                    ' the keys are not used here.
                    Dim myenum As System.Collections.IDictionaryEnumerator = t.Supporters.GetEnumerator()
                    While myenum.MoveNext()
                        Dim mailuser As DictionaryEntry = myenum.Current
                        sendToUser = CType(mailuser.Value, User)

                        ' Both flags gate the mail and, in this loop, also the stored message, so
                        ' with mailing switched off a supporter gets neither.
                        If esc_MailingFlag And hinweisSendMail Then   'Email-Versand flag
                            If sendToUser.sendmail Then
                                WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Verschicke Email an Supporter: [" & sendToUser.Email & "]...")

                                ' A supporter whose address already appears in mailHash is logged
                                ' and skipped, which also covers two supporters sharing one
                                ' address.
                                If mailHash.ContainsKey(sendToUser.Email) = False Then
                                    SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                                    mailHash.Add(sendToUser.Email, sendToUser)
                                Else
                                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                                    WriteLog(lo)
                                End If
                            Else
                                ' A supporter who has disabled mail is not mailed but still
                                ' receives the stored message via toUser just below.
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an den Supporter:[" & sendToUser.Email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde."
                                WriteLog(lo)
                            End If

                            'Nachricht für Benutzer hinterlegen
                            newMsg.toUser(sendToUser.UserID)
                        End If
                    End While

                Else    'keine Supporter für das Ticket
                    ' Fallback order without supporters: default mail group if given, otherwise
                    ' category supporters for a categorized ticket, otherwise every user holding
                    ' right 26.
                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Kein Supporter gefunden!")

                    If defMailGroup = 0 Then defMailGroup = 0

                    ' All three fallbacks depend on CreateSQLConnection succeeding, and the
                    ' queries below run on the shared sqlConn it prepares; if it returns False no
                    ' fallback recipient is notified.
                    If CreateSQLConnection() Then
                        ' A positive group ID selects the group query; any other value moves on to
                        ' the category or all-users branch.
                        If defMailGroup > 0 Then  'def-Gruppe ist gesetzt

                            ' Joins users to their group memberships and each group's rights,
                            ' keeping only users of the given group whose group grants right 26;
                            ' the group ID is concatenated into the SQL text.
                            sql = "SELECT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.sendemail FROM hm_Rights INNER JOIN hm_GroupRights INNER JOIN hm_UserGroups INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id" _
                                    & " ON hm_GroupRights.group_id = hm_UserGroups.group_id ON hm_Rights.RightID = hm_GroupRights.right_id WHERE (hm_GroupRights.right_id = 26) AND (hm_UserGroups.group_id = " & defMailGroup & ")"
                            sqlCmd2 = New OleDbCommand(sql, sqlConn)
                            reader = sqlCmd2.ExecuteReader
                            If reader.HasRows Then
                                lo = "[" & Now() & "]" & vbTab & "Verschicke Email an alle Benutzer aus der Def.Gruppe(ID=" & CStr(defMailGroup) & "), die das Recht <Tickets bearbeiten> haben..."
                                WriteLog(lo)
                                While reader.Read
                                    sendToUser = New User
                                    ' Each column passes through CheckNullString and is then
                                    ' converted implicitly to the User field's type by the
                                    ' assignment, including sendemail into the sendmail flag.
                                    sendToUser.UserID = CheckNullString(reader.Item("user_id"))
                                    sendToUser.Email = CheckNullString(reader.Item("email"))
                                    sendToUser.Name = CheckNullString(reader.Item("name"))
                                    sendToUser.sendmail = CheckNullString(reader.Item("sendemail"))
                                    ' Users read from the database always get German as language,
                                    ' independent of any stored preference.
                                    sendToUser.language_type = "de"

                                    ' Here the stored message is attached after the mail check for
                                    ' every returned row, so group members get it even when
                                    ' mailing is switched off or they have disabled mail.
                                    If esc_MailingFlag And hinweisSendMail Then
                                        If sendToUser.sendmail Then
                                            lo = "[" & Now() & "]" & vbTab & "Verschicke Email an: [" & sendToUser.Email & "]..."
                                            WriteLog(lo)
                                            If mailHash.ContainsKey(sendToUser.Email) = False Then
                                                SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                                                mailHash.Add(sendToUser.Email, sendToUser)
                                            Else
                                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                                                WriteLog(lo)
                                            End If
                                        End If
                                    End If

                                    'Nachricht für Benutzer hinterlegen
                                    newMsg.toUser(sendToUser.UserID)
                                End While
                            Else
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Keine Benutzer, die das Recht <Tickets bearbeiten> in der Def.Gruppe(ID=" & CStr(defMailGroup) & ") haben, gefunden!"
                                WriteLog(lo)
                            End If
                            ' The reader must be closed before the shared connection can run
                            ' another command; the Finally block calls Close again when reader is
                            ' not Nothing.
                            reader.Close()
                        Else
                            lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Def.Gruppe ist für diese Kategorien nicht gesetzt!"
                            WriteLog(lo)
                            ' Reached only without supporters and without a default group; a
                            ' categorized ticket then relies on the supporters the ticket reports
                            ' for its categories.
                            If categoryFlag Then 'kategorisiert, new 3.0.9543.xx
                                'Supporter für Kategorie wollen benachrichtigt werden
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Das Ticket ist kategorisiert. Es werden Supporter über Kategorien ermittelt und informiert."
                                WriteLog(lo)

                                ' With no category supporters nothing is sent in this branch and
                                ' the uncategorized right-26 query is not tried.
                                If t.CategorySupporters.Count > 0 Then
                                    Dim myenum3 As System.Collections.IDictionaryEnumerator = t.CategorySupporters.GetEnumerator()
                                    While myenum3.MoveNext()
                                        Dim mailuser3 As DictionaryEntry = myenum3.Current
                                        sendToUser = CType(mailuser3.Value, User)

                                        ' Category supporters are mailed only when both flags are
                                        ' set and their own sendmail is on, and the log line is
                                        ' written only for addresses not yet mailed.
                                        If esc_MailingFlag And hinweisSendMail Then    ' Ticket-Email-Notify-Flag
                                            If sendToUser.sendmail Then

                                                If mailHash.ContainsKey(sendToUser.Email) = False Then
                                                    lo = "[" & Now() & "]" & vbTab & "Verschicke Email an Supporter(über Kategorie): [" & sendToUser.Email & "]..."
                                                    WriteLog(lo)
                                                    SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                                                    mailHash.Add(sendToUser.Email, sendToUser)
                                                Else
                                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!")
                                                End If
                                            End If
                                        End If

                                        ' The stored message for category supporters depends on
                                        ' esc_MailingFlag alone, not on hinweisSendMail or the
                                        ' user's sendmail setting.
                                        If esc_MailingFlag Then
                                            newMsg.toUser(sendToUser.UserID)
                                        End If
                                    End While
                                Else
                                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Keine Supporter über Kategorien gefunden!"
                                    WriteLog(lo)
                                End If
                            Else    'Kategorien sind nicht gesetzt
                                ' Without categories every user holding right 26 through any group
                                ' is notified; a user in several such groups comes back once per
                                ' group, so mailHash stops repeat mails but toUser is called for
                                ' each row.
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Das Ticket ist nicht kategorisiert. Alle Supporter mit dem Recht <Tickets bearbeiten> werden informiert!"
                                WriteLog(lo)
                                sql = "SELECT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.sendemail FROM hm_Rights INNER JOIN hm_GroupRights INNER JOIN hm_UserGroups INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id" _
                                    & " ON hm_GroupRights.group_id = hm_UserGroups.group_id ON hm_Rights.RightID = hm_GroupRights.right_id WHERE (hm_GroupRights.right_id = 26)"
                                sqlCmd2 = New OleDbCommand(sql, sqlConn)
                                reader = sqlCmd2.ExecuteReader
                                If reader.HasRows Then
                                    lo = "[" & Now() & "]" & vbTab & "Verschicke Email an alle Benutzer, die das Recht <Tickets bearbeiten> haben..."
                                    WriteLog(lo)
                                    While reader.Read
                                        sendToUser = New User
                                        sendToUser.UserID = CheckNullString(reader.Item("user_id"))
                                        sendToUser.Email = CheckNullString(reader.Item("email"))
                                        sendToUser.Name = CheckNullString(reader.Item("name"))
                                        sendToUser.sendmail = CheckNullString(reader.Item("sendemail"))
                                        sendToUser.language_type = "de"

                                        ' In this branch the stored message sits inside the
                                        ' mailing check, so with either flag off nobody from this
                                        ' query gets a stored message.
                                        If esc_MailingFlag And hinweisSendMail Then
                                            If sendToUser.sendmail Then
                                                lo = "[" & Now() & "]" & vbTab & "Verschicke Email an: [" & sendToUser.Email & "]..."
                                                WriteLog(lo)
                                                If mailHash.ContainsKey(sendToUser.Email) = False Then
                                                    SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                                                    mailHash.Add(sendToUser.Email, sendToUser)
                                                Else
                                                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                                                    WriteLog(lo)
                                                End If
                                            End If

                                            'Nachricht für Benutzer hinterlegen
                                            newMsg.toUser(sendToUser.UserID)
                                        End If
                                    End While
                                Else
                                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Keine Benutzer, die das Recht <Tickets bearbeiten> haben, gefunden!"
                                    WriteLog(lo)
                                End If
                                reader.Close()
                            End If
                        End If
                    End If
                End If

                'Zusätzlicher Empfänger für Esc.Level 4
                If (esc_MailingFlag And hinweisSendMail) And (t.EscalationLevel = 4) And (eskStep1Mail <> "") Then
                    ' Extra level-4 recipient, applied only at level exactly 4 and independent of
                    ' which supporter branch ran; it gets UserID 0 and is mailed but never given a
                    ' stored message.
                    sendToUser = New User
                    sendToUser.UserID = 0
                    sendToUser.Email = eskStep1Mail
                    sendToUser.Name = "Zusatz. Supporter für Stufe 4"
                    sendToUser.sendmail = True
                    sendToUser.language_type = "de"
                    lo = "[" & Now() & "]" & vbTab & "Verschicke Email an zusätzlichen Supporter für Esc.Level 4: [" & sendToUser.Email & "]..."
                    WriteLog(lo)
                    If mailHash.ContainsKey(sendToUser.Email) = False Then
                        SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                        mailHash.Add(sendToUser.Email, sendToUser)
                    Else
                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                        WriteLog(lo)
                    End If
                End If

                'Zusätzlicher Empfänger für Esc.Level 5
                If (esc_MailingFlag And hinweisSendMail) And (t.EscalationLevel = 5) And (eskStep2Mail1 <> "" Or eskStep2Mail2 <> "") Then
                    ' Either level-5 address may be empty; each non-empty one is mailed
                    ' separately, and if both hold the same address the second is skipped by
                    ' mailHash.
                    If eskStep2Mail1 <> "" Then
                        sendToUser = New User
                        sendToUser.UserID = 0
                        sendToUser.Email = eskStep2Mail1
                        sendToUser.Name = "Zusatz. Supporter für Stufe 5"
                        sendToUser.sendmail = True
                        sendToUser.language_type = "de"
                        lo = "[" & Now() & "]" & vbTab & "Verschicke Email an zusätzlichen Supporter Nr.1 für Esc.Level 5: [" & sendToUser.Email & "]..."
                        WriteLog(lo)
                        If mailHash.ContainsKey(sendToUser.Email) = False Then
                            SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                            mailHash.Add(sendToUser.Email, sendToUser)
                        Else
                            lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                            WriteLog(lo)
                        End If
                    End If
                    If eskStep2Mail2 <> "" Then
                        sendToUser = New User
                        sendToUser.UserID = 0
                        sendToUser.Email = eskStep2Mail2
                        sendToUser.Name = "Zusatz. Supporter für Stufe 5"
                        sendToUser.sendmail = True
                        sendToUser.language_type = "de"
                        lo = "[" & Now() & "]" & vbTab & "Verschicke Email an zusätzlichen Supporter Nr.2 für Esc.Level 5: [" & sendToUser.Email & "]..."
                        WriteLog(lo)
                        If mailHash.ContainsKey(sendToUser.Email) = False Then
                            SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                            mailHash.Add(sendToUser.Email, sendToUser)
                        Else
                            lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                            WriteLog(lo)
                        End If
                    End If
                End If

                'Email first contact
                If esc_MailingFlag And hinweisSendMail And t.EscalationLevel > 2 And contactEmail <> "" And informContact Then
                    ' The contact is mailed only from level 3 upward and only when the caller asks
                    ' for it; an empty name falls back to a generic requester label.
                    If contactName = "" Then contactName = "Antragsteller"
                    sendToUser = New User
                    sendToUser.UserID = 0
                    sendToUser.Email = contactEmail
                    sendToUser.Name = contactName
                    sendToUser.sendmail = True
                    sendToUser.language_type = "de"
                    lo = "[" & Now() & "]" & vbTab & "Verschicke Email an Antragsteller: [" & sendToUser.Email & "]..."
                    WriteLog(lo)
                    If mailHash.ContainsKey(sendToUser.Email) = False Then
                        SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                        mailHash.Add(sendToUser.Email, sendToUser)
                    Else
                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                        WriteLog(lo)
                    End If
                End If

                'Master E-Mail Adresse benachrichtigen
                If esc_MailingFlag And hinweisSendMail And esc_Mail2MasterFlag Then
                    ' The master address is mailed at every nonzero level whenever its flag and
                    ' the mailing flags are set, regardless of which supporters were found.
                    sendToUser = New User
                    sendToUser.UserID = 0
                    sendToUser.Email = esc_MasterMailAddr
                    sendToUser.Name = "Administrator"
                    sendToUser.sendmail = True
                    sendToUser.language_type = "de"
                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Grundsätzliche E-Mail-Benachrichtigung ist aktiv - verschicke Email an 'Grunds. E-Mail-Benachrichtigung': [" & sendToUser.Email & "]"
                    WriteLog(lo)
                    ' If the master address matches a supporter or other recipient already mailed,
                    ' no second copy goes out; afterwards the collected stored message is saved.
                    If mailHash.ContainsKey(sendToUser.Email) = False Then
                        SendEmail(sendToUser.Email, sendToUser.Name, subject, body, Nothing, Nothing)
                        mailHash.Add(sendToUser.Email, sendToUser)
                    Else
                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Eine Email an:[" & sendToUser.Email & "] wurde schon verschickt!"
                        WriteLog(lo)
                    End If
                End If

                'Nachricht in newMsg wirklich verschicken
                newMsg.save()
            Else
                ' Only reached when the escalation level is 0; in that case no mail is sent and no
                ' stored message is saved.
                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket_esc): Email wird nicht verschickt, da kein Empfänger gefunden wurde!"
                WriteLog(lo)
            End If
        Catch ex As Exception
            ' Errors are logged from the VB Err object and swallowed, so the caller is not told;
            ' mails sent before the failure stay sent, while the stored message is saved only if
            ' the failure came after save.
            lo = "[" & Now() & "] " & vbTab & "(ERROR,sendEmailForTicket_esc): " & CStr(Err.Number) & ", " & Err.Description
            WriteLog(lo)
        Finally
            ' Runs on success and failure alike, closing a reader that an exception left open
            ' inside one of the query loops.
            If reader IsNot Nothing Then reader.Close()
        End Try

    End Sub

End Module
