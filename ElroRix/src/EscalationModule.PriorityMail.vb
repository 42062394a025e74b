' Sends the escalation notice for a single ticket by email and by an internal message, then saves
' that internal message. The procedure loads the ticket and builds one subject and one body that
' every recipient shares. It then picks recipients in a cascade. For service tickets, it uses the
' service's escalation groups. For all other tickets, it uses the assigned supporters, or else the
' group members, or else the category supporters, or else the holders of right 26. Non-service
' tickets then also reach the master address, users who keep the ticket in their basket and, at
' level 4 or 5, the extra addresses and group. One table keyed by email address is shared across
' every stage, so each address is normally mailed once per call. The internal message gathers its
' recipients along the way and is saved only if every stage completes without an exception.
Imports System.Data.OleDb

Partial Module EscalationModule

    ''' <summary>
    ''' The ticket ID arrives as a Double and is passed through CInt when loading, so a fractional
    ''' value is rounded. It is still shown unrounded in the text, subject and SQL. A priority ID of
    ''' 0 drops the priority line from the body.
    ''' </summary>
    Public Sub sendEmailForTicket(ByVal ticketID As Double, ByVal ticketPrioID As Integer)

        Dim sql As String
        Dim betreff As String
        Dim text As String
        Dim i As Integer
        Dim isTicketCategorized As Boolean
        Dim isAssignedToGroup As Boolean
        Dim msg As New MessageClass
        Dim result As ArrayList
        Dim cmd As New OleDbCommand
        Dim currentUser As User
        Dim ticketDetails As newTicketClass
        Dim nameEmpf As String
        Dim command As OleDbCommand
        Dim readerEmpf As OleDbDataReader
        Dim readerToCC As OleDbDataReader
        Dim readerGroup As OleDbDataReader
        ' The priority name is looked up before the Try block, so a failure in this lookup is not
        ' caught by the handler below.
        Dim prioText As String = getPriorityByID(ticketPrioID)
        Dim extraEmail As String
        Dim extraGroup As Integer
        Dim sArr As Object
        ' When the extra address list contains semicolons, Split replaces this array with a new
        ' one sized to the parts it finds.
        Dim cc() As String = New String(300) {}
        ' This table is keyed by email address and holds the User that received the mail. Every
        ' send path checks ContainsKey first, because Hashtable.Add throws on a key that already
        ' exists and because a person reached through two stages should get only one mail. Keys
        ' are compared case-sensitively, so the same address written with different case is
        ' treated as two recipients.
        Dim SupporterListe As New Hashtable

        currentUser = New User()

        Try

            i = 0
            isTicketCategorized = False
            isAssignedToGroup = False

            ticketDetails = New newTicketClass
            ' Every name, group list, supporter list, category and escalation level used below
            ' comes from this single load.
            ticketDetails.loadTicketID(CInt(ticketID))

            ' The two bodies differ only in the priority line. Both end with a web link built from
            ' HTTPURL, SSO_OR_INDEX and the ticket ID.
            If ticketPrioID <> 0 Then
                text = vbNewLine & "Achtung: Das Ticket '" & ticketDetails.ticketShortText & "'" & "(#" & ticketID & ")" & " ist seit geraumer Zeit unbearbeitet! " & vbNewLine & vbNewLine & "Priorität: " & ticketPrioID & "(" & prioText & ")" & vbNewLine & "Gruppe(n):" & ticketDetails.getGroupNames & vbNewLine & "Supporter:" & ticketDetails.getSupporterNames & vbNewLine & "Neue Eskalationsstufe: " & ticketDetails.EscalationLevel & vbNewLine & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket" & "&event=show" & "&id=" & ticketID & vbNewLine
            Else
                text = vbNewLine & "Achtung: Das Ticket '" & ticketDetails.ticketShortText & "'" & "(#" & ticketID & ")" & " ist seit geraumer Zeit unbearbeitet! " & vbNewLine & vbNewLine & "Gruppe(n):" & ticketDetails.getGroupNames & vbNewLine & "Supporter:" & ticketDetails.getSupporterNames & vbNewLine & "Neue Eskalationsstufe: " & ticketDetails.EscalationLevel & vbNewLine & "WEB-Link zum Ticket: " & vbNewLine & HTTPURL & SSO_OR_INDEX & "?module=ticket" & "&event=show" & "&id=" & ticketID & vbNewLine
            End If
            betreff = "Brivafen Ticketing: Die Eskalationsstufe hat sich für das Ticket (#" & ticketID & ") geändert"

            ' The ticket counts as categorized if either category ID is positive. Later, this
            ' decides whether users holding right 26 may be notified as a last resort.
            If ticketDetails.ticketCategory1ID > 0 Or ticketDetails.ticketCategory2ID > 0 Then isTicketCategorized = True

            If DEFAULT_LANG = "en" Then
                msg.Message = "Escalation of ticket (#" & ticketID & ")"
            Else
                msg.Message = "Eskalation von Ticket (#" & ticketID & ")"
            End If
            ' The message type follows the escalation level. For example, level 3 gives 19 + 3 =
            ' 22.
            msg.MessageTypeID = 19 + ticketDetails.EscalationLevel

            ' For service tickets, the word is swapped only where it stands between two spaces.
            ' "das Ticket (#" and "Das Ticket '" change, but "zum Ticket: " in the link line stays
            ' as it is because a colon follows the word. The lowercase variant is replaced only in
            ' the internal message, because only the English message contains it.
            If ticketDetails.ticketServiceID > 0 Then
                msg.Message = msg.Message.Replace(" Ticket ", " Serviceticket ")
                msg.Message = msg.Message.Replace(" ticket ", " serviceticket ")
                text = text.Replace(" Ticket ", " Serviceticket ")
                betreff = betreff.Replace(" Ticket ", " Serviceticket ")
            End If

            ' This flag lets the supporter and group stages send mail even when general escalation
            ' mailing is off. It becomes true only at level 4 or 5, and only when mailing or extra
            ' email is active and both extra-notification switches are set.
            Dim isSpecialNotification As Boolean = False
            If (esc_MailingFlag Or EXTRA_NOTIF_EMAIL_ACTIVE) And esc_ExtraNotifFlag And EXTRA_NOTIF_SUPPORTER_ACTIVE Then
                If ticketDetails.EscalationLevel = "4" Or ticketDetails.EscalationLevel = "5" Then isSpecialNotification = True
            End If

            If ticketDetails.ticketServiceID > 0 Then
                ' The result maps each escalation group to a Hashtable of its users. The loops
                ' below read group.Value and then each User from that inner table.
                Dim escalationGroups As Hashtable = sqlClientModule.getServiceEscalationGroups(ticketDetails.ticketServiceID, CInt(ticketDetails.EscalationLevel))

                If escalationGroups.Count > 0 Then
                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Für dieses Serviceticket gibt es Eskalationsgruppen für Escalationlevel " & ticketDetails.EscalationLevel
                    WriteLog(lo)

                    Dim grp As DictionaryEntry
                    ' In this service branch, mail depends only on each user's own sendmail
                    ' setting. esc_MailingFlag and the special-notification flag are not checked
                    ' here. No master, basket or extra-rule recipients are added for service
                    ' tickets.
                    For Each grp In escalationGroups

                        Dim arrSup As Hashtable
                        arrSup = grp.Value
                        Dim sup As DictionaryEntry
                        For Each sup In arrSup
                            currentUser = CType(sup.Value, User)

                            If currentUser.sendmail = True Then
                                WriteLog("[" & Now() & "]" & vbTab & "Verschicke Email an Supporter (über Eskalationsgruppen): [" & currentUser.Email & "]...")

                                If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                    SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                    SupporterListe.Add(currentUser.Email, currentUser)
                                Else
                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                End If
                            Else
                                WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket (über Eskalationsgruppen)): Eine Email an den Supporter:[" & currentUser.Email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde.")
                            End If

                            ' Every group member receives the internal message, including users
                            ' whose email delivery is switched off.
                            msg.toUser(currentUser.UserID)
                        Next
                    Next
                Else
                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Für dieses Serviceticket wurde keine Eskalationsgruppen für EskLvl " & ticketDetails.EscalationLevel & " gesetzt!")
                End If

            Else
                ' Assigned supporters take precedence. Groups, categories and right 26 are
                ' consulted only when the ticket has no supporter at all.
                If ticketDetails.Supporters.Count > 0 Then
                    ' If neither general mailing nor the special notification applies, the
                    ' assigned supporters are skipped entirely, and none of them is added to the
                    ' internal message.
                    If esc_MailingFlag Or isSpecialNotification Then
                        Dim sup As DictionaryEntry
                        For Each sup In ticketDetails.Supporters
                            currentUser = CType(sup.Value, User)

                            If currentUser.sendmail = True Then
                                ' This logs the case where mail goes out only because of the
                                ' level-4/5 special rule.
                                If esc_MailingFlag = False And isSpecialNotification = True Then
                                    lo = "[" & Now() & "]" & vbTab & "Besondere E-Mail-Benachrichtigung: ..."
                                    WriteLog(lo)
                                End If

                                If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                    ' Only this path checks whether the send succeeded. A failed
                                    ' address is not recorded in the table, so a later stage, such
                                    ' as the basket list, may try that address again.
                                    Dim succFlag As Boolean = SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                    If succFlag = True Then
                                        SupporterListe.Add(currentUser.Email, currentUser)
                                        lo = "[" & Now() & "]" & vbTab & "Eskalations-Benachrichtigung an Supporter [ " & currentUser.Name & " <" & currentUser.Email & ">] wurde gesendet"
                                    Else
                                        lo = "[" & Now() & "]" & vbTab & "Eskalations-Benachrichtigung an Supporter [ " & currentUser.Name & " <" & currentUser.Email & ">] konnte nicht gesendet werden"
                                    End If
                                    WriteLog(lo)
                                Else
                                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an Supporter [ " & currentUser.Name & " <" & currentUser.Email & ">] wurde schon verschickt!"
                                    WriteLog(lo)
                                End If

                            Else
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an den Supporter [ " & currentUser.Name & " <" & currentUser.Email & ">] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde."
                                WriteLog(lo)
                            End If
                            ' Supporters are added to the internal message whether or not a mail
                            ' was sent to them.
                            msg.toUser(currentUser.UserID)
                        Next
                    End If
                Else
                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Kein Supporter gefunden!"
                    WriteLog(lo)

                    ' Group members are used only for tickets without assigned supporters. Setting
                    ' isAssignedToGroup stops the category fallback below from running.
                    If ticketDetails.Groups.Count > 0 Then
                        isAssignedToGroup = True

                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Für dieses Ticket wurden Gruppe(n) gesetzt: [" & ticketDetails.getGroupNames & "]"
                        WriteLog(lo)
                        Dim grp As DictionaryEntry
                        For Each grp In ticketDetails.Groups
                            Dim arrSup As Hashtable
                            arrSup = grp.Value
                            Dim sup As DictionaryEntry
                            For Each sup In arrSup
                                currentUser = CType(sup.Value, User)
                                ' Sending requires the general mailing flag or the special rule,
                                ' plus the user's own sendmail setting. The internal message at
                                ' the end of the loop reaches every group member regardless of
                                ' either condition.
                                If (esc_MailingFlag Or isSpecialNotification) And currentUser.sendmail Then
                                    If esc_MailingFlag = False And isSpecialNotification = True Then
                                        WriteLog("[" & Now() & "]" & vbTab & "Besondere E-Mail-Benachrichtigung: ...")
                                    End If
                                    WriteLog("[" & Now() & "]" & vbTab & "Verschicke Email an Supporter (über Gruppe): [" & currentUser.Email & "]...")

                                    If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                        SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                        SupporterListe.Add(currentUser.Email, currentUser)
                                    Else
                                        WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                    End If
                                Else
                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket (über Gruppe)): Eine Email an den Supporter:[" & currentUser.Email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde.")
                                End If
                                msg.toUser(currentUser.UserID)
                            Next
                        Next
                    Else
                        WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Für dieses Ticket wurde keine Gruppe gesetzt!")
                        isAssignedToGroup = False
                    End If

                    If isAssignedToGroup = False Then
                        ' Category supporters are reached only when the ticket has neither
                        ' assigned supporters nor groups.
                        If ticketDetails.CategorySupporters.Count > 0 Then
                            Dim sup As DictionaryEntry
                            For Each sup In ticketDetails.CategorySupporters
                                currentUser = CType(sup.Value, User)
                                ' Unlike the supporter and group stages, this stage ignores the
                                ' special-notification flag. A category supporter gets neither
                                ' mail nor an internal message unless general mailing is on.
                                If esc_MailingFlag Then
                                    If currentUser.sendmail Then
                                        'Ja, verschicke Email-Benachrichtigungen.
                                        If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                            lo = "[" & Now() & "]" & vbTab & "Verschicke Email an Supporter(über Kategorie): [" & currentUser.Email & "]..."
                                            WriteLog(lo)
                                            SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                            SupporterListe.Add(currentUser.Email, currentUser)
                                        Else
                                            WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                        End If

                                    End If
                                    msg.toUser(currentUser.UserID)
                                End If
                            Next
                        Else
                            lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Keine Benutzer über Kategorien gefunden!"
                            WriteLog(lo)

                            ' The right-26 fallback runs only when nothing else matched and the
                            ' ticket has no category. A categorized ticket whose categories yield
                            ' no supporters notifies nobody at this stage.
                            If isTicketCategorized = False Then
                                'Ticket ist nicht kategorisiert, bearbeite nur dann die Supporter über <hm_GroupRights.right_id = 26.
                                If esc_MailingFlag Then
                                    ' DISTINCT collapses users who hold the right through several
                                    ' groups. Deleted and blocked users are excluded, and the
                                    ' results are ordered by name.
                                    sql = "SELECT DISTINCT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.sendEmail FROM hm_Users  INNER JOIN hm_UserGroups ON hm_Users.user_id = hm_UserGroups.user_id INNER JOIN hm_GroupRights ON hm_UserGroups.group_id = hm_GroupRights.group_id WHERE hm_GroupRights.right_id = 26 And hm_Users.Deleted <> 1 And hm_Users.block = 0 ORDER BY hm_Users.name"

                                    command = New OleDbCommand(sql, sqlConn)
                                    readerEmpf = command.ExecuteReader

                                    If readerEmpf.HasRows Then
                                        lo = "[" & Now() & "]" & vbTab & "Verschicke Email an alle Benutzer, die das Recht <Tickets bearbeiten> und die Einstellung <Erhält Email = Ja> haben ..."
                                        WriteLog(lo)

                                        While readerEmpf.Read
                                            currentUser = New User
                                            ' The null helpers run before the conversions, so
                                            ' empty columns do not raise errors here. A nonzero
                                            ' sendEmail value converts to True.
                                            currentUser.UserID = CInt(CheckNullString(readerEmpf("user_id")))
                                            currentUser.Email = CheckNullString(readerEmpf("email"))
                                            currentUser.Name = CheckNullString(readerEmpf("name"))

                                            currentUser.sendmail = CBool(CheckNullNumber(readerEmpf("sendEmail")))

                                            If currentUser.sendmail = True Then
                                                lo = "[" & Now() & "]" & vbTab & "Verschicke Email an: [" & currentUser.Email & "]..."
                                                WriteLog(lo)

                                                If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                                    SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                                    SupporterListe.Add(currentUser.Email, currentUser)
                                                Else
                                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                                End If
                                            Else
                                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an den Supporter:[" & currentUser.Email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde."
                                                WriteLog(lo)
                                            End If
                                            ' Every user holding the right is added to the
                                            ' internal message, even when their mail is
                                            ' suppressed.
                                            msg.toUser(currentUser.UserID)
                                        End While

                                    Else
                                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Keine Benutzer, die das Recht <Tickets bearbeiten> haben, gefunden!"
                                        WriteLog(lo)
                                    End If

                                    readerEmpf.Close()
                                End If
                            Else
                                'Das Ticket ist kategorisiert, aber der Supporter ist nicht kategorisiert.
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Das Ticket ist kategorisiert. Keine Benachrichtigung von Supporter mit dem Recht <Tickets bearbeiten> wird durchgeführt!"
                                WriteLog(lo)
                            End If
                        End If
                    End If
                End If

                ' The master address receives mail only when both general mailing and the master
                ' flag are on. It is never added to the internal message, since it has no real
                ' user ID.
                If esc_MailingFlag And esc_Mail2MasterFlag Then
                    lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Grundsätzliche E-Mail-Benachrichtigung ist aktiv - verschicke Email an 'Grundsaetzliche E-Mail-Benachrichtigung': [" & esc_MasterMailAddr & "]"
                    WriteLog(lo)

                    currentUser = New User
                    currentUser.UserID = 0
                    currentUser.Email = esc_MasterMailAddr
                    currentUser.Name = "Administrator"
                    ' The table check still applies, so a master address that matches a
                    ' supporter's address is mailed only once.
                    currentUser.sendmail = esc_Mail2MasterFlag

                    If SupporterListe.ContainsKey(currentUser.Email) = False Then
                        SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                        SupporterListe.Add(currentUser.Email, currentUser)
                    Else
                        WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                    End If
                End If

                'Benutzer mit diesem Ticket in der Merkliste benachrichtigen.
                If esc_Mail2TicketBasketFlag = True Then

                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Zusätzliche E-Mail-Benachrichtigung an Benutzer mit diesem Ticket in der Merkliste")

                    ' The ticket ID is concatenated into the SQL as a number. DISTINCT keeps one
                    ' row per user even if the ticket appears in their basket more than once.
                    sql = "SELECT DISTINCT U.name, U.email, U.sendEmail , U.user_id " &
                    " FROM hm_Users U" &
                    " INNER JOIN hm_TicketBasket TB ON U.user_id = TB.UserID" &
                    " WHERE TB.TicketID = " & ticketID &
                    " ORDER BY name"

                    command = New OleDbCommand(sql, sqlConn)
                    readerToCC = command.ExecuteReader


                    If readerToCC.HasRows Then

                        While readerToCC.Read

                            currentUser = New User

                            ' These columns are converted directly, without the null helpers used
                            ' elsewhere. A DBNull user_id or sendEmail therefore throws, the outer
                            ' Catch handles it, and the remaining stages and msg.save are skipped.
                            currentUser.UserID = CInt(readerToCC("user_id"))
                            currentUser.sendmail = CBool(readerToCC("sendEmail"))
                            currentUser.Email = CheckNullString(readerToCC("email"))
                            currentUser.Name = CheckNullString(readerToCC("name"))
                            currentUser.language_type = "de"

                            ' Basket users are mailed only under general mailing, not under the
                            ' special rule.
                            If esc_MailingFlag And currentUser.sendmail Then
                                lo = "[" & Now() & "]" & vbTab & "Verschicke Email an Supporter(aus TicketMerkliste): [" & currentUser.Name & "]..."
                                WriteLog(lo)

                                If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                    SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                    SupporterListe.Add(currentUser.Email, currentUser)
                                Else
                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                End If
                            Else
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket(über Gruppe)): Eine Email an den Supporter:[" & currentUser.Name & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde."
                                WriteLog(lo)
                            End If
                            ' Basket users join the internal message only when general mailing is
                            ' on, independent of their own sendmail setting.
                            If esc_MailingFlag Then msg.toUser(currentUser.UserID)

                        End While

                    End If
                    readerToCC.Close()

                End If

                ' This repeats the special-notification test without the
                ' EXTRA_NOTIF_SUPPORTER_ACTIVE switch. So the extra addresses and group can be
                ' notified at level 4 or 5 even when supporters were not notified specially.
                If (esc_MailingFlag Or EXTRA_NOTIF_EMAIL_ACTIVE) And esc_ExtraNotifFlag = True Then
                    If ticketDetails.EscalationLevel = "4" Or ticketDetails.EscalationLevel = "5" Then

                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Besondere E-Mail-Benachrichtigung ist aktiv."
                        WriteLog(lo)
                        ' The setting is expected in the form "addresses:groupID". For example,
                        ' "A;B:7" gives the address list "A;B" and group 7. A value without a
                        ' colon leaves no sArr(1), and a non-numeric group part fails in CInt.
                        ' Both errors end in the outer Catch.
                        sArr = Split(getExtraEmail(ticketPrioID, ticketDetails.EscalationLevel), ":")
                        extraEmail = CStr(sArr(0))
                        extraGroup = CInt(CStr(sArr(1)))

                        If DEBUG_MODE Then
                            lo = "[" & Now() & "] " & vbTab & "(DEBUG,sendEmailForTicket):  extraEmail: " & extraEmail
                            WriteLog(lo)
                        End If

                        If extraEmail <> "" Then
                            ' A list with a trailing semicolon, such as "A;B;", splits into three
                            ' parts. The empty last part is skipped by the check below.
                            If InStr(1, extraEmail, ";") > 0 Then
                                'Supporter sind mehrre:
                                cc = Split(extraEmail, ";")
                                For i = LBound(cc) To UBound(cc)
                                    currentUser = New User

                                    ' Extra addresses are treated as pseudo-users with ID 0 and
                                    ' are never added to the internal message. Only email goes to
                                    ' them, and they are not tested against a sendmail setting.
                                    currentUser.UserID = 0
                                    currentUser.sendmail = True
                                    currentUser.Email = cc(i)
                                    currentUser.Name = ""
                                    currentUser.language_type = "de"

                                    If currentUser.Email <> "" Then

                                        If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                            SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                            SupporterListe.Add(currentUser.Email, currentUser)
                                            lo = "[" & Now() & "]" & vbTab & "Email an eingetragene Adresse (über <Besondere Eskalationsregel>): [" & currentUser.Email & "] wurde verschickt."
                                            WriteLog(lo)
                                        Else
                                            WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                        End If

                                    End If
                                Next
                            Else
                                ' Without a semicolon, the whole string is one address. It is
                                ' already known to be non-empty at this point.
                                currentUser = New User

                                currentUser.UserID = 0
                                currentUser.sendmail = True
                                currentUser.Email = extraEmail
                                currentUser.Name = ""
                                currentUser.language_type = "de"

                                If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                    SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                    SupporterListe.Add(currentUser.Email, currentUser)
                                    lo = "[" & Now() & "]" & vbTab & "Email an eingetragene Adresse (über <Besondere Eskalationsregel>): [" & extraEmail & "] wurde verschickt."
                                    WriteLog(lo)
                                Else
                                    WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                End If
                            End If
                        End If

                        'Gruppe
                        If CStr(extraGroup) <> "" Then
                            ' The group ID is concatenated into the SQL. Blocked and deleted
                            ' members are excluded, and DISTINCT removes duplicate rows.
                            sql = "SELECT DISTINCT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.sendEmail, hm_Groups.name as GrpName " &
                                "FROM hm_UserGroups INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id " &
                                "INNER JOIN hm_Groups ON hm_UserGroups.group_id = hm_Groups.group_id " &
                                "WHERE hm_Users.block = 0 AND hm_Users.Deleted <> 1 " &
                                "AND hm_UserGroups.group_id = " & CStr(extraGroup) & " ORDER BY name"

                            command = New OleDbCommand(sql, sqlConn)
                            readerGroup = command.ExecuteReader

                            If readerGroup.HasRows Then

                                While readerGroup.Read

                                    currentUser = New User

                                    currentUser.UserID = CInt(CheckNullString(readerGroup("user_id")))
                                    currentUser.sendmail = CBool(CheckNullNumber(readerGroup("sendEmail")))
                                    currentUser.Email = CheckNullString(readerGroup("email"))
                                    currentUser.Name = CheckNullString(readerGroup("name"))
                                    currentUser.language_type = "de"

                                    ' Members of the extra group are mailed when either general
                                    ' mailing or extra email is active and their own sendmail flag
                                    ' is set.
                                    If (esc_MailingFlag Or EXTRA_NOTIF_EMAIL_ACTIVE) And currentUser.sendmail Then
                                        lo = "[" & Now() & "]" & vbTab & "Verschicke Email an Supporter(über <Besondere Eskalationsregel>): [" & currentUser.Email & "]..."
                                        WriteLog(lo)

                                        If SupporterListe.ContainsKey(currentUser.Email) = False Then
                                            SendEmail(currentUser.Email, currentUser.Name, betreff, text, Nothing, Nothing)
                                            SupporterListe.Add(currentUser.Email, currentUser)
                                            lo = "[" & Now() & "]" & vbTab & "Email an eingetragene Adresse (über <Besondere Eskalationsregel>): [" & extraEmail & "] wurde verschickt."
                                            WriteLog(lo)
                                        Else
                                            WriteLog("[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Eine Email an:[" & currentUser.Email & "] wurde schon verschickt!")
                                        End If

                                    Else
                                        lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket(über <Besondere Eskalationsregel>)): Eine Email an den Supporter:[" & currentUser.Email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde."
                                        WriteLog(lo)
                                    End If
                                    ' The internal message for extra-group members depends only on
                                    ' the two activation flags, not on the user's sendmail
                                    ' setting.
                                    If (esc_MailingFlag Or EXTRA_NOTIF_EMAIL_ACTIVE) Then msg.toUser(currentUser.UserID)

                                End While
                            Else
                                lo = "[" & Now() & "]" & vbTab & "(INFO,sendEmailForTicket): Es konnte keine Supporter über Gruppe in <Besondere Eskalationsregel> ermittelt werden!"
                                WriteLog(lo)

                            End If
                            readerGroup.Close()
                        End If
                    End If
                End If

            End If

            ' The internal message is saved once, with every recipient gathered by the stages
            ' above. Any exception before this point skips the save, although mails that were
            ' already sent stay sent.
            msg.save()


        Catch ex As Exception
            ' The VB Err object mirrors the caught exception. The error is only logged and is not
            ' rethrown, so the caller cannot tell that the notice was incomplete.
            lo = "[" & Now() & "] " & vbTab & "(ERROR,sendEmailForTicket): " & Err.Number() & ", " & Err.Description
            WriteLog(lo)

        Finally
            ' A reader stays Nothing if its query never ran. Readers already closed on the normal
            ' path can be closed again here without error. This also releases a reader left open
            ' when an exception interrupted a loop.
            If readerEmpf IsNot Nothing Then readerEmpf.Close()
            If readerToCC IsNot Nothing Then readerToCC.Close()
            If readerGroup IsNot Nothing Then readerGroup.Close()
        End Try

    End Sub


End Module
