Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers
Imports Limilabs.Client.IMAP
Imports Limilabs.Client.POP3
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' Polls every configured mailbox over POP3 or IMAP and turns each message into a new ticket or an
''' update to an existing one, then deletes, keeps or moves the message on the server. Main_DBG runs
''' the per-round maintenance calls, loads the account list and copies each account's settings into
''' the public module fields. It then calls CheckPOP3Srv or CheckImapSrv, which open the mail and
''' SQL connections and hand every message to ProcessMail. ProcessMail filters the message, fills a
''' newTicketClass, creates or updates the ticket, and leaves the server-side outcome to
''' DiscardMail, FinishMail or RejectMailForeignDomain, which act through MailOnServer. All state is
''' shared through module fields, including the per-message flags PrioIsSet, SupporterIsSet,
''' DesireDateIsSet and keepMailsBecauseOfServerError, which the loops reset before each message.
''' The account fields must therefore be set before a check routine runs, and the SQL connection
''' must be open before ProcessMail is called.
''' </summary>
Module MainModule

    Public Const MAIL2TICKET_VERSION As String = "v6.54"
    '#Region "Globale Variablen"
    Public EmployeeList As New Hashtable
    Public ProcessedEmployeeList As New Hashtable

    Public connected As Boolean

    Public StartzeitDerServiceRunde As Date
    Public StoppzeitDerLetztenServiceRunde As Date
    Public ZeitpunktDesLetztenMailchecks As Date
    Public ZeitpunktDesLetztenMitarbeiterUpdates As Date

    ''' <summary>
    ''' Gates the extra log lines throughout the module; in Main_DBG it also triggers the test mail
    ''' and the due-date self test.
    ''' </summary>
    Public DEBUG_MODE As Boolean

    Public POP3_SRV As String
    Public POP3_USR As String
    Public DEFAULT_DESIRE As Double
    Public POP3_PWD As String = ""
    Public POP3_USR_EMAIL As String = ""
    Public POP3_USR_REAL_EMAIL As String = ""
    Public POP3_USR_NAME As String = ""
    ''' <summary>
    ''' When True, processed messages stay on the server: IMAP messages are marked seen and moved,
    ''' and their Message-IDs are stored so the database check in ProcessMail skips them on the next
    ''' round; overwritten per account in Main_DBG.
    ''' </summary>
    Public POP3_LEAVE_MSG As Boolean = False
    ''' <summary>
    ''' Only read together with POP3_LEAVE_MSG: if messages are left on the server and this is
    ''' False, the IMAP search is limited to unseen messages.
    ''' </summary>
    Public POP3_GET_READED_MAILS As Boolean = False
    Public M2T_INFORMADMINUNKNOWNSENDER As Boolean = True
    Public POP3_SECURE_CONNECTION As String = ""
    Public POP3_SSL As String = ""
    Public SERVICE_ACTIVE As String = ""
    Public DEFAULT_GROUP As String = ""
    Public DEFAULT_CAT As String = ""
    ''' <summary>
    ''' Per-account default supporter; sender or subject rules may overwrite it while one message is
    ''' processed, so both check loops restore it from a local copy before every message.
    ''' </summary>
    Public DEFAULT_SUPPORTER As String = ""
    Public DEFAULT_CONTACT As String = ""
    Public DB_TYPE As String = ""
    Public DB_USER As String = ""
    Public DB_PWD As String = ""
    Public DB_HOST As String = ""
    Public DB_ADDRESS As String = ""
    Public DB_SERVICENAME As String = ""
    Public DB_NAME As String = ""
    Public DB_PORT As String = ""
    Public DB_USE_OLD_OLEDB As Boolean = False
    Public OAUTH_CLIENTID As String = ""
    Public OAUTH_TENANTID As String = ""
    Public USED_MAILACCOUNT_TO_AUTH As String = ""
    Public SMTP_HOST As String = ""
    Public SMTP_PORT As String = ""
    Public SMTP_FROM As String = ""
    Public SMTPAUTH As String = ""
    Public SMTPSSL As Boolean = False
    Public USETLS12 As Boolean = False
    Public SMTPUSER As String = ""
    Public SMTPPASS As String = ""
    Public SMTP_ACTIVE As Boolean = False
    Public HTTPURL As String = ""
    Public MAILLINK As String = ""
    Public MAILDUEDATE As String = ""
    ''' <summary>
    ''' When non-empty, the sender's address is validated with checkEmailDomain and failing mails go
    ''' to RejectMailForeignDomain; when empty, every sender domain is accepted.
    ''' </summary>
    Public MAILDOMAIN As String = ""
    ''' <summary>
    ''' Decides whether a rejected foreign-domain mail is kept (IMAP: marked seen; POP3: only
    ''' together with POP3_LEAVE_MSG) instead of deleted.
    ''' </summary>
    Public MAILDOMAIN_KEEPINBOX As Boolean = False
    ''' <summary>
    ''' Upload directory; Main_DBG checks it is writable, and with USEIFRAME the HTML body is
    ''' written below it as mails\&lt;id&gt;\mail.html.
    ''' </summary>
    Public HM_UPLOAD_DIR_2 As String = ""
    Public GROUPUPLOADDIR As Boolean = False
    Public SENDATTACHMENTS As Boolean = False
    Public TICKETTYPEID As String = ""
    Public MANDANTENID As String = ""
    Public CATEGORYDEPENDS As String = ""
    Public COSTRATESOURCE As String = ""
    Public USEDEFAULTCOSTGROUP As String = ""
    Public CATEGORY_ESCALATION As String = ""
    Public ESCALATION_DAYS As String = ""
    Public STANDARDPRIORITY As String = ""
    Public ESCALATION_START As String = ""
    Public ESCALATION_STOP As String = ""
    Public ESCALATION_START3 As String = ""
    Public ESCALATION_STOP3 As String = ""
    Public MAIL_CONTACT_ACTIVE As String = ""
    Public MAIL_CONTACT_ONOPEN_ACTIVE As String = ""
    Public MAIL_CONTACT_EDIT_ACTIVE As String = ""
    Public NOTIFYINTERESTUSERS As Boolean = False
    Public MAIL_SUPPORT_ACTIVE As String = ""
    Public MAILSUPPORTCREATEACTIVE As String = ""
    Public MAILSUPPORTCREATESUPPORTER As String = ""
    Public MAILSUPPORTCREATEGROUP As String = ""
    Public MAILSUPPORTCREATECATEGORY As String = ""
    Public MAILSUPPORTCREATEFALLBACK As String = ""
    Public MAILSUPPORTCREATEDEFAULT As String = ""
    Public MAILSUPPORTEDITACTIVE As String = ""
    Public MAILSUPPORTEDITSUPPORTER As String = ""
    Public MAILSUPPORTEDITGROUP As String = ""
    Public CONNECTMAILSUPPORTEDITGROUPIONTYPE As String = ""
    Public MAILSUPPORTEDITCATEGORY As String = ""
    Public MAILSUPPORTEDITFALLBACK As String = ""
    Public MAILSUPPORTEDITDEFAULT As String = ""
    Public MAILSUPPORTEDITLASTUSER As String = ""
    Public REPLAY_TO_SENDER_ACTIVE As String = ""
    Public CATFORSENDER As Boolean = False
    Public M2T_REPLYJUST2CONTACTS As Boolean = False
    Public M2T_SUBJECTFILTER As Boolean = False
    Public CHECKAUTOREPLYS As Boolean = False
    Public REPLAY_SUBJECT As String = ""
    Public REPLY_SUBJECT_DEFAULT As String = "Ihre Mail wurde im Ticketsystem gespeichert als Ticket"
    Public DONTSENTDATATOCONTACT As String = ""
    Public M2T_CHECKMAILBODY As String = ""
    Public HMCOMPANY As String
    Public CHECKFORMAILLOOP As Boolean
    Public sqlConn As OleDbConnection
    Public ADDMAILASDOCUMENT As Boolean = False
    Public M2T_REPLYMAILTEMPLATEID As Integer = 0

    Public Const HM_TEMPLATE_RESPONSE As String = "M2T-Templates\M2T_Notification.tpl"
    Public Const HM_TEMPLATE_RESPONSE_EXAMPLE As String = "M2T-Templates\M2T_Notification_example.tpl"

    Public Const DEF_USER_ID As Integer = 1
    Public Const DEF_USER_NAME As String = "admin"
    Public Const DEF_PUBLISHED As Integer = 1

    Public Const DEF_EXPENSE As Integer = 0

    Public Const DEF_ONHOLD As String = "NULL"

    Public Const DEF_REFERENCE As String = "NULL"


    Public Const DEF_STATUS_ID As Integer = 17
    Public Const REOPENED_STATUS_ID As Integer = 6
    Public Const DEF_UPDATE_STATUS_ID As Integer = 2


    Public Const TMP_ATTACH_DIR As String = "Attachments"
    Public Const HM_UPLOAD_DIR As String = "upload"
    Public Const HM_LOG_DIR As String = "Logs"

    ''' <summary>
    ''' Target folder for the .eml copies written by SaveMailBackup; an empty value disables
    ''' backups, yet the same path pattern is still passed as the attachment path of admin failure
    ''' mails.
    ''' </summary>
    Public BACKUP_MAIL_DIR As String = ""

    Public HM_CONFIG_DIR As String = ""

    Public FAILED_SMTP_TO As String = ""
    ''' <summary>
    ''' Overwritten by each account's non-empty replyname and never reset, so an account with an
    ''' empty replyname keeps the value from the account processed before it.
    ''' </summary>
    Public SMTP_FROM_NAME As String = "Brivafen Ticketing Administrator"

    Public Const MAX_SUPPORTER_NUMBER As Integer = 300
    ''' <summary>
    ''' Upper bound on Cc and To entries copied into the ticket's recipient arrays; further
    ''' addresses are dropped.
    ''' </summary>
    Public Const MAX_MAILRECIPIENTS_NUMBER As Integer = 25

    Public Const IMPORT_STATUS_OK As String = "OK"
    ''' <summary>
    ''' Status set on the ticket object when creation or update fails or the sender domain is
    ''' rejected, before the admin is notified.
    ''' </summary>
    Public Const IMPORT_STATUS_NOK As String = "FEHLER"


    ''' <summary>
    ''' Filled by fillMaillAccountsArray; both account loops stop at the first Nothing slot, so
    ''' entries after an empty slot are never visited.
    ''' </summary>
    Public MAILACCOUNTS(1) As MailAccount
    ''' <summary>
    ''' The exact value "IMAP" selects the IMAP path; any other value uses POP3.
    ''' </summary>
    Public CONNECTIONTYPE As String = "POP3"
    ''' <summary>
    ''' 1 stores the HTML body as a file and wraps the ticket text in an [iframe=id] tag; read from
    ''' the current account.
    ''' </summary>
    Public USEIFRAME As Integer = 0
    Public USEINLINEGRAPHICSFORIFRAME As Boolean = False
    ''' <summary>
    ''' 1 means only replies to existing tickets are accepted; other mails get an automatic answer
    ''' and are discarded.
    ''' </summary>
    Public M2T_TICKETEDITONLY As Integer = 0
    Public M2T_REPLYTPL4TICKETEDITONLY As Integer = 0
    Public M2T_EDITABLE_CHILDTICKETS As Boolean = False
    Public IMAPFOLDER As String = ""
    ''' <summary>
    ''' MoveToProcessedFolder moves a message into IMAPFOLDER only when this is True; otherwise the
    ''' message stays in place.
    ''' </summary>
    Public IMAPFOLDER_EXISTS As Boolean = False
    ''' <summary>
    ''' Guards the account loop in Main_DBG; CheckImapSrv sets it, and both check routines clear it
    ''' on normal exit and in their catch block.
    ''' </summary>
    Public ISRUNNING As Boolean = False
    Public MinutenSeitLetztenMailcheck As Long = 0
    Public StundenSeitLetztenMitarbeiterUpdates As Long = 0
    Public CheckMails As Boolean = True
    Public SERVICEUPDATEDATA As String = ""
    Public AD_COSTCENTER As String = ""
    Public SERVICEUPDATEUSER As Integer = 0
    Public SERVICEUPDATECONTACT As Integer = 0
    Public SERVICEIMPORTUSER As Integer = 0
    Public SERVICEIMPORTCONTACT As Integer = 0
    Public DEFAULTUSERGROUP As Integer = 0
    Public SERVICEIMPORTDAYS As String = ""
    Public SERVICEIMPORTSTARTTIME As String = "20:00"
    Public UPDATEFIELDS As String = ""
    Public ADIDENTIFIER As String = "userPrincipalName"
    Public TICKETDEFAULT_ISPROBLEM As Integer = 0
    Public USEPROXYFORREQUESTS As Boolean = False
    Public COUCHHOST As String = ""
    Public COUCHDBPORT As String = ""
    Public CHECKINTERVAL As Integer = 1
    Public NEWFRAMEWORK As Boolean = False
    Public MAIL_ERRORCOUNTER As Integer = 0
    Public DB_ERRORCOUNTER As Integer = 0
    Public ASSETDESK As Boolean = False
    Public DEFAULT_LANG As String = "de"
    ''' <summary>
    ''' Reset to False before each message; if it is True when FinishMail runs, the message is
    ''' neither deleted nor recorded and is marked unseen so the next round picks it up again.
    ''' </summary>
    Public keepMailsBecauseOfServerError As Boolean = False
    ''' <summary>
    ''' The three flags below are reset before every message; the rule code sets them so later steps
    ''' do not overwrite a value a rule already chose, e.g. the header priority is only used while
    ''' PrioIsSet is False.
    ''' </summary>
    Public TicketAttachmentsFilenames As New ArrayList
    Public ForceTLS12 As Boolean = True

    Public PrioIsSet As Boolean = False
    Public SupporterIsSet As Boolean = False 'Avoid second call for default supporter setting
    Public DesireDateIsSet As Boolean = False
    Public CntConnectionTries As Integer = 0
    Public AlreadyTriedTLS As Boolean = False
    ''' <summary>
    ''' A non-empty pattern enables the third-party key lookup in SetTicketTargetFromSubject;
    ''' THIRDPARTYKEYTOTICKETS additionally loads the tickets that carry the key.
    ''' </summary>
    Public THIRDPARTYSYSTEMREGEX As String = ""
    Public THIRDPARTYKEYTOTICKETS As Boolean = False
    Public DEFAULTINTERN As Boolean = False
    Public NOTUSEAUTOMAILHEADER As Boolean = False
    Public AUTOAZUREIMPORTACTIVE As Boolean = False

    Public SSO_OR_INDEX As String = "index.php"

    ''' <summary>
    ''' Runs one service round: checks the license, debug self tests and upload rights, does the
    ''' maintenance jobs, then polls each mail account in turn.
    ''' </summary>
    Public Sub Main_DBG()


        readConfig()

        WriteLog(" -> MAIL.DLL - Lizenz-Status:" + vbTab + "[" + GetLicenseStatus() + "]")

        If DEBUG_MODE Then
            sendTestMail()
        End If

        If DEBUG_MODE Then
            If testGetDesireTimeWithSupportTimes() Then
                WriteLog(" INFO - Fälligkeitstest bestanden ", True)
            Else
                WriteLog(" INFO - Fälligkeitstests NICHT bestanden ", True)
            End If
            WriteLog(" -> MAIL.DLL - Lizenz-Status:" + vbTab + "[" + GetLicenseStatus() + "]")

        End If

        ' A non-writable upload directory is reported to the admin and logged, but the round
        ' continues.
        If Not checkWritePermission(HM_UPLOAD_DIR_2) Then
            SendEmail2AdminError("Das Uploadverzeichnis [" & HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.")
            WriteLog(" ERROR - Das Uploadverzeichnis [" & HM_UPLOAD_DIR_2 & " ] ist nicht nicht beschreibbar.", True)
        End If

        ' The directory user update only runs when SERVICEUPDATEDATA is configured.
        If SERVICEUPDATEDATA <> "" Then
            ActiveDirectory.UpdateUserData()
        End If

        ' These maintenance calls run once per round before any mailbox is polled, whether or not
        ' the mail service is active.
        RemoveOlderEntriesFromTicketListCache()

        CreateTicketsFromTemplates()
        startEscalation()

        CloseTicketRESTRequest()
        CheckTickets4Accept()

        ' Schleife über alle Einträge in T_MAILACCOUNTS:
        fillMaillAccountsArray(False)

        ' With the service active, each account's messages are fetched; otherwise the accounts are
        ' walked only by generateTokensForMailaddresses, which connects and disconnects the OAuth
        ' accounts without reading mail.
        If SERVICE_ACTIVE Then

            For Each CurrentMailAccount As MailAccount In MAILACCOUNTS

                ' The array may contain empty slots; the first one ends the loop.
                If CurrentMailAccount Is Nothing Then
                    Exit For
                End If

                ' The check routines and ProcessMail read only the module fields, so every setting
                ' of the current account is copied into them before connecting.
                POP3_SRV = CurrentMailAccount.MailServer
                POP3_USR = CurrentMailAccount.MailUser
                POP3_PWD = CurrentMailAccount.MailPassword
                DEFAULT_CAT = CurrentMailAccount.CategoryID
                DEFAULT_GROUP = CurrentMailAccount.GroupID
                DEFAULT_SUPPORTER = CurrentMailAccount.SupporterID
                DEFAULT_CONTACT = CurrentMailAccount.ContactID
                POP3_LEAVE_MSG = CurrentMailAccount.LeaveMessages
                TICKETTYPEID = CurrentMailAccount.TicketTypeID
                MANDANTENID = CurrentMailAccount.MandantenID
                M2T_REPLYTPL4TICKETEDITONLY = CurrentMailAccount.ReplyTpl4TicketEditOnly
                OAUTH_CLIENTID = CurrentMailAccount.ClientID
                OAUTH_TENANTID = CurrentMailAccount.TenantID
                ' Reply name and address are only replaced when the account supplies them;
                ' otherwise the previous account's values stay in effect.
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

                ' A round still flagged as running causes this account to be skipped for this
                ' round instead of opening a second session.
                If Not ISRUNNING Then
                    If CONNECTIONTYPE = "IMAP" Then
                        CheckImapSrv()
                    Else
                        CheckPOP3Srv()
                    End If
                Else
                    WriteLog(" INFO - Ein Durchlauf läuft noch, diese Runde aussetzen... ", True)
                End If
            Next

        Else
            generateTokensForMailaddresses()
        End If

    End Sub


    ''' <summary>
    ''' Fetches all POP3 messages of the current account by sequence number, processes them one by
    ''' one, and always disconnects and clears ISRUNNING on the way out.
    ''' </summary>
    Public Sub CheckPOP3Srv()
        Dim SendAdminNotify As Boolean = False
        ' Local copy of the account's default supporter, restored before each message because
        ' rules in ProcessMail may overwrite DEFAULT_SUPPORTER.
        Dim defaultSupp As String = DEFAULT_SUPPORTER

        ' The outer Try covers connect, count and database setup; any exception there triggers the
        ' same cleanup as the normal path: disconnect, close SQL, empty the attachment folder,
        ' clear ISRUNNING.
        Try
            '---------------------------------------
            ' Verbindung zum POP3-Server aufbauen   
            '---------------------------------------
            If (popClientModule.Connect2POP3Srv()) Then

                ' Anzahl der Nachrichten abrufen
                Dim intMailAnzahl As Integer = popClientModule.popClient.GetAccountStat().MessageCount

                ' Gibt es Nachrichten?
                If (intMailAnzahl > 0) Then

                    ' POP3 numbers messages from 1 to the count, which is why the loop below runs
                    ' 1 To intMailAnzahl; with a count of 0 no SQL connection is opened.
                    If (DEBUG_MODE) Then
                        WriteLog(" INFO - <CheckPOP3Srv> Es wurden Emails auf dem Server [" & POP3_SRV.ToString & "] für Account [" & POP3_USR.ToString & "] gefunden. Anzahl:[" & intMailAnzahl.ToString & "]", True)
                    End If

                    '-----------------------------
                    'Start DB-Connection
                    '-----------------------------
                    If (CreateSQLConnection()) Then

                        ' Alle Nachrichten abrufen...
                        For i As Integer = 1 To intMailAnzahl
                            ' Per-message state reset: flags from the previous message would
                            ' otherwise stop priority, supporter or due date from being filled for
                            ' this one.
                            SupporterIsSet = False
                            PrioIsSet = False
                            DesireDateIsSet = False
                            DEFAULT_SUPPORTER = defaultSupp
                            keepMailsBecauseOfServerError = False
                            ' The connection is checked and reopened before every message; if that
                            ' fails the loop ends, and the remaining messages stay on the server
                            ' because only processed ones are deleted.
                            If Not EnsureSQLConnection() Then
                                WriteLog("Fehler in <CheckPOP3Srv>: Die Verbindung zum SQL-Server konnte nicht wieder hergestellt werden!")
                                Exit For
                            End If
                            ' The inner Try isolates one message: an exception is logged, the
                            ' attachment folder is still cleaned, and the loop continues with the
                            ' next number.
                            Try
                                ' Ok, Verbindung war da? Dann frischfisch die Mail abholen...        
                                Dim email As IMail = New MailBuilder().CreateFromEml(popClientModule.popClient.GetMessageByNumber(i))

                                ' Konnte die Mail nicht vernünftig geparst werden, ist email = Nothing
                                If (IsNothing(email)) Then
                                    WriteLog("Fehler in <CheckPOP3Srv><GetMessage>: Service konnte die Mail Nr. [" & i.ToString & "] nicht parsen!")
                                    ' An unparsable message is skipped without deleting it, so it
                                    ' is fetched again next round.
                                    Continue For
                                End If

                                ' False from ProcessMail means database trouble; ending the
                                ' session leaves this and all later messages untouched on the
                                ' server.
                                If Not ProcessMail(MailOnServer.ForPop3(i), email, SendAdminNotify) Then
                                    WriteLog(" WARN - Die aktuelle POP3-Sitzung wird jetzt beendet.")
                                    Exit For
                                End If
                            Catch ex As Exception
                                WriteLog("Fehler in <CheckPOP3Srv>: " & ex.Message)
                            End Try

                            '---------------------------------------
                            'Attachmentverzeichnis leerräumen     
                            '---------------------------------------
                            CleanAttachDirectory()
                        Next
                    Else
                        WriteLog("Fehler in <CheckPOP3Srv>: Die Verbindung zum SQL-Server konnte nicht hergestellt werden!")
                    End If
                    ' Called after the loop and also when creating the connection failed.
                    CloseSQLConnection()
                Else
                    If (DEBUG_MODE) Then
                        WriteLog(" INFO - Es liegen keine Nachrichten für den Benutzer [" & POP3_USR & "] vor.")
                    End If
                End If

            Else
                WriteLog("Fehler in <CheckPOP3Srv>: Die Verbindung zum POP3-Server konnte nicht hergestellt werden!")

            End If

            ' Reached after both a successful and an unsuccessful connect, so ISRUNNING is always
            ' cleared when no exception occurred.
            popClientModule.DisconnectPOP3Srv()
            ISRUNNING = False


        Catch ex As Exception
            ' Plänkelt hier immer wenn die email nicht vernünftig geparst werden kann
            WriteLog("Fehler in <CheckPOP3Srv>: " & ex.Message)

            ' Cleanup mirrors the normal exit so the next account starts with closed connections
            ' and an empty attachment folder.
            popClientModule.DisconnectPOP3Srv()
            CloseSQLConnection()
            '---------------------------------------
            'Attachmentverzeichnis leerräumen     
            '---------------------------------------
            CleanAttachDirectory()

            ISRUNNING = False
        End Try
    End Sub

    ''' <summary>
    ''' IMAP counterpart of CheckPOP3Srv: searches the folder for message UIDs, processes each one,
    ''' and disconnects and clears ISRUNNING afterwards.
    ''' </summary>
    Public Sub CheckImapSrv()
        Dim SendAdminNotify As Boolean = False
        Dim defaultSupp As String = DEFAULT_SUPPORTER
        Try
            ' Unlike the POP3 path, this routine marks the round as running itself; Main_DBG then
            ' skips further accounts until it is cleared.
            If Not ISRUNNING Then
                ISRUNNING = True
            End If
            '-----------------------------------------
            ' Verbindung zum IMAP-Server aufbauen   
            '-----------------------------------------
            If (popClientModule.Connect2IMAPSrv()) Then

                ' An empty query matches every message; with messages left on the server and read
                ' mails not wanted, only unseen ones are requested, because processed mails are
                ' marked seen.
                Dim myquery As New SimpleImapQuery()
                If POP3_LEAVE_MSG = True And POP3_GET_READED_MAILS = False Then
                    myquery.Unseen = True
                End If
                ' UIDs stay valid while other messages are deleted, so the loop can delete or move
                ' each message without shifting the rest.
                Dim uids As List(Of Long) = popClientModule.imapClient.Search(myquery)

                ' Gibt es Nachrichten?
                If (uids.Count > 0) Then

                    If (DEBUG_MODE) Then
                        WriteLog(" INFO - <CheckImapSrv> Es wurden Emails auf dem Server [" & POP3_SRV.ToString & "] für Account [" & POP3_USR.ToString & "] gefunden. Anzahl:[" & uids.Count.ToString & "]", True)
                    End If

                    '-----------------------------
                    'Start DB-Connection
                    '-----------------------------
                    If (CreateSQLConnection()) Then
                        '-----------------------------------------
                        ' Alle Nachrichten abrufen...
                        '-----------------------------------------
                        For Each uid As Long In uids
                            ' Same per-message reset as in the POP3 loop.
                            SupporterIsSet = False
                            PrioIsSet = False
                            DesireDateIsSet = False
                            keepMailsBecauseOfServerError = False
                            DEFAULT_SUPPORTER = defaultSupp
                            ' The connection is checked and reopened per message; on failure the
                            ' remaining UIDs stay untouched.
                            If Not EnsureSQLConnection() Then
                                WriteLog("Fehler in <CheckImapSrv>: Die Verbindung zum SQL-Server konnte nicht wieder hergestellt werden!")
                                Exit For
                            End If
                            ' Errors of one message are logged and the loop goes on; the
                            ' attachment folder is still cleaned.
                            Try
                                '------------------------------------------------          
                                ' Ok, Verbindung war da? Dann frischfisch die Mail abholen...        
                                '------------------------------------------------
                                Dim email As IMail = New MailBuilder().CreateFromEml(popClientModule.imapClient.GetMessageByUID(uid))

                                ' Konnte die Mail nicht vernünftig geparst werden, ist email = Nothing
                                If (IsNothing(email)) Then
                                    ' Not deleted or marked, so the message is tried again next
                                    ' round.
                                    WriteLog("Fehler in <CheckImapSrv><GetMessage>: Service konnte die Mail mit UID [" & uid.ToString & "] nicht parsen!")
                                    Continue For
                                End If

                                ' False ends the IMAP session and leaves the remaining messages
                                ' unprocessed.
                                If Not ProcessMail(MailOnServer.ForImap(uid), email, SendAdminNotify) Then
                                    WriteLog(" WARN - Die aktuelle IMAP-Sitzung wird jetzt beendet.")
                                    Exit For
                                End If
                            Catch ex As Exception
                                WriteLog("Fehler in <CheckImapSrv>: " & ex.Message)
                            End Try

                            '---------------------------------------
                            'Attachmentverzeichnis leerräumen     
                            '---------------------------------------
                            CleanAttachDirectory()
                        Next

                    Else
                        WriteLog("Fehler in <CheckImapSrv>: Die Verbindung zum SQL-Server konnte nicht hergestellt werden!")

                    End If
                    ' Closes the connection whether or not it could be opened.
                    CloseSQLConnection()
                Else
                    If (DEBUG_MODE) Then
                        WriteLog(" INFO - Es liegen keine Nachrichten für den Benutzer [" & POP3_USR & "] vor.")
                    End If
                End If

            Else
                WriteLog("Fehler in <CheckImapSrv>: Die Verbindung zum IMAP-Server konnte für das Postfach [" & POP3_SRV.ToString & "] für Account [" & POP3_USR.ToString & "] nicht hergestellt werden!")

            End If

            ' Always disconnects after a normal run, including when the connect itself failed.
            popClientModule.DisconnectIMAPSrv()
            ISRUNNING = False

        Catch ex As Exception
            ' Plänkelt hier immer wenn die email nicht vernünftig geparst werden kann

            WriteLog("Fehler in <CheckImapSrv>: " & ex.Message)

            ' Same cleanup as the normal exit, so a failed account does not leave connections or
            ' temporary files behind.
            popClientModule.DisconnectIMAPSrv()
            CloseSQLConnection()
            '---------------------------------------
            'Attachmentverzeichnis leerräumen     
            '---------------------------------------
            CleanAttachDirectory()

            ISRUNNING = False
        End Try
    End Sub


    ''' <summary>
    ''' Returns True at once for an open connection; a missing or closed one is rebuilt with
    ''' CreateSQLConnection, whose result is returned.
    ''' </summary>
    Private Function EnsureSQLConnection() As Boolean
        If sqlConn IsNot Nothing AndAlso sqlConn.State = ConnectionState.Open Then
            Return True
        End If
        WriteLog(" INFO - Die Verbindung zum SQL-Server wird neu aufgebaut ...")

        Return CreateSQLConnection()
    End Function

    ''' <summary>
    ''' Legt das gegebene Ticket aus dem in <paramref name="email"/> gespeicherten Nachricht an oder bearbeitet es.
    ''' </summary>
    ''' <param name="Mail">Die Position der Nachricht auf dem Server.</param>
    ''' <param name="email">Die eMail als <see cref="IMail"/>.</param>
    ''' <param name="SendAdminNotify">Wird auf True gesetzt, sobald der Administrator über eine nicht importierte Mail informiert wurde.</param>
    ''' <returns>True, falls die Mail verarbeitet wurde, und um weitere Mails verarbeitet werden soll,
    ''' False, falls die Mails überprungen werden sollen und die aktuelle POP3-Session beendet werden muss.</returns>
    Private Function ProcessMail(ByVal Mail As MailOnServer, ByVal email As IMail, ByRef SendAdminNotify As Boolean) As Boolean
        ' Message-ID of the mail, trimmed; it keys duplicate detection, the backup file name and
        ' the .eml attachment name.
        Dim MessageID As String

        ' Wandelt die email in die interne Bearbeitungs-struktur um
        ' und ruft Private Sub(s) auf, welche die empfangene Email analysieren,
        ' das Ticket Objekt anhand der erhaltenen Daten neu erstellen und
        ' gleichzeitig im HM Service anlegen...
        Dim newHmTicket As New newTicketClass

        Dim importedTicketID As Integer, blnResult As Boolean


        MessageID = email.MessageID
        ' Mails without a Message-ID get a replacement value from GetMessageIDReplacement, so
        ' deduplication and backup names still work.
        If IsNothing(MessageID) Then
            ' Doch keine Message-ID, dann verwenden wir einfach den Namen als Dateidatum...
            MessageID = GetMessageIDReplacement(email)

            WriteLog(" INFO - Die eMail mit Betreff [" & email.Subject & "] enthält keine MessageID. Stattdessen wird der Hash [" & MessageID & "] verwendet.", True)
        End If

        ' Danach Leerzeichen von links und rechts  abschneiden...      
        MessageID = MessageID.Trim()


        If (DEBUG_MODE) Then
            WriteLog(" INFO - <ProcessMail> MessageID: [" & MessageID & "] ", True)
        End If

        '---------------------------------------
        ' Wurde diese Mail schon importiert?
        '---------------------------------------
        importedTicketID = GetMsgIDFromDB(CleanFileName(MessageID))

        ' Filled by SetTicketTargetFromSubject when the subject carries a third-party key; only
        ' used for replies below.
        Dim ThirdPartySystemID As String = ""

        ' A positive ID means the cleaned Message-ID is already stored: the mail is dropped from
        ' the server without a backup and processing continues.
        If importedTicketID > 0 Then
            WriteLog(" INFO - Diese Email wurde schon importiert! TicketID=[" & importedTicketID.ToString & "].", True)
            DiscardMail(Mail, email, MessageID, False)
            Return True
        End If

        '---------------------------------------
        'Ist die DB da?
        '---------------------------------------
        If importedTicketID = -1 Then
            WriteLog(" WARN - Es gab Probleme bei der Verbindung zur DB. Um Emails trotzdem zu sichern, wird weiteres Bearbeiten übersprungen.")

            ' -1 signals a database error: returning False ends the whole session so no further
            ' mails are removed while the database is unreachable.
            Return False
        End If

        '---------------------------------------
        ' Checke ob Auto-Reply?
        '---------------------------------------

        ' Wenn Autoreply, dann löschen d.h. überspringen.

        If CHECKAUTOREPLYS = True Or M2T_SUBJECTFILTER = True Then
            ' The auto-reply check runs when either the auto-reply flag or the subject filter is
            ' set; matches are discarded with a backup copy.
            If checkAutoReply(email) Then
                WriteLog(" INFO - Diese Email ist eine automatische Antwort.", True)
                DiscardMail(Mail, email, MessageID, True)
                Return True
            End If
        End If

        ' Jetzt geht es rund...

        WriteLog(" INFO - Starte Import von Email mit ID=[" & CleanFileName(MessageID) & "] ...")


        ' The account defaults go in first; sender and subject rules later may replace category,
        ' group and ticket type.
        If Not DEFAULT_GROUP Is Nothing Then
            newHmTicket.ticketGroupID = DEFAULT_GROUP
        End If

        newHmTicket.ticketCategory1ID = DEFAULT_CAT

        newHmTicket.MandantenID = MANDANTENID

        newHmTicket.TicketTypeID = TICKETTYPEID

        newHmTicket.addMailAsDokument = ADDMAILASDOCUMENT

        ' Contact fields default to empty and take address and name of the first From entry only;
        ' a mail without From stays with empty contact data.
        newHmTicket.ticketRealContactEmail = ""
        newHmTicket.ticketRealContactName = ""

        newHmTicket.ticketContactEmail = ""
        newHmTicket.ticketContactName = ""
        If email.From.Count > 0 Then
            newHmTicket.ticketRealContactEmail = email.From.Item(0).Address
            newHmTicket.ticketRealContactName = email.From.Item(0).Name
            newHmTicket.ticketContactEmail = email.From.Item(0).Address
            newHmTicket.ticketContactName = email.From.Item(0).Name
        End If

        ' Wenn der Sender auf Blacklist steht, dann ignorieren...

        If isAddressOnBlacklist(newHmTicket.ticketRealContactEmail) Then
            ' Blacklisted senders are discarded with a backup and no ticket.
            WriteLog(" INFO - Die Absender-Mailadresse " & newHmTicket.ticketRealContactEmail & " steht auf der Blacklist...", True)

            DiscardMail(Mail, email, MessageID, True)
            Return True
        End If

        ' Receives the IDs of existing tickets linked by a third-party key; when it has entries,
        ' those tickets are updated instead of creating or updating by ticket ID.
        Dim ThirdPartyTicketIDs As New List(Of Integer)


        ' Mail.IsImap is passed as the third-party switch, so key lookup only happens for IMAP
        ' mails; this call also sets isEmailResponse and ticketID.
        SetTicketTargetFromSubject(email.Subject, newHmTicket, Mail.IsImap, ThirdPartySystemID, ThirdPartyTicketIDs)

        ' Builds the ticket text; as a side effect it may set addMailAsDokument when the text had
        ' to be shortened, which the .eml step further down relies on.
        newHmTicket.ticketLongText = GetMailTextForTicket(email, newHmTicket)

        ' Without a configured domain every sender counts as valid.
        If (MAILDOMAIN <> "") Then
            newHmTicket.isEmailDomainValid = checkEmailDomain(newHmTicket.ticketRealContactEmail)
        Else
            newHmTicket.isEmailDomainValid = True
        End If

        If Not newHmTicket.isEmailDomainValid Then
            ' The rejection routine handles backup, admin notice and the server-side outcome, so
            ' ProcessMail only returns.
            RejectMailForeignDomain(Mail, email, MessageID, newHmTicket)
            Return True
        End If


        ' In edit-only mode a new-ticket mail gets the automatic answer, is discarded with a
        ' backup, and no ticket is created.
        If (1 = M2T_TICKETEDITONLY) And (Not newHmTicket.isEmailResponse) Then
            'Only contact answers accepted - auto reply sent
            SendEmail2Recipient(newHmTicket, newHmTicket.ticketRealContactEmail, newHmTicket.ticketRealContactName, True)
            WriteLog(" INFO - Es werden nur Mails zur Ticketbearbeitung verarbeitet. Die Mail ist keine Ticketbearbeitung und wird nicht verarbeitet.", True)

            DiscardMail(Mail, email, MessageID, True)
            Return True
        End If

        ' A body line "#created by " plus an address overrides the sender; since . also matches
        ' CR, the capture of a CRLF line ends with CR, which the Replace calls strip, and an empty
        ' group means no such line.
        Dim regex As New Regex("#created by ([\w].*)\n")
        Dim m As Match = regex.Match(email.GetBodyAsText())
        If (m.Groups(1).Value <> "") Then
            newHmTicket.ticketRealContactEmail = Trim(m.Groups(1).Value)
            newHmTicket.ticketRealContactEmail = newHmTicket.ticketRealContactEmail.Replace(vbCr, "")
            newHmTicket.ticketRealContactEmail = newHmTicket.ticketRealContactEmail.Replace(vbLf, "")
            newHmTicket.ticketRealContactName = ""
            newHmTicket.ticketContactEmail = newHmTicket.ticketRealContactEmail
            newHmTicket.ticketContactName = ""
            WriteLog(" DEBUG -: Als Absender wird verwendet: [" & newHmTicket.ticketRealContactEmail & "]", True)

        End If

        '---------------------------------------
        ' Wenn die Mail ein neues Ticket ist, dann werden jetzt die Regeln für den Absender abgearbeitet
        '---------------------------------------
        If (Not newHmTicket.isEmailResponse) And (ThirdPartyTicketIDs.Count = 0) Then
            ' Nur, wenn CATFORSENDER=1 dann werden Kategorien nach Absender vergeben!
            If CATFORSENDER = True Then
                ' Sender and subject rules only apply to new tickets that are not linked through a
                ' third-party key.
                ApplySenderAndSubjectRules(email.Subject, newHmTicket)
            Else
                WriteLog("INFO - Eine Kategoriezuordnung durch Absender oder Betreff findet nicht statt.", True)
            End If

        End If

        ' Copies To and Cc addresses into the ticket before it is stored.
        SetMailRecipients(email, newHmTicket)

        '----------------------------------------------------------------
        'Check ob priorität nicht in Absender oder Betreffregel gefunden
        '----------------------------------------------------------------
        If Not PrioIsSet Then
            ' Only used when no rule set a priority; the mail's generic priority text is mapped to
            ' an ID, and an empty text falls back to STANDARDPRIORITY.
            Dim prio As String = email.GetGenericPriority.ToString
            If prio <> "" Then
                newHmTicket.ticketPrio = getPrioID(prio)
            Else
                newHmTicket.ticketPrio = STANDARDPRIORITY
            End If
        End If
        ' Priority text is derived after whichever source, rule, header or default, chose the ID.
        newHmTicket.ticketPrioText = getTextToPrioID(newHmTicket.ticketPrio)

        If (DEBUG_MODE) Then
            WriteLog("IsEmailResponse? := " & newHmTicket.isEmailResponse.ToString, True)
            WriteLog("TicketPrio := " & newHmTicket.ticketPrio & " " & newHmTicket.ticketPrioText, True)
            WriteLog("Attachment(s) Count ?:= " & email.Attachments.Count.ToString, True)
        End If


        ' The HTML body is stored as a file only when iframe mode is on and there is non-blank
        ' HTML.
        If (1 = USEIFRAME) And (email.Html.Trim() <> "") Then
            ' The new unique ID names the folder mails\<id> below the upload directory and is
            ' later written into the ticket.
            Dim iFrameID As String = getUniqueID()
            Dim mailhtml As String = HM_UPLOAD_DIR_2 & "\mails\" & iFrameID & "\mail.html"

            ' Sicherstellen, dass die Bildnamen eindeutig sind, bevor wir die Datei speichern.
            ' Die Umbenennung in der HTML-Datei erfolgt später in MoveMail2Upload().
            MakeVisualFileNamesUnique(email)
            ' Image names must be unique before saving, because the saved HTML refers to them
            ' under these names.
            email.SaveHtmlAs(mailhtml, USEINLINEGRAPHICSFORIFRAME)

            ' Only when the file really exists is the text wrapped in [iframe=id]...[/iframe] and
            ' the ID stored, so a failed save leaves the plain text.
            If File.Exists(mailhtml) Then
                newHmTicket.ticketLongText = "[iframe=" & iFrameID & "]" & newHmTicket.ticketLongText & "[/iframe]"
                newHmTicket.ticketIFrameID = iFrameID
            End If

        End If

        ' Mail im Originalzustand als Datei im Attach ablegen?
        If ((newHmTicket.addMailAsDokument) AndAlso (Directory.Exists(System.AppDomain.CurrentDomain.BaseDirectory & TMP_ATTACH_DIR))) Then
            ' The cleaned Message-ID plus ".eml" is the document name; an empty cleaned ID skips
            ' the copy.
            Dim strHelp As String = CleanFileName(MessageID)
            If (strHelp <> "") Then
                strHelp = strHelp & ".eml"
                email.Save(System.AppDomain.CurrentDomain.BaseDirectory & TMP_ATTACH_DIR & "\" & strHelp)
                ' ticketAttachments is a list in which each name is followed by "|", e.g.
                ' "mail.eml|scan.pdf|".
                newHmTicket.ticketAttachments &= strHelp & "|"
                newHmTicket.ticketLongText &= "[color=red]Die vollständige Nachricht wurde als Dokument [" & strHelp & "] dem Ticket zugefügt.[/color]"
            End If
        End If


        ' Anlage speichern und ans Ticket hängen...
        SaveMailAttachments(email, newHmTicket)


        ' Every mail that reaches this point is backed up, whether the ticket step succeeds or
        ' not.
        SaveMailBackup(email, MessageID)

        '---------------------------------------
        ' Jetzt die Mail fertig verarbeiten                            
        '---------------------------------------
        If (ThirdPartyTicketIDs.Count > 0) Then
            ' Each linked ticket gets its own clone carrying that ticket ID, so all linked tickets
            ' receive the same text and attachments; no ticket is created here.
            For Each ticketID As Integer In ThirdPartyTicketIDs
                Dim thirdTicketVariant = newHmTicket.Clone()
                thirdTicketVariant.ticketID = ticketID
                updateHMTicket(thirdTicketVariant)
            Next
        Else

            ' Geänderte Mail? Dann Update...                           
            If (newHmTicket.isEmailResponse) Then
                ' A third-party key found in the subject of a reply is added to that ticket's
                ' title before the update.
                If ThirdPartySystemID <> "" Then
                    WriteLog("INFO - <ProcessMail> Der Betreff enthält die Fremdsystem-Kennung " & ThirdPartySystemID & ". ")
                    addThirdPartyIDinTicketTitle(newHmTicket.ticketID, ThirdPartySystemID)
                End If
                ' Reply path: the existing ticket identified by ticketID is updated.
                blnResult = updateHMTicket(newHmTicket)
                If (blnResult) Then
                    WriteLog(" INFO - Das Ticket wurde erfolgreich bearbeitet.")
                Else
                    WriteLog("Fehler in <ProcessMail><UpdateTicket>: - Das Ticket wurde nicht bearbeitet.")
                End If
            Else

                '---------------------------------------
                ' Neue Mail? Dann erzeugen...          
                '---------------------------------------
                blnResult = createHMTicket(newHmTicket)

                ' New-ticket path: result logged; failure is handled jointly below for create and
                ' update.
                If (blnResult) Then
                    WriteLog(" INFO - Das Ticket wurde erfolgreich angelegt.")
                Else
                    WriteLog("Fehler in <ProcessMail><CreateTicket>: - Das Ticket wurde nicht erstellt.")
                End If
            End If

            ' Only the create/update paths reach this check; third-party updates are not checked.
            If (Not blnResult) Then

                '-------------------------------------------------------------------
                'HM-Admin mitteilen, dass etwas schief gegangen ist !!
                '-------------------------------------------------------------------
                newHmTicket.ticketImportStatus = IMPORT_STATUS_NOK

                ' Alle Mitarbeiter bekommen eMail
                If Not SendAdminNotify Then
                    ' Only the first failure per session notifies the admin, because
                    ' SendAdminNotify is ByRef and shared through the check loop.
                    If sendEmail2Admin_FailMail(newHmTicket, True, BACKUP_MAIL_DIR & "\" & CleanFileName(MessageID) & ".eml") Then
                        ' Nur den ersten erscheinenden Fehler melden...
                        WriteLog(" INFO - HM-Admin wurde erfolgreich über eine nicht importierte Email informiert.")
                        SendAdminNotify = True
                    Else
                        WriteLog(" FEHLER - Das Versenden des Email an HM-Admin schlug fehl!")
                    End If
                End If
            End If
        End If

        ' Every path that reaches here, successful or not, leaves the server-side handling to
        ' FinishMail.
        FinishMail(Mail, MessageID, newHmTicket, SendAdminNotify)
        Return True
    End Function

    ''' <summary>
    ''' Removes an unwanted mail: with POP3_LEAVE_MSG it is marked seen and moved, which only has an
    ''' effect for IMAP, so a POP3 mail stays on the server unchanged; otherwise it is deleted,
    ''' optionally after a backup.
    ''' </summary>
    Private Sub DiscardMail(ByVal Mail As MailOnServer, ByVal email As IMail, ByVal MessageID As String, ByVal SaveBackup As Boolean)
        If POP3_LEAVE_MSG Then
            Mail.MarkSeen()
            Mail.MoveToProcessedFolder()

        Else
            'Save additional backup if mail is not needed
            If SaveBackup = True Then
                SaveMailBackup(email, MessageID)
            End If
            Mail.Delete()
        End If

    End Sub

    ''' <summary>
    ''' Decides what happens to a processed mail: kept unseen on server errors, kept and recorded
    ''' with POP3_LEAVE_MSG, or recorded and deleted.
    ''' </summary>
    Private Sub FinishMail(ByVal Mail As MailOnServer, ByVal MessageID As String, ByVal newTicket As newTicketClass, ByRef SendAdminNotify As Boolean)

        If keepMailsBecauseOfServerError Then
            '---------------------------------------
            'Nachricht soll nicht vom HM-Mailserver gelöscht werden, wenn die DB nicht läuft
            '---------------------------------------
            WriteLog(" INFO - Nachricht wird nicht vom Email-Server gelöscht, weil das Ticket aufgrund eines Serverfehlers nicht angelegt/bearbeitet werden konnte ...")

            ' For POP3 this does nothing; the message survives simply because it is not deleted.
            Mail.MarkUnseen()

        ElseIf POP3_LEAVE_MSG Then
            WriteLog(" INFO - POP3_LEAVE_MSG ist gesetzt: Nachricht wird nicht vom Email-Server gelöscht.")

            ' Stelle sicher, dass die Mail-Id in die DB eingetragen wird,
            ' damit die Mail nicht doppelt verarbeitet wird, wenn sie nicht archiviert wird...
            Dim blnResult As Boolean = StoreMsgIDInDB(CleanFileName(MessageID), newTicket)
            ' Order matters: mark seen, send NOOP, then move, so the flag is set before the
            ' message leaves the folder.
            Mail.MarkSeen()
            Mail.Sync()
            Mail.MoveToProcessedFolder()

            ' Storing the Message-ID is what prevents reprocessing of a kept mail; when it failed,
            ' the mail is deleted instead so no second ticket is created.
            If (blnResult) Then
                If DEBUG_MODE Then
                    WriteLog(" INFO - NachrichtID <" & CleanFileName(MessageID) & "> wurde erfolgreich in der SQL-DB gesichert.", True)
                End If
            Else
                WriteLog("Fehler in <FinishMail><StoreEmailMsgInDB>: - NachrichtID <" & CleanFileName(MessageID) & "> konnte nicht in der SQL-DB protokolliert werden!")
                WriteLog("                                           : - Um mehrfaches Anlegen von Tickets zu vermeiden, wird diese Email jetzt vom Server gelöscht!")
                Mail.Delete()

                ' The admin hears about this only if no failure was reported earlier in the
                ' session.
                If Not SendAdminNotify Then
                    If sendEmail2Admin_FailMail(newTicket, True, BACKUP_MAIL_DIR & "\" & CleanFileName(MessageID) & ".eml") Then
                        ' Nur den ersten erscheinenden Fehler melden...
                        WriteLog(" INFO - HM-Admin wurde erfolgreich über eine gelöschte und nicht importierte Email informiert.")
                        SendAdminNotify = True
                    Else
                        WriteLog(" FEHLER - Das Versenden des Email an HM-Admin schlug fehl!")
                    End If

                End If

            End If
        Else
            ' Without keep-on-server the mail is deleted even if storing the Message-ID fails,
            ' because deletion alone already prevents a second import.
            StoreMsgIDInDB(CleanFileName(MessageID), newTicket)
            Mail.Delete()
        End If

    End Sub

    ''' <summary>
    ''' Handles a sender from a disallowed domain: marks the ticket NOK, backs up the mail, notifies
    ''' the admin according to protocol and reply state, records the Message-ID, and keeps or
    ''' deletes the message.
    ''' </summary>
    Private Sub RejectMailForeignDomain(ByVal Mail As MailOnServer, ByVal email As IMail, ByVal MessageID As String, ByVal newTicket As newTicketClass)
        newTicket.ticketImportStatus = IMPORT_STATUS_NOK
        WriteLog(" INFO - Die Absender Email-Domäne ist nicht erlaubt!")

        ' Sicherheitskopie in Backup-Verzeichnis
        SaveMailBackup(email, MessageID)

        ' For IMAP the admin is only told when no error entry for this Message-ID exists yet, so a
        ' mail kept in the inbox does not trigger a notice each round.
        If Mail.IsImap Then

            ' Nur den ersten erscheinenden Fehler melden...
            If CheckIsErrorMessageInDB(MessageID) <= 0 Then
                NotifyAdminForeignDomain(newTicket, MessageID, False)
            End If

            ' The Message-ID is stored so a kept message is recognised as already imported next
            ' round.
            StoreMsgIDInDB(CleanFileName(MessageID), newTicket)
            ' Kept IMAP mails are only marked seen, not moved.
            If MAILDOMAIN_KEEPINBOX Then
                WriteLog("INFO - Mail wird aufgrund der Einstellung für fremde Domains behalten und als gelesen markiert.")
                Mail.MarkSeen()
            Else
                Mail.Delete()
            End If
            Return
        End If

        ' POP3
        If Not newTicket.isEmailResponse Then
            ' Info an Admin nur bei Erst-Email
            NotifyAdminForeignDomain(newTicket, MessageID, True)

        ElseIf Not MAILDOMAIN_KEEPINBOX Then
            ' A reply from a foreign domain triggers a notice without the mail attached, and only
            ' when such mails are not kept in the inbox.
            NotifyAdminForeignDomain(newTicket, MessageID, False)

        End If

        ' Stored for POP3 as well, so a kept message is skipped next round.
        StoreMsgIDInDB(CleanFileName(MessageID), newTicket)

        ' POP3 keeps the message only when both the account keeps messages and foreign-domain
        ' mails are to be kept.
        If POP3_LEAVE_MSG And MAILDOMAIN_KEEPINBOX Then
            ' Nur wenn der Emailserver so eingestellt ist, dass man die Nachricht behält
            ' behalten wir auch die Nachricht für diesen Fall auf dem Server.
            WriteLog("INFO - Nachricht wurde aufgrund der Einstellung für fremde Domains behalten und als verarbeitet in der DB eingetragen.")
        Else
            Mail.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Sends the foreign-domain notice; the backup file path is passed for the attachment, and
    ''' AttachMail decides whether it is used.
    ''' </summary>
    Private Sub NotifyAdminForeignDomain(ByVal newTicket As newTicketClass, ByVal MessageID As String, ByVal AttachMail As Boolean)
        WriteLog(" INFO - BRIVAFEN Administrator wird informiert ...")

        ' Alle Mitarbeiter bekommen eMail
        If sendEmail2Admin_FailDom(newTicket, AttachMail, BACKUP_MAIL_DIR & "\" & CleanFileName(MessageID) & ".eml") Then
            WriteLog(" INFO - HM-Admin wurde erfolgreich über eine gesperrte Email-Domäne informiert.")
        Else
            WriteLog(" FEHLER - Das Versenden des Email an HM-Admin schlug fehl!")
        End If

    End Sub

    ''' <summary>
    ''' Writes &lt;backup dir&gt;\&lt;cleaned Message-ID&gt;.eml; an empty directory skips the copy,
    ''' and save errors are only logged, so backups never stop processing.
    ''' </summary>
    Private Sub SaveMailBackup(ByVal email As IMail, ByVal MessageID As String)
        Try
            If (BACKUP_MAIL_DIR <> "") Then
                email.Save(BACKUP_MAIL_DIR & "\" & CleanFileName(MessageID) & ".eml")
            End If
        Catch ex As Exception
            WriteLog("INFO - <SaveMailBackup> Die Mail mit MessageID " & MessageID & " konnte nicht im Backupverzeichnis gespeichert werden")
        End Try
    End Sub


    ''' <summary>
    ''' Sets subject text, third-party key and reply state: the ticket counts as a reply only if the
    ''' subject holds an ID of an existing, non-archived ticket; otherwise it stays a new ticket.
    ''' </summary>
    Private Sub SetTicketTargetFromSubject(ByVal Subject As String, ByVal newTicket As newTicketClass,
                                           ByVal UseThirdPartyKeys As Boolean,
                                           ByRef ThirdPartySystemID As String, ByRef TicketIDsWithThirdPartyKey As List(Of Integer))
        '---------------------------------------
        ' 4. Betreff Checken und Ticket erstellen
        ' Eigener Betreff, daher kein replace
        '---------------------------------------
        newTicket.isEmailResponse = False

        ' An empty subject gets a placeholder and returns early, so neither reply detection nor
        ' third-party lookup runs.
        If Subject = "" Then
            newTicket.ticketShortText = "[Kein Betreff angegeben]"
            Return
        End If

        ' ersetze ' durch &#39; und entferne "
        Dim strShortText As String = Subject.Replace("'", "&#39;")
        ' Quotes are removed after apostrophes become &#39;, e.g. Re: "Printer" isn't → Re:
        ' Printer isn&#39;t.
        strShortText = strShortText.Replace(Chr(34), "")
        newTicket.ticketShortText = strShortText

        ' HM 7.0.0.4 Mailbetreff sichern, wird benötigt für Zuordnung
        newTicket.MailSubject = strShortText

        'after v5.89
        ' Ticket verbinden
        ' - bei Subject mit Systemkodierung auch vorher haben - Laden des/der Tickets.

        If (UseThirdPartyKeys) And (THIRDPARTYSYSTEMREGEX <> "") Then
            ' The key is read from the escaped subject; the ByRef list is replaced by the lookup
            ' result only when linking keys to tickets is switched on and a key was found.
            ThirdPartySystemID = getThirdPartySystemIDFromSubject(newTicket.ticketShortText)
            If (THIRDPARTYKEYTOTICKETS) And (ThirdPartySystemID <> "") Then
                TicketIDsWithThirdPartyKey = getTicketIDsWithThirdPartyKey(ThirdPartySystemID)
            End If
        End If


        ' Checken ob das eine Antwort (Bearbeitung) eines angelegten Tickets ist.                                      
        If checkEmailAsResponse(newTicket.ticketShortText) Then
            ' Die Ticket ID als Zahl speichern
            newTicket.ticketID = getTicketIDFromSubject(newTicket.ticketShortText)
            ' A non-positive parsed ID leaves isEmailResponse False, so the mail becomes a new
            ' ticket.
            If (newTicket.ticketID > 0) Then
                'Checke, ob es ein existierendes Ticket ist!
                If Not existTicketID(newTicket) Then
                    WriteLog(" INFO - Die Mail ist eine Bearbeitungsmail zum Ticket mit ID (#" & newTicket.ticketID & "). Dieses Ticket existiert nicht im Brivafen...")
                    ' An unknown ticket ID is reset to 0 and the mail is treated as new.
                    newTicket.ticketID = 0
                    Return
                End If

                'Checke, ob Ticket schon archiviert ist.
                ' Dann bearbeiten wir dies nicht und keine Infomail...
                If checkTicketIsArchived(newTicket.ticketID) Then
                    WriteLog(" INFO - Das Ticket (#" & newTicket.ticketID & ") ist bereits archiviert und wird nicht per Mail bearbeitet.")
                    ' Archived tickets are not edited by mail; the ID is reset and a new ticket
                    ' results.
                    newTicket.ticketID = 0
                    Return
                End If

                WriteLog(" INFO - Die Mail ist eine Bearbeitungsmail zum Ticket mit ID (#" & newTicket.ticketID & ").")
                newTicket.isEmailResponse = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' Chooses the best text part and normalises it: plain text preferred, HTML text converted,
    ''' then marker lines removed, CRLF turned into &lt;br /&gt;, length capped and empty text
    ''' replaced by a placeholder.
    ''' </summary>
    Private Function GetMailTextForTicket(ByVal email As IMail, ByVal newTicket As newTicketClass) As String
        Dim TicketLongText As String

        ' One fixed sender with a fixed subject always takes the library's body text as is,
        ' bypassing the plain/HTML handling.
        If (email.From.Count > 0) AndAlso (email.From(0).Address = "formular@kunde.example") And (email.Subject = "Beschwerdeformular") Then
            TicketLongText = email.GetBodyAsText()
        ElseIf email.Text.Trim <> "" Then
            ' ggf aufbereiten und übernehmen
            If ValidateTextAsHTML(email.Text) Then  ' v4.57
                ' Plain text that validates as HTML is converted via GetTextFromHtmlInTextPart
                ' instead of being formatted as plain text.
                TicketLongText = GetTextFromHtmlInTextPart(email)
                If DEBUG_MODE = True Then
                    WriteLog("Achtung! Es kamen HTML-Tags in PlainText vor! Der Text wurde umgewandelt.", True)
                End If
            Else
                '---------------------------------------
                ' 3. Mailtext reparieren und übernehmen 
                ' Standard PlainText
                '---------------------------------------
                TicketLongText = FormatPlainText(email.Text)
            End If
        ElseIf email.Html.Trim <> "" Then
            ' HTML-only mails: tag-stripped body text first, then the raw body text, then the
            ' stripped raw HTML, each tried only while the result is empty.
            TicketLongText = StripTags(email.GetBodyAsText()).Trim

            If TicketLongText = "" Then
                TicketLongText = email.GetBodyAsText().Trim
            End If
            If TicketLongText = "" Then
                ' Wenn das Versenden mit einer Signatur gepaart mit Bildern alles verstopft, 
                ' dann ggf. versuchen das html-Tag zu strippen.
                ' Manche Mailclienten versteckten die eingegebene Nachricht in der html-Sektion 
                ' und das ist ein Problem ... (31978, HMSVC-40, 20161121)
                TicketLongText = StripTags(email.Html).Trim
            End If
        Else
            ' No text and no HTML part at all.
            TicketLongText = "[Der Benutzer hat keine Beschreibung des Problems eingegeben]"

        End If

        ' Without \n in the pattern the "#created by" text is removed up to the line end while the
        ' line break stays; the "#sended by" pattern also consumes the newline.
        TicketLongText = Regex.Replace(TicketLongText, "#created by ([\w].*)", "")
        TicketLongText = Regex.Replace(TicketLongText, "#sended by ([\w].*)\n", "")
        ' Only CRLF pairs become <br />; lone LF characters stay as they are.
        TicketLongText = Regex.Replace(TicketLongText, vbCrLf, "<br />")


        ' Texts longer than 60000 characters keep the first 60000 plus a marker, so the stored
        ' text is slightly longer than 60000; setting addMailAsDokument makes ProcessMail attach
        ' the full mail.
        If TicketLongText.Length > 60000 Then
            ' Die 60000 steht in der T_TICKETs, nur das Ende ist abgeschnitten, wenn zu lang ...
            WriteLog(" INFO - Der Text in Email ist zu lang und wird jetzt auf 60000-Zeichen abgeschnitten!")
            TicketLongText = TicketLongText.Substring(0, 60000) & "<br />[...]<br />[color=red]gek&uuml;rzt vom BRIVAFEN.[/color]"

            ' Die Mail vollständig als Datei anfügen
            newTicket.addMailAsDokument = True
        End If

        ' Tiefer reparieren wenn ORACLE genutzt wird: ORA-01704:String-Literal zu lang.                   
        If (DB_TYPE = "oci8") And (TicketLongText.Length > 3800) Then
            ' Applies after the 60000 cap: with DB_TYPE oci8, a text over 3800 characters, e.g.
            ' 5000, is cut to its first 3400 plus the marker.
            WriteLog(" INFO - Der Text in Email ist zu lang und wird jetzt auf 3500-Zeichen abgeschnitten!")
            TicketLongText = TicketLongText.Substring(0, 3400) & "<br />[...]<br />[color=red]gek&uuml;rzt vom BRIVAFEN.[/color]"

            ' Die Mail vollständig als Datei anfügen
            newTicket.addMailAsDokument = True
        End If

        ' Final guard so the ticket text is never empty.
        If TicketLongText = "" Then
            ' Wenn die Mail leer --> Reparatur um DB-Fehler zu vermeiden
            TicketLongText = "[Der Benutzer hat keine Beschreibung des Problems eingegeben]"

        End If

        If DEBUG_MODE Then
            WriteLog("TicketLongText := [" & TicketLongText & "]", True)
        End If

        Return TicketLongText
    End Function

    ''' <summary>
    ''' Sender rules win over subject rules: each value from the sender lookup that is greater than
    ''' 0 is applied and flagged, and the subject lookup only fills fields the sender lookup left
    ''' open.
    ''' </summary>
    Private Sub ApplySenderAndSubjectRules(ByVal Subject As String, ByVal newTicket As newTicketClass)
        ' Nur, wenn das wirklich ein neues Ticket ist, werden jetzt die Regeln für den Absender abgearbeitet
        Dim cat1IsSetBySender As Boolean = False
        Dim groupIsSetBySender As Boolean = False
        Dim tickettypeIsSetBySender As Boolean = False
        Dim supporterIsSetBySender As Boolean = False
        Dim prioIsSetBySender As Boolean = False
        Dim desiredDateIsSetBySender As Boolean = False

        ' Suche ob Kategorie per Absender fix vergeben ist.
        Dim catIDResults As Hashtable = getCategory1IDFromSender(newTicket.ticketRealContactEmail)
        ' Keys may be missing from the sender result, so each one is checked with ContainsKey
        ' before its value is compared.
        If catIDResults.ContainsKey("CategoryID") AndAlso catIDResults("CategoryID") > 0 Then
            newTicket.ticketCategory1ID = catIDResults("CategoryID")
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde die Kategorie " & newTicket.ticketCategory1ID.ToString & " eingetragen.", True)
            cat1IsSetBySender = True
        End If

        If catIDResults.ContainsKey("TicketTypeID") AndAlso catIDResults("TicketTypeID") > 0 Then
            newTicket.TicketTypeID = catIDResults("TicketTypeID")
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde der Tickettyp " & newTicket.TicketTypeID.ToString & " eingetragen.", True)
            tickettypeIsSetBySender = True
        End If

        If catIDResults.ContainsKey("SupporterID") AndAlso catIDResults("SupporterID") > 0 Then
            ' A sender-based supporter only changes DEFAULT_SUPPORTER, while the subject rule
            ' below also writes ticketSupporterID.
            DEFAULT_SUPPORTER = catIDResults("SupporterID")
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde der Supporter " & DEFAULT_SUPPORTER & " eingetragen.", True)
            supporterIsSetBySender = True
            SupporterIsSet = True
        End If

        If catIDResults.ContainsKey("TicketPrioID") AndAlso catIDResults("TicketPrioID") > 0 Then
            newTicket.ticketPrio = catIDResults("TicketPrioID")
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde die Priorität " & newTicket.ticketPrio.ToString & " eingetragen.", True)
            prioIsSetBySender = True
            ' Setting the shared flag stops ProcessMail from replacing this priority with the mail
            ' header priority.
            PrioIsSet = True
        End If

        If catIDResults.ContainsKey("DesiredDate") AndAlso catIDResults("DesiredDate") > 0 Then
            ' The value is a number of days counted from today, e.g. 3 gives the date three days
            ' ahead at midnight, stored as a string.
            newTicket.ticketDesireDate = Date.Today.AddDays(catIDResults("DesiredDate")).ToString()
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde die Fälligkeit " & newTicket.ticketDesireDate.ToString & " eingetragen.", True)
            desiredDateIsSetBySender = True
            DesireDateIsSet = True
        End If

        If catIDResults.ContainsKey("GroupID") AndAlso catIDResults("GroupID") > 0 Then
            newTicket.ticketGroupID = catIDResults("GroupID")
            WriteLog("INFO - Für das Ticket mit Absender " & newTicket.ticketRealContactEmail & " wurde die GroupID " & newTicket.ticketGroupID.ToString & " eingetragen.", True)
            groupIsSetBySender = True
        End If

        ' The same variable is reused for the subject lookup; its keys are read directly, without
        ' ContainsKey.
        catIDResults = getCategory1IDFromSubject(Subject)

        ' Die Kategorie wird aufgrund der im Ticketbetreff stehenden Werte gesetzt.

        If (cat1IsSetBySender = False) AndAlso (catIDResults("CategoryID") > 0) Then
            newTicket.ticketCategory1ID = catIDResults("CategoryID")
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde die Kategorie " & newTicket.ticketCategory1ID.ToString & " eingetragen.", True)
        End If

        ' Die Gruppe wird aufgrund der im Ticketbetreff stehenden Werte gesetzt.

        If (groupIsSetBySender = False) AndAlso (catIDResults("GroupID") > 0) Then
            newTicket.ticketGroupID = catIDResults("GroupID")
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde die GroupID " & newTicket.ticketGroupID.ToString & " eingetragen.", True)
        End If

        ' Der Tickettyp wird aufgrund der im Ticketbetreff stehenden Werte gesetzt.

        If (tickettypeIsSetBySender = False) AndAlso (catIDResults("TicketTypeID") > 0) Then
            newTicket.TicketTypeID = catIDResults("TicketTypeID")
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde der Tickettyp " & newTicket.TicketTypeID.ToString & " eingetragen.", True)
        End If

        ' Der Supporter wird aufgrund der im Ticketbetreff stehenden Werte gesetzt.

        If (supporterIsSetBySender = False) AndAlso (catIDResults("SupporterID") > 0) Then
            DEFAULT_SUPPORTER = catIDResults("SupporterID")
            newTicket.ticketSupporterID = DEFAULT_SUPPORTER
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde der Supporter " & newTicket.ticketSupporterID.ToString & " eingetragen.", True)
            SupporterIsSet = True
        End If

        If (prioIsSetBySender = False) AndAlso (catIDResults("TicketPrioID") > 0) Then
            newTicket.ticketPrio = catIDResults("TicketPrioID")
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde die Priorität " & newTicket.ticketPrio.ToString & " eingetragen.", True)
            PrioIsSet = True
        End If

        ' The subject due date is only used when the sender rules set none.
        If (desiredDateIsSetBySender = False) AndAlso (catIDResults("DesiredDate") > 0) Then
            newTicket.ticketDesireDate = Date.Today.AddDays(catIDResults("DesiredDate")).ToString()
            DesireDateIsSet = True
            WriteLog("INFO - Für das Ticket mit Betreff " & Subject & " wurde das Fälligkeitsdatum " & newTicket.ticketDesireDate.ToString & " eingetragen.", True)
        End If

        If (DEBUG_MODE) Then
            WriteLog(" DEBUG -: DEF_CAT:" & DEFAULT_CAT.ToString & " Kategorie:" & newTicket.ticketCategory1ID.ToString & " Tickettyp:" & newTicket.TicketTypeID.ToString, True)
        End If
    End Sub

    ''' <summary>
    ''' Flattens address groups into single mailboxes and stores address at column 0 and name at
    ''' column 1; at most MAX_MAILRECIPIENTS_NUMBER entries each for Cc and To, while the loops
    ''' still run over all addresses.
    ''' </summary>
    Private Sub SetMailRecipients(ByVal email As IMail, ByVal newTicket As newTicketClass)
        '---------------------------------------
        ' Das waren die Empfänger des Tickets
        '---------------------------------------
        'Füllen des CC-Arrays
        Dim i As Integer = 0
        For Each ccAddress As MailAddress In email.Cc
            For Each mBox As MailBox In ccAddress.GetMailboxes()
                If i < MAX_MAILRECIPIENTS_NUMBER Then
                    newTicket.CCsArray(i, 0) = mBox.Address
                    newTicket.CCsArray(i, 1) = mBox.Name
                    i = i + 1
                End If
            Next
        Next
        'Füllen des To-Array
        Dim j As Integer = 0
        For Each toAddress As MailAddress In email.To
            For Each mBox As MailBox In toAddress.GetMailboxes()
                If j < MAX_MAILRECIPIENTS_NUMBER Then
                    newTicket.RecipientsArray(j, 0) = mBox.Address
                    newTicket.RecipientsArray(j, 1) = mBox.Name
                    j = j + 1
                End If
            Next
        Next

        If (DEBUG_MODE) Then
            WriteLog(" DEBUG -: Empfänger CC: [" & i.ToString & "], To: [" & j.ToString & "]", True)
        End If
    End Sub

    ''' <summary>
    ''' Saves real attachments into the temporary attachment folder and adds them to the ticket;
    ''' embedded images are saved only when the mail has no real attachments.
    ''' </summary>
    Private Sub SaveMailAttachments(ByVal email As IMail, ByVal newTicket As newTicketClass)
        Dim attachPath As String = System.AppDomain.CurrentDomain.BaseDirectory & TMP_ATTACH_DIR

        If email.Attachments.Count > 0 Then
            ' Das Mail hat einen Anhang -> speichern
            Try
                For Each mime As MimeData In email.Attachments
                    If (DEBUG_MODE) Then
                        WriteLog("   -> Attachment-Name: [" & mime.FileName & "], Length: [" & mime.Data.Length.ToString & "]", True)
                    End If
                    ' A missing folder skips every attachment with a log line instead of failing
                    ' the mail.
                    If Not Directory.Exists(attachPath) Then
                        WriteLog("   -> Attachment-Path does not exists: [" & attachPath & "]", True)
                        Continue For
                    End If

                    Dim fileName As String
                    ' Name order: own file name, then Content-ID plus an extension from the
                    ' content type, then SafeFileName, then a generated name with .dat.
                    If mime.FileName <> "" Then
                        ' Dateinamen bereinigen...
                        ' die werden nachher in HM nochmal gesäubert...
                        fileName = CleanFileName(mime.FileName)
                    ElseIf mime.ContentId IsNot Nothing Then
                        If mime.ContentId.ToString() <> "" Then
                            fileName = CleanFileName(mime.ContentId.ToString() & "." & helpFunctions.getExtension(mime.ContentType.ToString()))
                        Else
                            fileName = helpFunctions.generateFileName() & ".dat"
                        End If
                    ElseIf mime.SafeFileName <> "" Then
                        fileName = mime.SafeFileName
                    Else
                        fileName = helpFunctions.generateFileName() & ".dat"
                    End If
                    ' Per-attachment Try so one broken part does not stop the others.
                    Try
                        SaveMailAttachment(mime, fileName, newTicket)
                    Catch ex As Exception
                        WriteLog("   -> Error on Attachment: [" & ex.ToString & "]", True)
                    End Try
                Next
            Catch ex As Exception
                WriteLog("   -> Error on Attachment: [" & ex.ToString & "]", True)
            End Try
        ElseIf email.Visuals.Count > 0 Then

            ' Visual parts fall back to Content-ID or a generated .dat name; there is no per-item
            ' Try, so an exception here reaches ProcessMail.
            For Each visual As MimeData In email.Visuals

                If (DEBUG_MODE) Then
                    WriteLog("   -> Attachment in VISUAL Name: [" & visual.FileName & "], ContentID:[" & visual.ContentId.ToString & "], ContentType:[" & visual.ContentType.ToString & "], Length: [" & visual.Data.Length.ToString & "]", True)
                End If
                Dim fileName As String
                If visual.FileName <> "" Then
                    fileName = helpFunctions.CleanFileName(visual.FileName)
                ElseIf visual.ContentId.ToString <> "" Then
                    fileName = helpFunctions.CleanFileName(visual.ContentId.ToString & "." & helpFunctions.getExtension(visual.ContentType.ToString))
                Else
                    fileName = helpFunctions.generateFileName & ".dat"
                End If
                SaveMailAttachment(visual, fileName, newTicket)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stellt sicher, daß die Namen der in die IFrame-Verarbeitung einzubettenden Bilddateien eindeutig sind.
    ''' Muss vorher durchgeführt werden, wenn die Sichtteile einer eMail gespeichert werden,
    ''' weil (anders als Dateianlagen) deren gespeicherte Namen anschließend unverändert
    ''' in die IFrame-Verarbeitung übernommen werden müßen. Dies geschieht in <see cref="MoveMail2Upload"/>.
    ''' </summary>
    ''' <param name="email">Die elektronische Nachricht.</param>
    ''' <remarks>
    ''' Die Bilder selbst werden nB nicht sichergestellt, sie sind also nach diesem Funktionsaufruf noch nicht gespeichert.
    ''' </remarks>
    Friend Sub MakeVisualFileNamesUnique(ByVal email As IMail)
        ' Case-insensitive, so "Image.png" and "image.png" count as the same name.
        Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each visual As MimeData In email.Visuals
            ' Parts with an empty SafeFileName are neither renamed nor reserved.
            Dim fileName As String = visual.SafeFileName

            If Not String.IsNullOrEmpty(fileName) Then
                If usedNames.Contains(fileName) Then   ' Dateiname mit dieser Nachricht bereits aufgetreten?
                    ' Bennene Datei um:
                    ' Wenn "image.png" bereits benutzt wird prüft
                    ' "image_1.png" auf Neben- und "image_2.png" auf Mehrfachverfügbarkeit - inkrementiert nach Bedarf.
                    Dim extension As String = IO.Path.GetExtension(fileName)
                    Dim baseFileName As String = fileName.Substring(0, fileName.Length - extension.Length)

                    Dim i As Integer = 1
                    Do
                        ' Example: image.png, IMAGE.png, image.png become image.png, IMAGE_1.png
                        ' and image_2.png, because image_1.png already matches IMAGE_1.png
                        ' case-insensitively.
                        fileName = String.Concat(baseFileName, "_", i, extension)
                        i += 1
                    Loop While usedNames.Contains(fileName)

                    If DEBUG_MODE Then
                        WriteLog("   -> Eingebettetes Bild [" & visual.SafeFileName & "] umbenannt in [" & fileName & "]", True)
                    End If

                    ' The new name is written back to the part, so the later HTML save and
                    ' MoveMail2Upload use it.
                    visual.FileName = fileName
                End If

                usedNames.Add(fileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves one part under a name not yet in ticketAttachments, runs the danger check on the
    ''' written file, and lists the name only if the file passed; a rejected file is deleted again.
    ''' </summary>
    Private Sub SaveMailAttachment(ByVal mime As MimeData, ByVal FileName As String, ByVal newTicket As newTicketClass)
        FileName = AddPostfixIfExist(FileName, newTicket.ticketAttachments, "")
        ' The folder is written literally here; it matches TMP_ATTACH_DIR, which the other steps
        ' use.
        Dim filePath As String = System.AppDomain.CurrentDomain.BaseDirectory & "Attachments\" & FileName

        If DEBUG_MODE Then
            WriteLog("   -> Attachment-Temp-fileName: [" & FileName & "]", True)
        End If

        mime.Save(filePath)

        ' The check reads the saved file, so it must run after Save.
        If (IsDangerousFile(filePath)) Then
            WriteLog("Die Datei aus dem Anhang [" & FileName & "] wurde als gefährlich erkannt und wird nicht hochgeladen.", True)
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Else
            newTicket.ticketAttachments &= FileName & "|"
        End If
    End Sub

    ''' <summary>
    ''' True only when the row exists and archived parses as the integer 1; a missing row, NULL, a
    ''' non-numeric value or a query error all give False.
    ''' </summary>
    Private Function checkTicketIsArchived(TicketID As Integer) As Boolean


        Dim cmd As OleDbCommand = Nothing             ' SQL-Kommando  
        Dim dRead1 As OleDbDataReader = Nothing       ' Reader zur Verarbeitung  

        checkTicketIsArchived = False

        Try
            Dim strSQL As String = "SELECT archived FROM hm_Ticket WHERE ID = " & TicketID

            cmd = New OleDbCommand(strSQL, sqlConn)
            ' SingleRow because the ID identifies one ticket; the Finally block closes reader and
            ' command in every case.
            dRead1 = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If dRead1.Read() Then
                If Not IsDBNull(dRead1("archived")) Then
                    Dim value As Integer
                    If Integer.TryParse(dRead1("archived").ToString(), value) Then
                        checkTicketIsArchived = value = 1
                    Else
                        checkTicketIsArchived = False
                    End If
                Else
                    checkTicketIsArchived = False
                End If
            Else
                checkTicketIsArchived = False
            End If

        Catch ex As Exception
            WriteLog("Fehler in <checkTicketIsArchived>: " & ex.Message)
            checkTicketIsArchived = False
        Finally
            If dRead1 IsNot Nothing Then
                dRead1.Close()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try


    End Function

    ''' <summary>
    ''' Loads the account list with the argument True, copies each account's settings like Main_DBG,
    ''' and for accounts using MSOfficeOAuth only connects and disconnects again; no messages are
    ''' read.
    ''' </summary>
    Sub generateTokensForMailaddresses()
        fillMaillAccountsArray(True)
        For Each CurrentMailAccount As MailAccount In MAILACCOUNTS

            If CurrentMailAccount Is Nothing Then
                Exit For
            End If

            POP3_SRV = CurrentMailAccount.MailServer
            POP3_USR = CurrentMailAccount.MailUser
            POP3_PWD = CurrentMailAccount.MailPassword
            DEFAULT_CAT = CurrentMailAccount.CategoryID
            DEFAULT_GROUP = CurrentMailAccount.GroupID
            DEFAULT_SUPPORTER = CurrentMailAccount.SupporterID
            DEFAULT_CONTACT = CurrentMailAccount.ContactID
            POP3_LEAVE_MSG = CurrentMailAccount.LeaveMessages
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

            ' Accounts with any other secure-connection setting are skipped entirely.
            If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then

                OAUTH_CLIENTID = CurrentMailAccount.ClientID
                OAUTH_TENANTID = CurrentMailAccount.TenantID

                WriteLog(" -> ClientID:" + vbTab + "[" + OAUTH_CLIENTID + "]")
                WriteLog(" -> TenantID:" + vbTab + "[" + OAUTH_TENANTID + "]")

                If CONNECTIONTYPE = "IMAP" Then
                    If popClientModule.Connect2IMAPSrv() Then
                        popClientModule.DisconnectIMAPSrv()
                    End If
                Else
                    If popClientModule.Connect2POP3Srv() Then
                        popClientModule.DisconnectPOP3Srv()
                    End If
                End If
            End If
        Next
    End Sub

#Region "Dangerous File and Name Check"
    ''' <summary>
    ''' Rejects a saved file by three checks in this order: size over 104857600 bytes, a listed
    ''' extension, or a listed text fragment found anywhere in the content.
    ''' </summary>
    Function IsDangerousFile(ByVal PathToFile As String) As Boolean

        Dim MaxFileSize As Long = 104857600 ' in bytes = 100MB
        Dim DangerousFileExtensions As New List(Of String) From {"exe", "php", "asp", "php5", "p7s"}

        Dim FileInfo As New FileInfo(PathToFile)

        If (FileInfo.Length > MaxFileSize) Then
            ' Überprüfung auf Dateigröße
            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod.Name & "> Die hochgeladene Datei [" & FileInfo.Name & "] ist zu groß und wird nicht verarbeitet [" & FileInfo.Length & "].")
            Return True
        End If
        ' Compared lower case without the dot, e.g. "Report.PHP" yields "php" and is rejected; a
        ' file without an extension yields "" and passes this step.
        Dim extension As String = FileInfo.Extension.TrimStart(".").ToLower()
        If DangerousFileExtensions.Contains(extension) Then
            ' Überprüfung auf Dateinamenerweiterung
            WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod.Name & "> Die hochgeladene Datei [" & FileInfo.Name & "] enthält die Dateinamenerweiterung [" & extension & "]. Dieser Dateityp ist nicht erlaubt. Die Datei wird nicht verarbeitet.")
            Return True
        End If

        Dim CriticalTermsList As New List(Of String) From {"<?php", "system(", "exec(", "shell_exec(", "passthru("}
        ' The whole file, up to the size limit, is read as text and searched case-insensitively,
        ' so binary files are scanned too.
        Dim fileContent As String = File.ReadAllText(FileInfo.FullName)
        For Each term In CriticalTermsList
            If fileContent.IndexOf(term, StringComparison.OrdinalIgnoreCase) <> -1 Then
                ' Überprüfung der kritischen Ausdrücke
                WriteLog("INFO - <" & System.Reflection.MethodBase.GetCurrentMethod.Name & "> Die hochgeladene Datei [" & FileInfo.Name & "] enthält die kritische Begriffe [" & term & "]. Aus Sicherheitsgründen wird die Datei nicht verarbeitet.")
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Returns filename unchanged when the list is Nothing or does not contain it; otherwise
    ''' appends "_", postfix and a counter before the extension until the result is absent, e.g.
    ''' "scan.pdf" in "scan.pdf|" becomes "scan_1.pdf", with postfix "x" "scan_x1.pdf".
    ''' </summary>
    Public Function AddPostfixIfExist(ByVal filename As String, ByVal processedFilenames As String, ByVal postfix As String) As String
        ' Contains is a substring test on the whole "|"-separated string, so a name also counts as
        ' taken when it appears inside a longer listed name.
        If Not processedFilenames Is Nothing AndAlso processedFilenames.Contains(filename) Then
            Dim newFileName As String = filename
            Dim extension As String = Path.GetExtension(filename)
            Dim baseFileName As String = filename.Substring(0, filename.Length - extension.Length)
            Dim counter As Integer = 1
            While processedFilenames.Contains(newFileName)
                newFileName = baseFileName & "_" & postfix & counter & extension
                counter += 1
            End While
            Return newFileName
        Else
            Return filename
        End If
    End Function
#End Region

    ''' <summary>
    ''' Identifies one message on the server, by IMAP UID or by POP3 sequence number, so the
    ''' disposal routines can act on it without knowing the protocol.
    ''' </summary>
    Private Class MailOnServer
        ''' <summary>
        ''' Selects which of Uid or Number is meaningful; the factories set the other one to 0.
        ''' </summary>
        Public ReadOnly IsImap As Boolean
        Private ReadOnly Uid As Long
        Private ReadOnly Number As Integer

        ''' <summary>
        ''' Private so instances are only created through ForImap and ForPop3.
        ''' </summary>
        Private Sub New(ByVal IsImap As Boolean, ByVal Uid As Long, ByVal Number As Integer)
            Me.IsImap = IsImap
            Me.Uid = Uid
            Me.Number = Number
        End Sub

        Public Shared Function ForImap(ByVal Uid As Long) As MailOnServer
            Return New MailOnServer(True, Uid, 0)
        End Function

        Public Shared Function ForPop3(ByVal Number As Integer) As MailOnServer
            Return New MailOnServer(False, 0, Number)
        End Function

        ''' <summary>
        ''' IMAP deletes by UID without a result check; POP3 deletes by number through
        ''' DeleteEmailMsg and logs success or failure.
        ''' </summary>
        Public Sub Delete()
            WriteLog(" INFO - Email wird jetzt vom Server gelöscht ...")
            If IsImap Then
                popClientModule.imapClient.DeleteMessageByUID(Uid)
                Return
            End If
            If popClientModule.DeleteEmailMsg(Number) Then
                WriteLog(" INFO - Nachricht wurde erfolgreich gelöscht.")
            Else
                WriteLog("Fehler in <CheckPOP3Srv><DelMsg>: - Nachricht konnte nicht gelöscht werden!")
            End If
        End Sub

        ''' <summary>
        ''' POP3 has no read flag, so for POP3 messages this and MarkUnseen do nothing.
        ''' </summary>
        Public Sub MarkSeen()
            If IsImap Then
                popClientModule.imapClient.MarkMessageSeenByUID(Uid)
            End If
        End Sub

        Public Sub MarkUnseen()
            If IsImap Then
                popClientModule.imapClient.MarkMessageUnseenByUID(Uid)
            End If
        End Sub

        ''' <summary>
        ''' Moves the message into IMAPFOLDER only for IMAP and only when that folder exists;
        ''' otherwise the message stays where it is.
        ''' </summary>
        Public Sub MoveToProcessedFolder()
            If IsImap AndAlso IMAPFOLDER_EXISTS Then
                popClientModule.imapClient.MoveByUID(Uid, IMAPFOLDER)
            End If
        End Sub

        ''' <summary>
        ''' For IMAP, sends a NOOP so the client and server exchange pending state before the move
        ''' in FinishMail; for POP3 nothing happens.
        ''' </summary>
        Public Sub Sync()
            If IsImap Then
                popClientModule.imapClient.Noop()
            End If
        End Sub
    End Class

End Module
