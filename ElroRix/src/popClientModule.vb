' Opens and closes mail-server sessions for the service. It can open an IMAP or POP3 session for
' the configured account, or a POP3 session for credentials the caller passes in. Every setting is
' read from shared module-level globals, and each connected client is kept in the public popClient
' or imapClient field, where the Disconnect functions and DeleteEmailMsg pick it up. In
' MSOfficeOAuth mode, a token is first requested silently from MSAL, backed by a per-account cache
' file, and an interactive sign-in is the fallback. That token is stored with WriteAccessTokenInDB
' and then used for an OAuth2 login to Office 365. Connect failures are logged and counted in a
' shared counter, and the admin is mailed each time that counter reaches 30.
Imports Limilabs.Client
Imports Limilabs.Client.POP3
Imports Limilabs.Client.IMAP
Imports Microsoft.Identity.Client

Module popClientModule

    ''' <summary>
    ''' Shared POP3 session, replaced by a new instance on every Connect2POP3Srv or
    ''' Connect2OtherPOP3Srv call and used afterwards by DeleteEmailMsg and DisconnectPOP3Srv.
    ''' </summary>
    Public popClient As Pop3
    ''' <summary>
    ''' Shared IMAP session, recreated on every Connect2IMAPSrv call and closed by
    ''' DisconnectIMAPSrv.
    ''' </summary>
    Public imapClient As Imap

    ''' <summary>
    ''' Returns imapClient.Connected once INBOX has been selected. It returns False in MSGraphAPI
    ''' mode and whenever the outer Catch is reached. In OAuth mode it returns True right after
    ''' login when SERVICE_ACTIVE is not 1. A TLS retry hands back the result of the recursive call.
    ''' </summary>
    Public Function Connect2IMAPSrv() As Boolean
        Connect2IMAPSrv = False

        Try
            ' Counted once per call, so each recursive retry below adds one more.
            CntConnectionTries += 1

            imapClient = New IMAP()

            ' Graph-API accounts are refused before any network work, so the caller simply sees a
            ' failed connect.
            If POP3_SECURE_CONNECTION = "MSGraphAPI" Then
                WriteLog("Der Account ist auf Graph-API eingestellt. Dazu muss ein andere HM-Service-Dienst verwendet werden.")
                Return False
            End If

            ' #### Debugging-Bereich - begin
            If DEBUG_MODE = True Then
                WriteLog(" -> Nochmal die Parameter: ")
                WriteLog(" -> SERVER:" & vbTab & vbTab & vbTab & "[" & POP3_SRV & "]")
                WriteLog(" -> USER:" & vbTab & vbTab & vbTab & "[" & POP3_USR & "]")
                If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then
                    WriteLog(" -> ClientID:" & vbTab & vbTab & vbTab & "[" & OAUTH_CLIENTID & "]")
                    WriteLog(" -> TenantID:" & vbTab & vbTab & vbTab & "[" & OAUTH_TENANTID & "]")
                Else
                    ' Only the length of the password is logged, never its value.
                    WriteLog(" -> POP3_PWD:" & vbTab & vbTab & vbTab & "[*Geheim*]" &
                             "  Länge: " & POP3_PWD.Length & " Zeichen")
                End If

                WriteLog(" -> POP3_SECURE_CONNECTION:" & vbTab & vbTab & "[" & POP3_SECURE_CONNECTION.ToString & "]")
            End If

            ' #### Debugging-Bereich - end

            If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then

                If DEBUG_MODE = True Then WriteLog(" INFO - <Connect2IMAPSrv> mit OAuth an Office365 ", True)

                Dim Client_ID As String = OAUTH_CLIENTID
                Dim TenantID As String = OAUTH_TENANTID

                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... Client- & TenantID gesetzt... ", True)
                End If

                USED_MAILACCOUNT_TO_AUTH = POP3_USR
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... USED_MAILACCOUNT_TO_AUTH = " & POP3_USR.ToString & " ... ",
                             True)
                End If

                ' The default redirect URI is what the interactive sign-in fallback below uses.
                Dim app As IPublicClientApplication =
                        PublicClientApplicationBuilder.Create(Client_ID).WithTenantId(TenantID).WithDefaultRedirectUri.
                            Build()
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ...PublicClientApplicationBuilder initialisiert ... ", True)
                End If
                TokenCacheHelper._fileName = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                               USED_MAILACCOUNT_TO_AUTH & ".bin3")
                ' The cache is hooked up before the account lookup and the silent request, so both
                ' can draw on what earlier runs stored in the file.
                TokenCacheHelper.EnableSerialization(app.UserTokenCache)

                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ...TokenCacheHelper initialisiert ... ", True)
                End If

                ' offline_access lets MSAL hold a refresh token. Connect2POP3Srv requests the same
                ' scope set against the same cache file, so a token obtained by either function
                ' can be reused by the other.
                Dim _scopes = New String() {"offline_access", "email", "https://outlook.office.com/IMAP.AccessAsUser.All",
                                            "https://outlook.office.com/POP.AccessAsUser.All",
                                            "https://outlook.office.com/SMTP.Send"}

                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ...scopes gesetzt ... ", True)
                End If

                Dim identifiedUserName As String
                Dim accessToken As String

                ' Blocks on the async lookup. When the cache holds no account, the result is
                ' Nothing, the silent request below then raises MsalUiRequiredException, and the
                ' interactive sign-in takes over.
                Dim _userAccount As IAccount = app.GetAccountsAsync.Result.FirstOrDefault
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ...Account-Daten abgerufen ... ", True)
                End If

                ' Only MsalUiRequiredException falls back to interactive sign-in. Any other token
                ' error leaves this Try and is handled by the outer Catch as a failed connect.
                Try
                    Dim slncACResult As AuthenticationResult =
                            app.AcquireTokenSilent(_scopes, _userAccount).ExecuteAsync.GetAwaiter().GetResult()
                    ' The user name from the token result is used for the OAuth login, not
                    ' POP3_USR.
                    identifiedUserName = slncACResult.Account.Username
                    accessToken = slncACResult.AccessToken

                Catch ex As MsalUiRequiredException
                    ' da stimmt was nicht... Benutzer sich nochmal anmelden
                    Dim interACResult As AuthenticationResult =
                            app.AcquireTokenInteractive(_scopes).ExecuteAsync.Result()
                    ' The interactive sign-in blocks until the user completes it, and its result
                    ' is used exactly like the silent one.
                    identifiedUserName = interACResult.Account.Username
                    accessToken = interACResult.AccessToken

                End Try

                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... userName [" & identifiedUserName &
                             "] aus Token extrahiert ... ", True)
                End If

                ' The token is stored before connecting, so it is kept even if the IMAP connect or
                ' login below fails.
                WriteAccessTokenInDB(identifiedUserName, accessToken)
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... Refreshtoken in DB gespeichert ... ", True)
                End If

                ' Office 365 connections are limited to TLS 1.2.
                imapClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... imap-Connection auf tls1.2 gesetzt ... ", True)
                End If
                ' Connect and login errors here are only logged, not returned. Execution then
                ' continues with SelectInbox after the outer If.
                Try
                    If DEBUG_MODE = True Then
                        WriteLog(" INFO - <Connect2IMAPSrv> ... beginne Connectionaufbau ", True)
                    End If

                    ' The host is fixed, so POP3_SRV is ignored in OAuth mode. ConnectSSL without
                    ' a port uses the library's default SSL port.
                    imapClient.ConnectSSL("outlook.office365.com")
                    If DEBUG_MODE = True Then
                        CntConnectionTries = 0
                        WriteLog(" INFO - <Connect2IMAPSrv> ... Verbindung via OAuth aufgebaut. Login... ",
                                 True)
                    End If

                    imapClient.LoginOAUTH2(identifiedUserName, accessToken)
                    If DEBUG_MODE = True Then
                        WriteLog(" INFO - <Connect2IMAPSrv> ... Login via OAuth erfolgt. Ermittle INBOX  ",
                                 True)
                    End If

                    ' With the service inactive, this returns True after login without selecting
                    ' INBOX or checking the processed-mail folder.
                    If SERVICE_ACTIVE <> 1 Then
                        WriteLog(" INFO - <Connect2IMAPSrv> Service nicht Aktiv - Abbruch  ", True)
                        Return True
                    End If

                Catch ex As Exception
                    WriteLog("Fehler in <Connect2IMAPSrv>: " & ex.Message)

                End Try
            Else

                ' Use default SSL port 993 if port is not specified
                If POP3_SSL = 1 Or POP3_SECURE_CONNECTION = "TLS" Then
                    If DEBUG_MODE = True Then
                        WriteLog(" INFO - <Connect2IMAPSrv> Versuche TLS-Verbindung über Port 993 aufzubauen... ",
                                 True)
                    End If
                    ' Validate accepts only certificates that have no SSL policy errors.
                    AddHandler imapClient.ServerCertificateValidate, AddressOf Validate

                    ' Trace with ForceTLS12 True and USETLS12 False: the connect fails, ForceTLS12
                    ' becomes False, AlreadyTriedTLS becomes True, and the recursive call takes
                    ' the Else branch with default protocols. Because AlreadyTriedTLS is already
                    ' set, a second failure there ends with an error log and admin mail instead of
                    ' another retry.
                    If ForceTLS12 = True Or USETLS12 = True Then
                        If DEBUG_MODE = True Then
                            WriteLog(
                                " INFO - <Connect2IMAPSrv> Versuche TLS-Verbindung mit erzwungenem TLS 1.2 über Port 993 aufzubauen... ",
                                True)
                        End If
                        imapClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12

                        Try
                            imapClient.ConnectSSL(POP3_SRV)
                        Catch ex As Exception
                            ForceTLS12 = False
                            AlreadyTriedTLS = True
                            ' The recursive call performs the whole setup itself, so its result
                            ' becomes this call's result and the rest is skipped.
                            Connect2IMAPSrv = Connect2IMAPSrv()
                            Exit Function
                        End Try
                    Else
                        If DEBUG_MODE = True Then
                            WriteLog(
                                " INFO - <Connect2IMAPSrv> Versuche TLS-Verbindung OHNE erzwungenem TLS 1.2 über Port 993 aufzubauen... ",
                                True)
                        End If
                        Try
                            ' Port 993 is given explicitly on this path.
                            imapClient.ConnectSSL(POP3_SRV, 993)
                        Catch ex As Exception
                            ' The first failure without forced TLS 1.2 switches ForceTLS12 on and
                            ' retries once. Both flags are shared globals, so the chosen mode
                            ' persists for later calls.
                            If AlreadyTriedTLS = False Then
                                ForceTLS12 = True
                                Connect2IMAPSrv = Connect2IMAPSrv()
                            Else
                                WriteLog(
                                    " ERROR - <Connect2IMAPSrv> Verbindung zum IMAP-Server [" & POP3_SRV &
                                    "] für den Account [" &
                                    POP3_USR & "] konnte nicht hergestellt werden", True)
                                SendEmail2AdminError(
                                    "Verbindung zum IMAP-Server [" & POP3_SRV &
                                    "] für den Account [" &
                                    POP3_USR & "] konnte nicht hergestellt werden")
                            End If
                            ' Reached after the retry, whose result is already assigned, and after
                            ' the final error, which leaves the return value False.
                            Exit Function
                        End Try

                    End If
                Else
                    If DEBUG_MODE = True Then
                        WriteLog(
                            " INFO - <Connect2IMAPSrv> Versuche unverschluesselte Verbindung über Port 143 aufzubauen... ",
                            True)
                    End If
                    AddHandler imapClient.ServerCertificateValidate, AddressOf Validate
                    ' The validation handler is attached before this plain connect so that it also
                    ' governs the certificate check if STARTTLS upgrades the link.
                    imapClient.Connect(POP3_SRV, 143)
                    If POP3_SECURE_CONNECTION = "STARTTLS" Then
                        If DEBUG_MODE = True Then
                            WriteLog(" INFO - <Connect2IMAPSrv> Versuche StartTLS Verbindung über Port 143 aufzubauen... ",
                                     True)
                        End If
                        ' The upgrade happens before Login, so in STARTTLS mode the credentials
                        ' travel encrypted.
                        imapClient.StartTLS()
                    End If
                End If

                If DEBUG_MODE = True Then
                    CntConnectionTries = 0
                    WriteLog(" INFO - <Connect2IMAPSrv> ... Verbindung aufgebaut. Login... ", True)
                End If
                ' Both the implicit-TLS path and the port-143 path use username and password
                ' login.
                imapClient.Login(POP3_USR, POP3_PWD)
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> ... Login erfolgt. Ermittle INBOX  ", True)
                End If
            End If

            ' Both the OAuth path and the password path arrive here, including after an OAuth
            ' connect error that was only logged.
            imapClient.SelectInbox()
            Connect2IMAPSrv = imapClient.Connected
            If DEBUG_MODE = True Then
                WriteLog(" INFO - <Connect2IMAPSrv> ... IMAP Connection erfolgreich.  ", True)
            End If

            ' A folder for processed mails is ensured only when messages stay on the server and a
            ' folder name is configured.
            If POP3_LEAVE_MSG = True And IMAPFOLDER <> "" Then
                If DEBUG_MODE = True Then
                    WriteLog(" INFO - <Connect2IMAPSrv> Verzeichnis [" & IMAPFOLDER & "] fuer verarbeitet Mails anlegen... ", True)
                End If
                ' Check if Mailfolder exist for this processed Mails
                ' get a list of all the folders
                Dim folders As List(Of FolderInfo) = imapClient.GetFolders()

                ' find the folder in the list of folders
                Dim targetFolder As FolderInfo = folders.Find(Function(folder) folder.Name = IMAPFOLDER)
                ' A missing folder is created, and the folder list is reloaded so the lookup below
                ' sees the new folder.
                If targetFolder Is Nothing Then
                    imapClient.CreateFolder(IMAPFOLDER)
                    ' reload the list of folders
                    folders = imapClient.GetFolders()
                End If
                ' The second lookup confirms the folder really exists. IMAPFOLDER_EXISTS then
                ' records whether it can be used.
                targetFolder = folders.Find(Function(folder) folder.Name = IMAPFOLDER)
                If targetFolder Is Nothing Then
                    IMAPFOLDER_EXISTS = False
                    If DEBUG_MODE = True Then WriteLog(" INFO - <Connect2IMAPSrv> Verzeichnis [" & IMAPFOLDER & "] fuer verarbeitet Mails konnte nicht erstellt werden (existiert nicht) ", True)
                Else
                    IMAPFOLDER_EXISTS = True
                    If DEBUG_MODE = True Then WriteLog(" INFO - <Connect2IMAPSrv> Verzeichnis [" & IMAPFOLDER & "] fuer verarbeitet Mails existiert (jetzt)... ", True)
                End If
            End If
        Catch ex As Exception
            WriteLog("Fehler in <Connect2IMAPSrv>: " & ex.Message)
            ' Errors are counted only when a failure-mail recipient is configured. The counter is
            ' shared with Connect2POP3Srv, so failures from both functions add up, and the admin
            ' is mailed on each count of 30 before the counter restarts at 0.
            If FAILED_SMTP_TO <> "" Then
                MAIL_ERRORCOUNTER += 1
                If MAIL_ERRORCOUNTER = 30 Then
                    Call SendEmail2AdminError("Fehler in <Connect2IMAPSrv>: " & ex.Message)
                    MAIL_ERRORCOUNTER = 0
                End If
            End If

            Connect2IMAPSrv = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once logged in, and popClient stays connected for DeleteEmailMsg. Every mode
    ''' other than MSOfficeOAuth, MSGraphAPI included, goes down the password path. Unlike the IMAP
    ''' variant, there is no TLS fallback retry here.
    ''' </summary>
    Public Function Connect2POP3Srv() As Boolean
        Connect2POP3Srv = False
        Try
            popClient = New POP3()

            If POP3_SECURE_CONNECTION = "MSOfficeOAuth" Then

                If DEBUG_MODE = True Then WriteLog(" INFO - <Connect2POP3Srv> mit OAuth an Office365 ", True)

                Dim Client_ID As String = OAUTH_CLIENTID
                Dim TenantID As String = OAUTH_TENANTID

                USED_MAILACCOUNT_TO_AUTH = POP3_USR

                Dim app As IPublicClientApplication =
                        PublicClientApplicationBuilder.Create(Client_ID).WithTenantId(TenantID).WithDefaultRedirectUri.
                            Build()
                ' Uses the same per-account cache file name as Connect2IMAPSrv.
                TokenCacheHelper._fileName = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                               USED_MAILACCOUNT_TO_AUTH & ".bin3")
                TokenCacheHelper.EnableSerialization(app.UserTokenCache)

                Dim _scopes = New String() {"offline_access", "email", "https://outlook.office.com/IMAP.AccessAsUser.All",
                                            "https://outlook.office.com/POP.AccessAsUser.All",
                                            "https://outlook.office.com/SMTP.Send"}

                Dim identifiedUserName As String
                Dim accessToken As String

                ' When the cache holds no account, Nothing is passed on, and the silent request
                ' falls through to interactive sign-in.
                Dim _userAccount As IAccount = app.GetAccountsAsync.Result.FirstOrDefault
                Try
                    Dim slncACResult As AuthenticationResult =
                            app.AcquireTokenSilent(_scopes, _userAccount).ExecuteAsync.GetAwaiter().GetResult()
                    identifiedUserName = slncACResult.Account.Username
                    accessToken = slncACResult.AccessToken

                Catch ex As MsalUiRequiredException
                    ' da stimmt was nicht... Benutzer sich nochmal anmelden
                    Dim interACResult As AuthenticationResult =
                            app.AcquireTokenInteractive(_scopes).ExecuteAsync.Result()
                    identifiedUserName = interACResult.Account.Username
                    accessToken = interACResult.AccessToken

                End Try

                ' The token is stored before connecting, just as in the IMAP variant.
                WriteAccessTokenInDB(identifiedUserName, accessToken)

                popClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12
                Try
                    ' Port 995 is given explicitly, and only TLS 1.2 is enabled.
                    popClient.ConnectSSL("outlook.office365.com", 995)
                    If DEBUG_MODE = True Then
                        CntConnectionTries = 0
                        WriteLog(" INFO - <Connect2POP3Srv> ... Verbindung via OAuth aufgebaut. Login... ",
                                 True)
                    End If

                    popClient.LoginOAUTH2(identifiedUserName, accessToken)
                    If DEBUG_MODE = True Then
                        WriteLog(" INFO - <Connect2POP3Srv> ... Login via OAuth erfolgt. Ermittle INBOX  ",
                                 True)
                    End If

                    ' As in the IMAP variant, an inactive service returns True as soon as login
                    ' has succeeded.
                    If SERVICE_ACTIVE <> 1 Then
                        Return True
                    End If

                Catch ex As Exception
                    WriteLog("Fehler in <Connect2POP3Srv>: " & ex.Message)
                    ' An OAuth connect or login failure returns False directly. It never reaches
                    ' the outer Catch, so it is not counted in MAIL_ERRORCOUNTER.
                    Return False
                End Try
            Else

                If POP3_SSL = 1 Or POP3_SECURE_CONNECTION = "TLS" Then
                    AddHandler popClient.ServerCertificateValidate, AddressOf Validate
                    ' Implicit TLS on the library's default SSL port for POP3.
                    popClient.ConnectSSL(POP3_SRV)
                Else
                    ' The validation handler is needed only when the connection will be upgraded,
                    ' since a plain connection has no certificate to check.
                    If POP3_SECURE_CONNECTION = "STARTTLS" Then
                        AddHandler popClient.ServerCertificateValidate, AddressOf Validate
                    End If
                    popClient.Connect(POP3_SRV)
                    If POP3_SECURE_CONNECTION = "STARTTLS" Then
                        ' STLS upgrades the session before Login sends the password.
                        popClient.STLS()
                    End If
                End If

                popClient.Login(POP3_USR, POP3_PWD)

            End If

            If DEBUG_MODE = True Then
                WriteLog(" INFO - <ConnectPOP3Srv> Verbindung zum MailServer [" & _
                         POP3_SRV.ToString & " (" & POP3_USR.ToString & ")] aufgebaut.", True)
            End If
            ' Only reached when no exception was thrown.
            Connect2POP3Srv = True

        Catch ex As Exception
            WriteLog("Fehler in <ConnectPOP3Srv>: " & ex.Message)
            If FAILED_SMTP_TO <> "" Then
                MAIL_ERRORCOUNTER += 1
                If MAIL_ERRORCOUNTER = 30 Then
                    Call SendEmail2AdminError("Fehler in <ConnectPOP3Srv>: " & ex.Message)
                    MAIL_ERRORCOUNTER = 0
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' The server and credentials come from the arguments, but the encryption mode still comes from
    ''' the global POP3_SSL and POP3_SECURE_CONNECTION. OAuth is never used here. The new session
    ''' replaces whatever popClient held, and errors are logged but not counted.
    ''' </summary>
    Public Function Connect2OtherPOP3Srv(MailSrv As String, MailUser As String, MailPw As String) As Boolean
        Connect2OtherPOP3Srv = False

        Try
            popClient = New POP3()
            If POP3_SSL = 1 Or POP3_SECURE_CONNECTION = "TLS" Then
                AddHandler popClient.ServerCertificateValidate, AddressOf Validate
                popClient.ConnectSSL(MailSrv)
            Else
                If POP3_SECURE_CONNECTION = "STARTTLS" Then
                    AddHandler popClient.ServerCertificateValidate, AddressOf Validate
                End If
                popClient.Connect(MailSrv)
                If POP3_SECURE_CONNECTION = "STARTTLS" Then
                    popClient.STLS()
                End If
            End If

            popClient.Login(MailUser, MailPw)
            Connect2OtherPOP3Srv = True

        Catch ex As Exception
            WriteLog("Fehler in <Connect2OtherPOP3Srv>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Accepts a certificate only when SslPolicyErrors is None. A name mismatch or an untrusted
    ''' chain sets IsValid to False, and the certificate is rejected.
    ''' </summary>
    Private Sub Validate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        Try
            If e.SslPolicyErrors = Net.Security.SslPolicyErrors.None Then
                e.IsValid = True
            Else
                e.IsValid = False
            End If
        Catch ex As Exception
            WriteLog("Fehler in <SSL-Validate>: " & ex.Message)
            e.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True even when there was no open session to close. Under POP3, messages marked by
    ''' DeleteEmailMsg are removed only when the session ends properly, so this call must follow
    ''' those deletions.
    ''' </summary>
    Public Function DisconnectPOP3Srv() As Boolean
        DisconnectPOP3Srv = False

        Try
            If popClient IsNot Nothing AndAlso popClient.Connected = True Then
                popClient.Close(True)
            End If
            DisconnectPOP3Srv = True
        Catch ex As Exception
            WriteLog("Fehler in <DisconnectPOP3Srv>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when there was no open session to close.
    ''' </summary>
    Public Function DisconnectIMAPSrv() As Boolean
        DisconnectIMAPSrv = False

        Try
            If imapClient IsNot Nothing AndAlso imapClient.Connected = True Then
                imapClient.Close(True)
            End If
            DisconnectIMAPSrv = True
        Catch ex As Exception
            WriteLog("Fehler in <DisconnectIMAPSrv>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' msgInd is a POP3 message number within the current popClient session. POP3 only marks a
    ''' message as deleted, so the other numbers stay valid until the session ends. If popClient was
    ''' never connected, the resulting exception is logged and False is returned.
    ''' </summary>
    Public Function DeleteEmailMsg(msgInd As Integer) As Boolean
        DeleteEmailMsg = False

        Try
            popClient.DeleteMessageByNumber(msgInd)
            DeleteEmailMsg = True
        Catch ex As Exception
            WriteLog("Fehler in <DeleteEmailMsg>: " & ex.Message)
        End Try

    End Function

End Module
