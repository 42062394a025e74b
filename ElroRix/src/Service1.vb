' Runs a Windows service whose rounds read the configuration, close tickets by REST request,
' create tickets from templates, run escalation and auto-acknowledge, and then work through the
' mail accounts. For each account, the round copies that account's settings into shared module
' globals and then calls CheckImapSrv or CheckPOP3Srv, so those globals must be set before the
' check call. The shared flag ISRUNNING keeps rounds from overlapping.
' ZeitpunktDesLetztenMailchecks and CHECKINTERVAL together decide whether a timer round checks
' mail at all. OnStop writes a stop marker and closes the connections.
Imports System.ServiceProcess
Imports System.Threading.Thread
Imports System.Threading

''' <summary>
''' Windows service: OnStart runs one full round at once, then mainTimer repeats the round every 60
''' seconds, the interval set in the designer. The timer is held while OnStart runs and started at its end.
''' </summary>
Public Class Service1

    ''' <summary>
    ''' The timer is switched off first so that Elapsed cannot start a second round while this
    ''' startup round is still working.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Me.mainTimer.Enabled = False
        helpFunctions.WriteLog("ElroRix [v6.54] wird gestartet ...")
        ' The parameter lines below are written after readConfig, so they log the configuration as
        ' it was loaded at start.
        helpFunctions.readConfig()
        helpFunctions.WriteLog(" INFO - Folgende Parameter wurden ermittelt:")
        helpFunctions.WriteLog(" -> SERVICE_ACTIVE:" & vbTab & vbTab & "[" & SERVICE_ACTIVE & "]")
        helpFunctions.WriteLog(" -> DB_TYPE:" & vbTab & vbTab & vbTab & "[" & DB_TYPE & "]")
        helpFunctions.WriteLog(" -> DB_USER:" & vbTab & vbTab & vbTab & "[" & DB_USER & "]")
        ' The database password is never written to the log; the line holds only a fixed mask.
        helpFunctions.WriteLog(" -> DB_PWD:" & vbTab & vbTab & vbTab & "[****]")
        helpFunctions.WriteLog(" -> DB_HOST:" & vbTab & vbTab & vbTab & "[" & DB_HOST & "]")
        helpFunctions.WriteLog(" -> DB_NAME:" & vbTab & vbTab & vbTab & "[" & DB_NAME & "]")
        helpFunctions.WriteLog(" -> DB_PORT:" & vbTab & vbTab & vbTab & "[" & DB_PORT & "]")
        helpFunctions.WriteLog(" -> POP3_USESSL:" & vbTab & vbTab & vbTab & "[" & POP3_SSL & "]")
        helpFunctions.WriteLog(" -> POP3_SECURE_CONNECTION:" & vbTab & "[" & POP3_SECURE_CONNECTION & "]")
        helpFunctions.WriteLog(" -> CHECKINTERVAL:" & vbTab & "[" & MainModule.CHECKINTERVAL.ToString & "]")
        helpFunctions.WriteLog(" -> DEFAULT_DESIRE4TICKETS:" & vbTab & "[" & MainModule.DEFAULT_DESIRE & "]")
        helpFunctions.WriteLog(" -> MAILDOMAIN:" & vbTab & vbTab & "[" & MAILDOMAIN & "]")
        helpFunctions.WriteLog(" -> MAIL.DLL - Lizenz-Status:" & vbTab & "[" & helpFunctions.GetLicenseStatus() & "]")
        helpFunctions.WriteLog(" -> Brivafen-ADMIN:" & vbTab & vbTab & "[" & FAILED_SMTP_TO & "]")
        ' The result of this test is only logged; startup continues whether it passes or fails.
        If testGetDesireTimeWithSupportTimes() Then
            helpFunctions.WriteLog(" INFO - Fälligkeitstest bestanden ", True)
        Else
            helpFunctions.WriteLog(" INFO - FälligkeitsZeitTests NICHT bestanden ", True)
        End If
        CloseTicketRESTRequest()
        ' The test mail goes out only in DEBUG_MODE.
        If DEBUG_MODE Then SendTestMail()
        ' A missing write permission on the upload directory is reported to the admin and logged,
        ' but startup goes on. Each timer round repeats the same check.
        If Not mailClientModule.checkWritePermission(MainModule.HM_UPLOAD_DIR_2) Then
            SendEmail2AdminError("Das Uploadverzeichnis [" & MainModule.HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.")
            helpFunctions.WriteLog(" ERROR - Das Uploadverzeichnis [" & MainModule.HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.", True)
        End If
        ' An sqlsrv setup with an empty password is only reported by mail; the service still
        ' starts.
        If DB_TYPE = "sqlsrv" And DB_PWD = "" Then
            SendEmail2AdminError("Kein DBPasswort übergeben. Bitte Konfiguration prüfen.")
        End If

        ' The start marker "1" is written only if a connection opens, and the connection is closed
        ' right after. OnStop writes "0" as the matching stop marker.
        If CreateSQLConnection() Then
            saveServiceInfoInDB("1") 'write starttime...
            CloseSQLConnection()
        End If
        ' The Active Directory user sync runs only when SERVICEUPDATEDATA is non-empty.
        If SERVICEUPDATEDATA <> "" Then
            ActiveDirectory.UpdateUserData()
        End If
        ' Templates, escalation and auto-acknowledge run before any mail work and regardless of
        ' SERVICE_ACTIVE.
        Template2TicketModule.CreateTicketsFromTemplates()
        EscalationModule.startEscalation()
        AutoAcknowledge.CheckTickets4Accept()
        ' With SERVICE_ACTIVE false, no mailbox is checked; only tokens are generated for the mail
        ' addresses.
        If SERVICE_ACTIVE Then
            'jetzt starten wir ggf. den Mailchecker

            fillMaillAccountsArray(False)
            Dim CurrentMailAccount As MailAccount
            For Each CurrentMailAccount In MainModule.MAILACCOUNTS
                ' The loop stops at the first Nothing entry, so no entry after such a gap is
                ' checked.
                If IsNothing(CurrentMailAccount) Then Exit For

                ' Each account overwrites the globals left by the one before. Every setting used
                ' by the check must therefore be copied here before the check call.
                POP3_SRV = CurrentMailAccount.MailServer
                POP3_USR = CurrentMailAccount.MailUser
                POP3_PWD = CurrentMailAccount.MailPassword
                DEFAULT_CAT = CurrentMailAccount.CategoryID
                DEFAULT_GROUP = CurrentMailAccount.GroupID
                DEFAULT_SUPPORTER = CurrentMailAccount.SupporterID
                DEFAULT_CONTACT = CurrentMailAccount.ContactID
                POP3_LEAVE_MSG = CurrentMailAccount.LeaveMessages
                ' replyname and replyaddress replace the sender globals only when they are
                ' non-empty. Example: if account A sets replyname "Support" and account B leaves
                ' it empty, B's check still runs with "Support" as SMTP_FROM_NAME.
                If CurrentMailAccount.replyname <> "" Then
                    SMTP_FROM_NAME = CurrentMailAccount.replyname
                    POP3_USR_NAME = CurrentMailAccount.replyname
                End If
                If CurrentMailAccount.replyaddress <> "" Then
                    SMTP_FROM = CurrentMailAccount.replyaddress
                    POP3_USR_EMAIL = CurrentMailAccount.replyaddress
                End If
                MAILDOMAIN = CurrentMailAccount.MailDomain
                POP3_SECURE_CONNECTION = CurrentMailAccount.SecureConnection
                REPLAY_TO_SENDER_ACTIVE = CurrentMailAccount.ResponseToSender
                M2T_REPLYMAILTEMPLATEID = CurrentMailAccount.replymailtemplateid
                CATFORSENDER = CurrentMailAccount.CatForSender
                CHECKAUTOREPLYS = CurrentMailAccount.checkAutoReplys
                USEIFRAME = CurrentMailAccount.UseIFrame
                M2T_TICKETEDITONLY = CurrentMailAccount.TicketEditOnly
                M2T_SUBJECTFILTER = CurrentMailAccount.subjectfilter
                TICKETTYPEID = CurrentMailAccount.TicketTypeID
                MANDANTENID = CurrentMailAccount.MandantenID
                M2T_REPLYTPL4TICKETEDITONLY = CurrentMailAccount.ReplyTpl4TicketEditOnly
                MAILDOMAIN_KEEPINBOX = CurrentMailAccount.MaildomainKeepInbox
                helpFunctions.WriteLog(" INFO - Postfach mit folgenden Parametern wird geprüft: ")
                helpFunctions.WriteLog(" -> POP3_SRV:" & vbTab & vbTab & vbTab & "[" & POP3_SRV & "]")
                helpFunctions.WriteLog(" -> POP3_USR:" & vbTab & vbTab & vbTab & "[" & POP3_USR & "]")
                ' OAuth accounts log ClientID and TenantID in place of the password. Other
                ' accounts log only the password length.
                If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then
                    helpFunctions.WriteLog(" -> ClientID:" & vbTab & vbTab & vbTab & "[" & CurrentMailAccount.ClientID & "]")
                    helpFunctions.WriteLog(" -> TenantID:" & vbTab & vbTab & vbTab & "[" & CurrentMailAccount.TenantID & "]")

                Else
                    helpFunctions.WriteLog(" -> POP3_PWD:" & vbTab & vbTab & vbTab & "[*Geheim*] " & " Länge: " & POP3_PWD.Length & " Zeichen")
                End If
                helpFunctions.WriteLog(" -> POP3_LEAVE_MSG:" & vbTab & vbTab & "[" & POP3_LEAVE_MSG.ToString & "]")
                helpFunctions.WriteLog(" -> DEFAULT_GROUP_ID:" & vbTab & vbTab & "[" & DEFAULT_GROUP & "]")
                helpFunctions.WriteLog(" -> DEFAULT_CAT_ID:" & vbTab & vbTab & "[" & DEFAULT_CAT & "]")
                helpFunctions.WriteLog(" -> DEFAULT_SUPPORTER_ID:" & vbTab & "[" & DEFAULT_SUPPORTER & "]")
                helpFunctions.WriteLog(" -> DEFAULT_CONTACT_ID:" & vbTab & "[" & DEFAULT_CONTACT & "]")

                helpFunctions.WriteLog(" -> TicketTypeID:" & vbTab & "[" & TICKETTYPEID & "]")
                helpFunctions.WriteLog(" -> MandantenID:" & vbTab & "[" & MANDANTENID & "]")
                ' In this startup loop the OAUTH globals are set only for MSOfficeOAuth accounts.
                ' A plain account therefore keeps the values of an earlier OAuth account, whereas
                ' the timer loop sets them for every account.
                If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then
                    OAUTH_CLIENTID = CurrentMailAccount.ClientID
                    OAUTH_TENANTID = CurrentMailAccount.TenantID
                    helpFunctions.WriteLog(" -> ClientID:" & vbTab & "[" & OAUTH_CLIENTID & "]")
                    helpFunctions.WriteLog(" -> TenantID:" & vbTab & "[" & OAUTH_TENANTID & "]")

                End If


                ' CONNECTIONTYPE is one global rather than an account field, so every account in a
                ' round uses the same protocol. ISRUNNING is tested for each account, and a true
                ' value skips only that account's check.
                If Not ISRUNNING Then
                    If CONNECTIONTYPE = "IMAP" Then
                        CheckImapSrv()
                    Else
                        CheckPOP3Srv()
                    End If

                Else
                    helpFunctions.WriteLog(" INFO - Ein Durchlauf läuft noch, diese Runde aussetzen... ", True)
                End If
            Next
        Else
            'Dropping tokens only, no check Mails
            generateTokensForMailaddresses()
        End If
        ' The timer starts only once the whole first round has ended.
        Me.mainTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' The timer is stopped first so that no new round begins during shutdown.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Me.mainTimer.Enabled = False
        Try
            ' The stop marker is written only if a connection can be opened, but the close and
            ' disconnect calls below run either way.
            If CreateSQLConnection() Then saveServiceInfoInDB("0") 'write stopptime...
            helpFunctions.WriteLog(" INFO - Der Dienst wird beendet. Warte 3 Sekunden, bis alle Verbindungen geschlossen werden ...")
            ' This is a fixed three-second pause before connections close; it does not wait for
            ' ISRUNNING to clear.
            Threading.Thread.Sleep(3000)
            CloseSQLConnection()
            DisconnectPOP3Srv()
            DisconnectIMAPSrv()
            CleanAttachDirectory()
        Catch ex As Exception
            ' Any exception in the shutdown steps is logged, and the steps after the failing one
            ' are skipped.
            helpFunctions.WriteLog(" ERROR - Fehler beim Beenden vom Service: " & ex.Message)
        Finally
            ' The end message is written in every case, even after an exception.
            helpFunctions.WriteLog("ElroRix wurde beendet.")
        End Try
    End Sub

    ''' <summary>
    ''' A tick that finds ISRUNNING true skips the whole round. VB names are not case-sensitive, so
    ''' isrunning and ISRUNNING are the same variable. StartzeitDerServiceRunde is the reference
    ''' time for the interval check below.
    ''' </summary>
    Private Sub mainTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles mainTimer.Elapsed
        If Not ISRUNNING Then
            StartzeitDerServiceRunde = DateTime.Now
            isrunning = True
            ' The configuration is re-read each round, so changed settings take effect without
            ' restarting the service.
            helpFunctions.readConfig()
            CloseTicketRESTRequest()

            If Not mailClientModule.checkWritePermission(MainModule.HM_UPLOAD_DIR_2) Then
                SendEmail2AdminError("Das Uploadverzeichnis [" & MainModule.HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.")
                helpFunctions.WriteLog(" ERROR - Das Uploadverzeichnis [" & MainModule.HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.", True)
            End If
            If SERVICEUPDATEDATA <> "" Then
                ActiveDirectory.UpdateUserData()
            End If
            ' The ticket list cache is pruned only in timer rounds, not in OnStart.
            RemoveOlderEntriesFromTicketListCache()
            CreateTicketsFromTemplates()
            EscalationModule.startEscalation()
            AutoAcknowledge.CheckTickets4Accept()
            'und weiter gehts 

            If SERVICE_ACTIVE Then
                'jetzt starten wir ggf. den Mailchecker
                If MainModule.CHECKINTERVAL > 1 Then

                    ' ZeitpunktDesLetztenMailchecks moves only after a check, so the minutes count
                    ' from that check. With CHECKINTERVAL 5 and rounds one minute apart the mail
                    ' check runs on the fifth round.
                    MinutenSeitLetztenMailcheck = DateDiff(DateInterval.Minute, ZeitpunktDesLetztenMailchecks, StartzeitDerServiceRunde)
                    ' With CHECKINTERVAL at 1 or less, every round checks mail. Otherwise the
                    ' round checks mail only once the minutes since the last check reach the
                    ' interval.
                    If MinutenSeitLetztenMailcheck < MainModule.CHECKINTERVAL Then
                        If DEBUG_MODE Then helpFunctions.WriteLog("... noch kein Mailcheck ")
                        CheckMails = False
                    Else
                        If DEBUG_MODE Then helpFunctions.WriteLog("... Mailcheck !!")
                        CheckMails = True
                    End If
                Else
                    If DEBUG_MODE Then helpFunctions.WriteLog("Keine besondere MailcheckDefinition ")
                    CheckMails = True
                End If

                If CheckMails Then
                    If DEBUG_MODE Then helpFunctions.WriteLog(".... Mailcheck wird ausgeführt... ")
                    ' The account list is rebuilt on each checking round, so account changes apply
                    ' on the next check.
                    fillMaillAccountsArray(False)
                    Dim CurrentMailAccount As MailAccount
                    For Each CurrentMailAccount In MainModule.MAILACCOUNTS
                        If IsNothing(CurrentMailAccount) Then Exit For
                        POP3_SRV = CurrentMailAccount.MailServer
                        POP3_USR = CurrentMailAccount.MailUser
                        POP3_PWD = CurrentMailAccount.MailPassword
                        DEFAULT_CAT = CurrentMailAccount.CategoryID
                        DEFAULT_GROUP = CurrentMailAccount.GroupID
                        DEFAULT_SUPPORTER = CurrentMailAccount.SupporterID
                        DEFAULT_CONTACT = CurrentMailAccount.ContactID
                        POP3_LEAVE_MSG = CurrentMailAccount.LeaveMessages
                        ' Unlike OnStart, this loop copies TicketTypeID, MandantenID,
                        ' ReplyTpl4TicketEditOnly and the OAuth IDs for every account before
                        ' anything else.
                        TICKETTYPEID = CurrentMailAccount.TicketTypeID
                        MANDANTENID = CurrentMailAccount.MandantenID
                        M2T_REPLYTPL4TICKETEDITONLY = CurrentMailAccount.ReplyTpl4TicketEditOnly
                        OAUTH_CLIENTID = CurrentMailAccount.ClientID
                        OAUTH_TENANTID = CurrentMailAccount.TenantID

                        If CurrentMailAccount.replyname <> "" Then
                            SMTP_FROM_NAME = CurrentMailAccount.replyname
                            POP3_USR_NAME = CurrentMailAccount.replyname
                        End If
                        If CurrentMailAccount.replyaddress <> "" Then
                            SMTP_FROM = CurrentMailAccount.replyaddress
                            POP3_USR_EMAIL = CurrentMailAccount.replyaddress
                        End If
                        MAILDOMAIN = CurrentMailAccount.MailDomain
                        POP3_SECURE_CONNECTION = CurrentMailAccount.SecureConnection
                        REPLAY_TO_SENDER_ACTIVE = CurrentMailAccount.ResponseToSender
                        M2T_REPLYMAILTEMPLATEID = CurrentMailAccount.replymailtemplateid
                        CATFORSENDER = CurrentMailAccount.CatForSender
                        CHECKAUTOREPLYS = CurrentMailAccount.checkAutoReplys
                        USEIFRAME = CurrentMailAccount.UseIFrame
                        M2T_TICKETEDITONLY = CurrentMailAccount.TicketEditOnly
                        M2T_SUBJECTFILTER = CurrentMailAccount.subjectfilter
                        MAILDOMAIN_KEEPINBOX = CurrentMailAccount.MaildomainKeepInbox
                        ' The protocol comes from the global CONNECTIONTYPE, so it is the same for
                        ' every account.
                        If CONNECTIONTYPE = "IMAP" Then
                            CheckImapSrv()
                        Else
                            CheckPOP3Srv()
                        End If
                        ' CheckPOP3Srv and CheckImapSrv clear the flag; the round still runs.
                        isrunning = True
                        ' The timestamp is reset after every account. Its final value is the end
                        ' of the last account's check, and the next interval is counted from
                        ' there.
                        ZeitpunktDesLetztenMailchecks = DateTime.Now
                        MinutenSeitLetztenMailcheck = 0

                    Next
                End If
            Else
                ' Even when mail-to-ticket is off, the mailboxes still get tokens generated.
                helpFunctions.WriteLog("M2T-Funktion nicht aktiv, generiere trotzdem Tokens für die Postfächer")
                generateTokensForMailaddresses()

            End If
            ' The flag is cleared, and the stop time recorded, only when the round reaches its
            ' end.
            isrunning = False
            StoppzeitDerLetztenServiceRunde = DateTime.Now
        Else
            ' A tick that arrives while a round is still running only logs this notice.
            helpFunctions.WriteLog(" INFO - Ein Durchlauf läuft noch, diese Runde aussetzen... ", True)
        End If

    End Sub
End Class
