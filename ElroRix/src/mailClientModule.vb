Imports System.IO
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Net.Mail
Imports Limilabs.Client.SMTP
Imports Limilabs.Mail
Imports Limilabs.Mail.Templates

Imports Microsoft.Identity.Client

Module mailClientModule

    ''' <summary>
    ''' Versendet eine HTML-formatierte Email an den gegebenen Kontakt
    ''' </summary>
    ''' <param name="email"></param>
    ''' <param name="name"></param>
    ''' <param name="Title"></param>
    ''' <param name="Message"></param>
    ''' <param name="TicketAttachmentsFilenames"></param>
    ''' <param name="mailAddrReplyTo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail(ByVal email As String, ByVal name As String, ByVal Title As String, ByVal Message As String _
                              , Optional TicketAttachmentsFilenames As ArrayList = Nothing _
                              , Optional mailAddrReplyTo As MailAddress = Nothing) As Boolean

        ' Stays False unless a branch sets it. The OAuth branch hands back OAuthSend's result, and
        ' the classic branch sets True only after smtp.Send returns without throwing.
        Dim bResult As Boolean = False

        ' Global switch checked before anything is built. Callers get False, the same value as a
        ' failed send, so only the log tells the two cases apart.
        If SMTP_ACTIVE = False Then
            WriteLog("Mailversand ist deaktiviert.", True)
            Return False
        End If

        ' Created before the Try so the Catch can always dispose it. In the classic branch this
        ' empty instance is disposed and replaced once sender and recipient are known.
        Dim mailMsg As New MailMessage()
        Try
            ' Only the value 2 selects OAuth. The else branch tests SMTPAUTH as a Boolean, so any
            ' other nonzero value, e.g. 1, sends with user and password, and 0 sends without
            ' credentials. OAuthSend receives neither the reply-to address nor the auto-mail
            ' headers set further down.
            If SMTPAUTH = 2 Then
                'OAuth'
                bResult = OAuthSend(email, name, Title, Message, TicketAttachmentsFilenames)
            Else
                ' System.Net.Mail client built from the configured host and port. The OAuth branch
                ' uses its own client and its own fixed endpoint instead.
                Dim smtp As New SmtpClient(SMTP_HOST, SMTP_PORT)

                ' Only user and password are set here. Whether they are actually used depends on
                ' the server asking for authentication.
                If SMTPAUTH Then
                    smtp.Credentials = New Net.NetworkCredential(SMTPUSER, SMTPPASS)
                End If

                ' EnableSsl makes SmtpClient issue STARTTLS after connecting, so the configured
                ' port must accept that upgrade.
                If SMTPSSL Then
                    smtp.EnableSsl = True
                End If

                ' ServicePointManager.SecurityProtocol is process-wide. Once USETLS12 is set,
                ' every later System.Net connection in this process is limited to TLS 1.2, not
                ' only this send, and the setting stays in place after the call.
                If USETLS12 Then
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                End If

                If DEBUG_MODE Then
                    WriteLog("DEBUG <SendEmail>:<SMTP_HOST> [" & SMTP_HOST & "]", True)
                    WriteLog("DEBUG <SendEmail>:<SMTP_PORT> [" & SMTP_PORT & "]", True)
                    WriteLog("DEBUG <SendEmail>:<mailAddrTo>:<Name> [" & email & "]", True)
                    WriteLog("DEBUG <SendEmail>:<mailAddrTo>:<Email> [" & email & "]", True)
                End If

                ' MailAddress throws FormatException for a malformed or empty address. That lands
                ' in the Catch below, and the call returns False without contacting the server.
                Dim mailAddrTo As New MailAddress(email, name, System.Text.Encoding.UTF8)
                If DEBUG_MODE Then
                    WriteLog(" <SendEmail>:<mailAddrFrom>:<Email> [" & SMTP_FROM & "]", True)
                    WriteLog(" <SendEmail>:<mailAddrFrom>:<Name> [" & SMTP_FROM_NAME & "]", True)
                End If
                ' Sender address and display name come from configuration. An invalid SMTP_FROM
                ' therefore fails every classic-branch mail in the same way.
                Dim mailAddrFrom As New MailAddress(SMTP_FROM, SMTP_FROM_NAME)
                If DEBUG_MODE Then
                    WriteLog(" <SendEmail2>:<mailAddrReplyTo>:<Email> [" & POP3_USR_EMAIL & "]", True)
                    WriteLog(" <SendEmail2:<mailAddrReplyTo>:<Name> [" & POP3_USR_NAME & "]", True)
                End If
                ' The reply-to is always replaced by the POP3 mailbox, so answers to any
                ' notification land in the mailbox the service polls. A value passed by the caller
                ' has no effect in this branch.
                mailAddrReplyTo = New MailAddress(POP3_USR_EMAIL, POP3_USR_NAME)

                ' Disposes the placeholder from above before the real message replaces it. The
                ' From/To constructor needs both addresses, which is why the message could not be
                ' built earlier.
                mailMsg.Dispose()
                mailMsg = New MailMessage(mailAddrFrom, mailAddrTo)
                mailMsg.Subject = Title
                mailMsg.Body = Message
                ' The subject is UTF-8. The body uses Encoding.Default, whose value depends on the
                ' runtime and the system code page, so umlauts in the body follow the machine's
                ' setting.
                mailMsg.SubjectEncoding = System.Text.Encoding.UTF8
                mailMsg.BodyEncoding = System.Text.Encoding.Default

                ' Entries are read as String paths. A path whose file does not exist is skipped
                ' silently, so a missing attachment never stops the mail.
                If Not IsNothing(TicketAttachmentsFilenames) Then
                    For Each TicketAttachmentFilename As String In TicketAttachmentsFilenames
                        If File.Exists(TicketAttachmentFilename) Then
                            Dim attachFile As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(TicketAttachmentFilename)
                            mailMsg.Attachments.Add(attachFile)
                        End If
                    Next
                End If

                If Not mailAddrReplyTo Is Nothing Then
                    mailMsg.ReplyToList.Add(mailAddrReplyTo)
                End If

                ' Precedence: bulk and Auto-Submitted: yes mark the mail as machine-generated, so
                ' auto-responders do not answer it, which helps avoid reply loops with the polled
                ' mailbox. The NOTUSEAUTOMAILHEADER setting suppresses both headers.
                If Not NOTUSEAUTOMAILHEADER Then
                    mailMsg.Headers.Add("Precedence", "bulk")
                    mailMsg.Headers.Add("Auto-Submitted", "yes")
                End If

                ' Bodies are always sent as HTML. That is why the body builders turn line breaks
                ' into <br/> and HTML-encode contact data.
                mailMsg.IsBodyHtml = True

                smtp.Send(mailMsg)
                ' Reached only if Send did not throw; a rejected recipient or a connection error
                ' skips this assignment.
                bResult = True

                ' Disposing releases the open file handles of the attachments. The Catch disposes
                ' too, so handles are freed on failure as well.
                mailMsg.Dispose()
            End If
        Catch ex As Exception
            ' Any exception from either branch ends here and becomes False after logging,
            ' including the MSAL and SMTP errors that OAuthSend does not catch itself.
            WriteLog("Fehler in <SendEmail>: " & ex.Message)
            mailMsg.Dispose()
            Return False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sendet die E-Mail mit OAuth-Anmeldung (M365).
    ''' </summary>
    ''' <param name="emailAdress"></param>
    ''' <param name="name"></param>
    ''' <param name="Title"></param>
    ''' <param name="Message"></param>
    ''' <param name="TicketAttachmentsFilenames"></param>
    ''' <returns></returns>
    Private Function OAuthSend(ByVal emailAdress As String, ByVal name As String, ByVal Title As String, ByVal Message As String, Optional TicketAttachmentsFilenames As ArrayList = Nothing) As Boolean
        ' Builds an MSAL public client for the configured app and tenant, then gets a token
        ' silently from the file cache or else interactively. It sends through the Office 365 SMTP
        ' endpoint with STARTTLS and an OAuth login.
        Dim clientId As String = OAUTH_CLIENTID
        Dim tenantId As String = OAUTH_TENANTID

        ' The sender address doubles as the global account name and decides which cache file below
        ' is read and written.
        USED_MAILACCOUNT_TO_AUTH = SMTP_FROM

        ' A new application object is built for each send, so its in-memory cache starts empty and
        ' is filled only from the file by the before-access hook.
        Dim app As IPublicClientApplication = PublicClientApplicationBuilder.Create(clientId).WithTenantId(tenantId).WithDefaultRedirectUri().Build()
        ' Must be set before EnableSerialization and before any cache access, because both hooks
        ' read this shared field each time MSAL touches the cache. The file is "<SMTP_FROM>.bin3"
        ' in the application base directory.
        TokenCacheHelper._fileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, USED_MAILACCOUNT_TO_AUTH + ".bin3")
        TokenCacheHelper.EnableSerialization(app.UserTokenCache)

        Dim accountEmail As String
        Dim token As String

        ' Try to get an existing account from the cache
        Dim scopes As String() = {"offline_access", "email", "https://outlook.office.com/IMAP.AccessAsUser.All", "https://outlook.office.com/POP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send"}
        ' Blocks on the async call and takes the first cached account, or Nothing when the cache
        ' file is missing or holds no account. The scopes cover IMAP, POP and SMTP so one sign-in
        ' serves all three, and offline_access yields the refresh token that the cache keeps for
        ' later silent calls.
        Dim account = app.GetAccountsAsync().Result.FirstOrDefault()
        Try
            ' With a Nothing account, or when the refresh token can no longer be used, MSAL throws
            ' MsalUiRequiredException, which switches to the interactive flow. Other MSAL
            ' exceptions pass through to SendEmail.
            Dim authResult = app.AcquireTokenSilent(scopes, account).ExecuteAsync.GetAwaiter().GetResult()
            accountEmail = authResult.Account.Username
            token = authResult.AccessToken
        Catch ex As MsalUiRequiredException
            ' Interactive sign-in needs a user at the machine. The returned account and token are
            ' written to the cache file by the after-access hook.
            Dim authResult = app.AcquireTokenInteractive(scopes).ExecuteAsync.Result
            accountEmail = authResult.Account.Username
            token = authResult.AccessToken
        End Try

        ' Passes the signed-in username and the access token to WriteAccessTokenInDB before
        ' sending, so this happens even when the send below fails.
        WriteAccessTokenInDB(accountEmail, token)

        ' These lines log SMTP_HOST and SMTP_PORT, but the connection below uses its own fixed
        ' host and port, not these values.
        If DEBUG_MODE Then
            WriteLog("DEBUG <SendEmail>:<SMTP_HOST> [" & SMTP_HOST & "]", True)
            WriteLog("DEBUG <SendEmail>:<SMTP_PORT> [" & SMTP_PORT & "]", True)
            WriteLog("DEBUG <SendEmail>:<mailAddrTo>:<Name> [" & name & "]", True)
            WriteLog("DEBUG <SendEmail>:<mailAddrTo>:<Email> [" & emailAdress & "]", True)
            WriteLog(" <SendEmail>:<mailAddrFrom>:<Email> [" & SMTP_FROM & "]", True)
            WriteLog(" <SendEmail>:<mailAddrFrom>:<Name> [" & SMTP_FROM_NAME & "]", True)
        End If

        ' The message text goes into Html, matching the classic branch, where IsBodyHtml is always
        ' True.
        Dim builder = New MailBuilder()
        builder.From.Add(New Headers.MailBox(SMTP_FROM, SMTP_FROM_NAME))
        ' Recipient display name and address are passed as given. An invalid address surfaces as
        ' an exception from the builder or the server.
        builder.To.Add(New Headers.MailBox(emailAdress, name))
        builder.Subject = Title
        builder.Html = Message

        ' Same rule as in the classic branch: paths of missing files are skipped without an error.
        If Not IsNothing(TicketAttachmentsFilenames) Then
            For Each TicketAttachmentFilename As String In TicketAttachmentsFilenames
                If File.Exists(TicketAttachmentFilename) Then
                    builder.AddAttachment(TicketAttachmentFilename)
                End If
            Next
        End If

        ' Create produces the finished message once, before the connection is opened, so building
        ' errors occur before any network traffic.
        Dim email = builder.Create()
        ' The Using disposes the connection even when Connect, StartTLS, login or send throws, and
        ' the Return inside the block still runs the disposal.
        Using smtp = New Limilabs.Client.SMTP.Smtp()

            ' Restricts only this client to TLS 1.2. Unlike the ServicePointManager setting in
            ' SendEmail, it does not affect other connections.
            smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12

            ' SSL for smtp not supported by Office365 (only starttls)
            smtp.Connect("smtp.office365.com", 587)
            ' Port 587 starts in plain text, and StartTLS upgrades the connection before the OAuth
            ' login, so the token is sent only over the encrypted channel.
            smtp.StartTLS()

            ' Login with OAUTH2
            smtp.LoginOAUTH2(accountEmail, token)

            ' True is returned only after SendMessage and Close complete without throwing.
            smtp.SendMessage(email)
            smtp.Close()
            Return True
        End Using

    End Function


    ''' <summary>
    ''' Sendet die Benachrichtigung zum Ticket an den Kontakt.
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="isNewTicket"></param>
    ''' <param name="T2TMail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Contact(ByVal newTicket As newTicketClass, ByVal isNewTicket As Boolean, ByVal T2TMail As Boolean) As Boolean

        ' Looked up before the SMTP check, so every path uses the same event ID.
        ' StoreSendingMailForEvent later attaches the recipient to this event.
        Dim EventID As Integer = GetLastTicketEventID(newTicket.ticketID)

        ' Starts True, so a ticket without a contact address, or one with an ActivityID other than
        ' 0, counts as success. Only a failed send or an exception yields False.
        Dim bResult As Boolean = True
        Dim Subject As String

        If SMTP_ACTIVE = False Then
            WriteLog("Mailversand ist deaktiviert. Die Mail an den Kontakt wird nicht gesendet.", True)
            Return False
        End If

        ' ticketContactEmail must not be Nothing: ToString here and Trim below would throw outside
        ' any Try, and the exception would reach the caller.
        WriteLog("INFO - <SendEmail2Contact>: Beginne Mailbenachrichtigung an Kontakt <" & newTicket.ticketContactEmail.ToString() & ">...", False)

        ' Mail an den Kontakt versenden
        ' ein "Mailticket" ist vorhanden 
        If (newTicket.ActivityID = 0) And (newTicket.ticketContactEmail.Trim() <> "") Then

            ' Email des Absenders == POP3-Mailaccount
            If check4MailLoop(newTicket.ticketContactEmail) Then
                ' Reached when ActivityID is 0 and the address is non-blank but matches the polled
                ' mailbox. Nothing is sent or stored, and the method still returns True.
                WriteLog("INFO - <SendEmail2Contact>: To-Email-Adresse vom Kontakt <" & newTicket.ticketContactEmail & "> und die Email-Adreese vom POP3-User sind identisch!")
                WriteLog("INFO - <SendEmail2Contact>: Um Mail-Loop zu vermeiden wird keine Email an Kontakt verschickt. Bitte ändern Sie die Email-Adresse vom Kontakt!")
            Else

                Try

                    ' The subject uses the contact wording and the contact's language. The reopen
                    ' branch below may replace it with its own template subject.
                    Subject = GenerateSubject(True, newTicket.ticketID, newTicket.ticketShortText, isNewTicket, newTicket.ticketContactLang, newTicket)
                    Dim email As String = newTicket.ticketContactEmail
                    Dim name As String = newTicket.ticketContactName

                    ' Empty Body means no template was found; the generated fallback is then
                    ' chosen after the branch.
                    Dim Body As String = ""
                    Dim MailReplyName As String = ""
                    If isNewTicket Then
                        ' getReplyContent returns the subject at index 0 and the body at index 1
                        ' for the named template and client (MandantenID).
                        Body = getReplyContent("ServiceOpen", newTicket.MandantenID)(1)
                        MailReplyName = "ServiceOpen"
                    Else
                        ' Status "3" is compared as text. For an update with that status, the
                        ' ContactReopen template supplies both subject and body.
                        If newTicket.ticketStatus = "3" Then
                            ' Ticket ist erneut öffnnet worden
                            Subject = getReplyContent("ContactReopen", newTicket.MandantenID)(0)
                            Body = getReplyContent("ContactReopen", newTicket.MandantenID)(1)
                            MailReplyName = "ContactReopen"

                            ' Reloads the ticket so the reopen placeholders below use current
                            ' data.
                            newTicket.loadTicketData()

                            ' Without a reopen subject, a fixed German subject is used whatever
                            ' the contact's language.
                            If Subject = "" Then
                                Subject = "Ihr Ticket wurde wieder eröffnet: " & " (#" & newTicket.ticketID.ToString() & ") - " & newTicket.ticketShortText
                            Else
                                ' Normalizes "[% X %]" to "[%X%]" and drops a leading $, so "[%
                                ' $TicketID %]" becomes "[%TicketID%]" and then the ID, e.g. 4711.
                                ' The order matters: the $ rule only matches once the spaces are
                                ' gone.
                                Dim msymbon As String = "[% "
                                Dim msymboff As String = " %]"
                                Subject = Subject.Replace(msymbon, "[%")
                                Subject = Subject.Replace(msymboff, "%]")
                                Subject = Subject.Replace("[%$", "[%")
                                ' Both spellings of the ID key, and two names each for short text,
                                ' priority and status, are accepted, so templates in either naming
                                ' style work.
                                Subject = Subject.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                                Subject = Subject.Replace("[%ticketID%]", newTicket.ticketID.ToString())
                                Subject = Subject.Replace("[%ShortText%]", newTicket.ticketShortText)
                                Subject = Subject.Replace("[%PrioText%]", newTicket.ticketPrioText)
                                Subject = Subject.Replace("[%TicketStatus%]", newTicket.ticketStatusText)
                                Subject = Subject.Replace("[%Title%]", newTicket.ticketShortText)
                                Subject = Subject.Replace("[%Priority%]", newTicket.ticketPrioText)
                                Subject = Subject.Replace("[%Status%]", newTicket.ticketStatusText)
                                Subject = Subject.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)
                            End If
                        Else
                            ' A plain update uses the ServiceEdit body, the same template
                            ' supporters get.
                            Body = getReplyContent("ServiceEdit", newTicket.MandantenID)(1)
                            MailReplyName = "ServiceEdit"
                        End If
                    End If

                    ' A template body is filled in place. An exception while filling it falls back
                    ' to the generated body instead of dropping the mail.
                    If Body <> "" Then
                        Try
                            ' Strips the iframe wrapper markers on newTicket itself, so later
                            ' notifications built from the same object see the stripped text too.
                            newTicket.ticketLongText = newTicket.ticketLongText.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                            newTicket.ticketLongText = newTicket.ticketLongText.Replace("[/iframe]", "")
                            newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                            newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[/iframe]", "")

                            Dim msymbon As String = "[% "
                            Dim msymboff As String = " %]"
                            Body = Body.Replace(msymbon, "[%")
                            Body = Body.Replace(msymboff, "%]")
                            ' Removes a gettext wrapper around literal text: "[%
                            ' $user->gettext('Hallo') %]" becomes "[%$user->gettext('Hallo')%]"
                            ' after the two lines above, then "[%$user->gettext('Hallo", then
                            ' "Hallo". These two lines must run before the "[%$" rule, which would
                            ' otherwise shorten the prefix so it no longer matches.
                            Body = Body.Replace("')%]", "")
                            Body = Body.Replace("[%$user->gettext('", "")
                            Body = Body.Replace("[%$", "[%")
                            Body = Body.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                            Body = Body.Replace("[%Status%]", newTicket.ticketStatusText)
                            Body = Body.Replace("[%Title%]", newTicket.ticketShortText)
                            Body = Body.Replace("[%ticketShortText%]", newTicket.ticketShortText)
                            ' [%Description%] and [%ticketLongText%] both insert the full long
                            ' text, while [%LastEvent%] inserts only the latest event description.
                            Body = Body.Replace("[%Description%]", newTicket.ticketLongText)
                            Body = Body.Replace("[%ticketLongText%]", newTicket.ticketLongText)
                            Body = Body.Replace("[%CreateDate%]", newTicket.ticketCreateDate)
                            Body = Body.Replace("[%DesireDate%]", newTicket.ticketDesireDate)
                            Body = Body.Replace("[%ContactMail%]", newTicket.ticketContactEmail)
                            Body = Body.Replace("[%ContactName%]", newTicket.ticketContactName)
                            Body = Body.Replace("[%LastEvent%]", newTicket.LastEventDescription)
                            Body = Body.Replace("[%Priority%]", newTicket.ticketPrioText)
                            ' The link is HTTPURL, SSO_OR_INDEX and the query joined without
                            ' separators, so the configured values must fit together directly.
                            Body = Body.Replace("[%TicketURL%]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString())
                            Body = Body.Replace("[%Category1%]", newTicket.Category1Name)
                            Body = Body.Replace("[%Category2%]", newTicket.Category2Name)
                            Body = Body.Replace("[%CreateBy%]", newTicket.CreateUserName)
                            Body = Body.Replace("[%UpdateDate%]", newTicket.UpdateDate)
                            Body = Body.Replace("[%UpdateBy%]", newTicket.UpdateUserName)
                            ' Expenses are always blanked out in contact mails.
                            Body = Body.Replace("[%TicketExpense%]", "")
                            Body = Body.Replace("[%SupporterName%]", newTicket.SupporterName)
                            Body = Body.Replace("[%SupporterEMail%]", newTicket.SupporterEMail)
                            ' Supporter data is filled from the ticket, so contacts can see who
                            ' handles their ticket.
                            Body = Body.Replace("[%SupporterGroup%]", newTicket.GroupName)
                            Body = Body.Replace("[%ImportantContact%]", newTicket.ImportantContact)
                            Body = Body.Replace("[%ContactCompany%]", newTicket.ContactCompany)
                            Body = Body.Replace("[%ContactStreet%]", newTicket.ContactStreet)
                            Body = Body.Replace("[%ContactZip%]", newTicket.ContactZip)
                            Body = Body.Replace("[%ContactCity%]", newTicket.ContactCity)
                            Body = Body.Replace("[%ContactPhone%]", newTicket.ContactPhone)
                            Body = Body.Replace("[%ContactPrename%]", newTicket.ContactPrename)
                            Body = Body.Replace("[%ContactSurname%]", newTicket.ContactSurname)
                            Body = Body.Replace("[%ContactSalutation%]", newTicket.ContactSalutation)
                            Body = Body.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)

                            ' Userdaten leeren
                            Body = Body.Replace("[%UserName%]", "")
                            ' User fields have no source in this notification and are replaced by
                            ' empty text.
                            Body = Body.Replace("[%UserMail%]", "")
                            Body = Body.Replace("[%UserCompany%]", "")
                            Body = Body.Replace("[%UserStreet%]", "")
                            Body = Body.Replace("[%UserZip%]", "")
                            Body = Body.Replace("[%UserCity%]", "")
                            Body = Body.Replace("[%UserPhone%]", "")

                            ' After all known keys are filled, every remaining square bracket
                            ' becomes an HTML entity, so unknown placeholders and brackets from
                            ' ticket text appear literally. This must stay after the replacements,
                            ' because every key above is matched by its brackets.
                            Body = Body.Replace("[", "&#91;")
                            Body = Body.Replace("]", "&#93;")

                        Catch ex As Exception
                            ' Falls back to the built-in body. T2TMail selects
                            ' GenerateBodyForTemplate2Ticket, whose text describes tickets created
                            ' on a schedule from a template.
                            WriteLog("Fehler in <SendEmail2Contact>: Verarbeitung des Templates [" & MailReplyName & "] schlug fehl: " & ex.Message)
                            WriteLog("Es wird das Standardtemplate verwendet.")
                            If T2TMail Then
                                Body = GenerateBodyForTemplate2Ticket(True, newTicket, isNewTicket)
                            Else
                                Body = GenerateBody(True, newTicket, isNewTicket)
                            End If
                        End Try

                    Else
                        ' Same fallback when the case has no template body.
                        If T2TMail Then
                            Body = GenerateBodyForTemplate2Ticket(True, newTicket, isNewTicket)
                        Else
                            Body = GenerateBody(True, newTicket, isNewTicket)
                        End If
                    End If

                    ' TicketAttachmentsFilenames is passed as attachments. SendEmail returns False
                    ' when SMTP is off or the send throws.
                    bResult = SendEmail(email, name, Subject, Body, TicketAttachmentsFilenames)

                    ' The recipient is stored for the event whatever bResult is, so a record
                    ' exists even for a failed send.
                    StoreSendingMailForEvent(EventID, newTicket.ticketContactEmail, newTicket.ticketContactName, "Contact")

                Catch ex As Exception
                    ' Exceptions from subject or body generation or from storing end here. If
                    ' StoreSendingMailForEvent throws, the mail has already been sent but the
                    ' result is still False.
                    WriteLog("Fehler in <SendEmail2Contact>: " & ex.Message)
                    Return False
                End Try
            End If
        Else
            ' This branch covers both a blank address and an ActivityID other than 0, although the
            ' debug text mentions only the missing address. Either way the result is True.
            If DEBUG_MODE Then
                WriteLog(" DEBUG - <SendEmail2Contact> keine Mailadresse angegeben für Kontakt mit Namen [" & newTicket.ticketContactName & "]", True)
            End If
            bResult = True
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Sendet die Antwort der eingehenden E-Mail an den Absender.
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Sender(ByVal newTicket As newTicketClass, ByVal mode As Boolean) As Boolean

        ' Each send overwrites bResult, so the final value reflects only the last call, the one to
        ' the original sender.
        Dim bResult As Boolean = False
        Try
            ' Inside the Try, unlike the other senders, so a failed lookup returns False instead
            ' of reaching the caller.
            Dim EventID As Integer = GetLastTicketEventID(newTicket.ticketID)

            WriteLog(" INFO - Von den ursprünglichen Addressaten wird benachrichtigt ... ")

            ' The value 2 also notifies the CC and extra To addresses of the incoming mail. Any
            ' other value notifies only the original sender, which happens below in both cases.
            If REPLAY_TO_SENDER_ACTIVE = 2 Then

                ' An den CC-Kontakten die Rückantwort versenden, außer
                ' die Email-Adresse von CC-Kontakten sind identisch mit der Email-Adresse vom POP3-User!
                ' (dann soll es eine Mail-Loop geben).
                ' 14.08.2023 alle direkten weiteren Empfänger informieren
                WriteLog(" ... etwaige CC - Empfänger: ")
                ' CCsArray is two-dimensional, with the address in column 0 and the display name
                ' in column 1. Rows with an empty address are skipped, because VB treats a Nothing
                ' string and "" as equal in this comparison.
                For ir As Integer = newTicket.CCsArray.GetLowerBound(0) To newTicket.CCsArray.GetUpperBound(0)
                    If newTicket.CCsArray(ir, 0) <> Nothing AndAlso Not check4MailLoop(newTicket.CCsArray(ir, 0)) Then
                        ' The loop check here keeps matching rows out of the send and out of the
                        ' stored list; SendEmail2Recipient repeats it for direct callers.
                        bResult = SendEmail2Recipient(newTicket, newTicket.CCsArray(ir, 0), newTicket.CCsArray(ir, 1), False)
                        If bResult Then
                            ' Only successful sends are stored, with role "SenderCC". Failures are
                            ' neither stored nor logged at this point.
                            StoreSendingMailForEvent(EventID, newTicket.CCsArray(ir, 0), newTicket.CCsArray(ir, 1), "SenderCC")
                            WriteLog(" ... (CC):[" & newTicket.CCsArray(ir, 1) & ", <" & newTicket.CCsArray(ir, 0) & ">]")
                        End If
                    End If
                Next

                ' Extra To recipients are notified only when the sender display name differs from
                ' one fixed value. With that name configured, only CCs and the original sender get
                ' mail.
                If SMTP_FROM_NAME <> "miteto Helpdesk" Then
                    WriteLog(" ... weitere To - Empfänger: ")
                    ' RecipientsArray has the same layout as CCsArray: address in column 0, name
                    ' in column 1.
                    For ir As Integer = newTicket.RecipientsArray.GetLowerBound(0) To newTicket.RecipientsArray.GetUpperBound(0)
                        ' Email des weiteren Empfänger != POP3-Mailaccount
                        If newTicket.RecipientsArray(ir, 0) <> "" AndAlso Not check4MailLoop(newTicket.RecipientsArray(ir, 0)) Then

                            bResult = SendEmail2Recipient(newTicket, newTicket.RecipientsArray(ir, 0), newTicket.RecipientsArray(ir, 1), False)
                            If bResult Then
                                ' Stored with role "SenderTo", again only after a successful send.
                                StoreSendingMailForEvent(EventID, newTicket.RecipientsArray(ir, 0), newTicket.RecipientsArray(ir, 1), "SenderTo")
                                WriteLog(" ... (zusätzl. Empfänger (To)):[" & newTicket.RecipientsArray(ir, 1) & ", <" & newTicket.RecipientsArray(ir, 0) & ">]")
                            End If
                        End If

                    Next
                End If

            Else
                ' Only logs; the send to the original sender below is shared by both modes.
                WriteLog("Es wird nur der ursprüngliche Absender informiert:[" & newTicket.ticketRealContactName & ", <" & newTicket.ticketRealContactEmail & ">]")
            End If

            ' The original sender is always attempted last, in both modes. Example: if a CC send
            ' fails and the sender send succeeds, the method returns True.
            bResult = SendEmail2Recipient(newTicket, newTicket.ticketRealContactEmail, newTicket.ticketRealContactName, False)
            If bResult Then
                StoreSendingMailForEvent(EventID, newTicket.ticketRealContactEmail, newTicket.ticketRealContactName, "SenderFrom")
                WriteLog(" ... der Absender :[" & newTicket.ticketRealContactName & ", <" & newTicket.ticketRealContactEmail & ">]")
            End If

        Catch ex As Exception
            ' Returning here also skips every recipient after the one that threw, including the
            ' original sender.
            WriteLog("Fehler in <SendEmail2Sender>: " & ex.Message)
            Return False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sendet die Antwort der eingehenden E-Mail an einen Empfänger.
    '''  
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="RecipientMailAdd"></param>
    ''' <param name="ReciepientsName"></param>
    ''' <param name="MailReply4TicketEditOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Recipient(ByVal newTicket As newTicketClass, ByVal RecipientMailAdd As String, ByVal ReciepientsName As String _
                                        , Optional ByVal MailReply4TicketEditOnly As Boolean = False) As Boolean

        ' Stays False on every early exit, because Exit Function returns this default.
        Dim bResult As Boolean = False

        ' Email des Absenders != POP3-Mailaccount
        If check4MailLoop(RecipientMailAdd) Then
            ' The address matches the polled mailbox, so no reply is sent and the result is False.
            WriteLog("INFO - <SendEmail2Recipient>: To-Email-Adresse vom Absender <" & RecipientMailAdd.ToString() & "> und die Email-Adreese vom POP3-User sind identisch!")
            WriteLog("INFO - <SendEmail2Recipient>: Um Mail-Loop zu vermeiden wird keine Email an Absender verschickt.")
            Exit Function
        End If

        ' Runs after the loop check. The comparison with "" treats Nothing as empty.
        If RecipientMailAdd = "" Then
            WriteLog("INFO - <SendEmail2Recipient>: To-Email-Adresse vom Absender ist nicht gesetzt. Es wird kein Reply gesendet!")
            Exit Function
        End If

        Try

            If DEBUG_MODE Then
                WriteLog(" <SendEmail2Sender>:<SMTP_HOST> [" & SMTP_HOST & "]", True)
                WriteLog(" <SendEmail2Sender>:<SMTP_PORT> [" & SMTP_PORT & "]", True)
            End If

            If DEBUG_MODE Then
                WriteLog(" <SendEmail2Sender>:<mailAddrTo>:<Name> [" & ReciepientsName & "]", True)
                WriteLog(" <SendEmail2Sender>:<mailAddrTo>:<Email> [" & RecipientMailAdd & "]", True)
            End If

            ' Copies used for the actual send; the debug lines above log the same values.
            Dim mailAddrToName As String = ReciepientsName
            Dim mailAddrToMail As String = RecipientMailAdd

            If DEBUG_MODE Then
                WriteLog(" <SendEmail2Sender>:<mailAddrFrom>:<Email> [" & SMTP_FROM & "]", True)
                WriteLog(" <SendEmail2Sender>:<mailAddrFrom>:<Name> [" & SMTP_FROM_NAME & "]", True)
            End If

            If DEBUG_MODE Then
                WriteLog(" <SendEmail2Sender>:<mailAddrReplyTo>:<Email> [" & POP3_USR_EMAIL & "]", True)
                WriteLog(" <SendEmail2Sender>:<mailAddrReplyTo>:<Name> [" & POP3_USR_NAME & "]", True)
            End If

            ' Body is used only by the fallback that runs when no template file exists.
            Dim Subject As String = ""
            Dim Body As String = ""
            ' Read up front, but used only when no template provides a subject.
            Dim DefaultSubject As String = getReplaySubject()

            ' Edit-only replies need a MailReply4TicketEditOnly body template. Without one, the
            ' sender gets no answer and the call returns False.
            If (MailReply4TicketEditOnly) Then
                ' Antwortmail, bei der der Sender keine Berechtigung hat
                ' und die per Rückantwort korrigiert werden muss. 
                Dim replycontent As Array = getReplyContent("MailReply4TicketEditOnly", newTicket.MandantenID)
                If (replycontent(1) = "") Then
                    WriteLog(" INFO - Für Mails, die nur Tickets bearbeiten dürfen, ist keine Antwortvorlage hinterlegt. Der Absender erhält keine Antwort.")
                    Return False
                End If

                ' The edit-only subject comes from the same template as its body.
                Subject = replycontent(0)
                ' The edit-only path never leaves Subject empty, so the DefaultSubject fallback
                ' below applies only to normal replies.
                If Subject = "" Then
                    Subject = "AW: " & newTicket.ticketShortText
                End If


            Else
                ' Normale Antwortmail, bei der der Sender eine Berechtigung
                ' hat, zu sehen, dass sein Ticket-Service aktualisiert wurde.
                Subject = getReplyContent("MailReply", newTicket.MandantenID)(0)

            End If


            ' Example: ticket 4711 with short text "Drucker" gives "<DefaultSubject> (#4711) -
            ' Drucker".
            If Subject = "" Then
                Subject = DefaultSubject & " (#" & newTicket.ticketID.ToString() & ") - " & newTicket.ticketShortText
            Else
                ' Same space normalization as in SendEmail2Contact. This subject path has no rule
                ' for a leading $.
                Dim msymbon As String = "[% "
                Dim msymboff As String = " %]"
                Subject = Subject.Replace(msymbon, "[%")
                Subject = Subject.Replace(msymboff, "%]")
                Subject = Subject.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                Subject = Subject.Replace("[%ticketID%]", newTicket.ticketID.ToString())
                Subject = Subject.Replace("[%ShortText%]", newTicket.ticketShortText)
                Subject = Subject.Replace("[%PrioText%]", newTicket.ticketPrioText)
                Subject = Subject.Replace("[%TicketStatus%]", newTicket.ticketStatusText)
                Subject = Subject.Replace("[%Title%]", newTicket.ticketShortText)
                Subject = Subject.Replace("[%Priority%]", newTicket.ticketPrioText)
                Subject = Subject.Replace("[%Status%]", newTicket.ticketStatusText)
                Subject = Subject.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)
            End If

            ' An empty config path ends the call with False before any mail is sent.
            Dim PHPPath As String = getPHPConfigName()
            If PHPPath = "" Then
                Return False
            End If
            ' The trailing backslash lets the relative template path be appended directly.
            If Not PHPPath.EndsWith("\") Then
                PHPPath &= "\"
            End If
            ' Example: "D:\app" becomes "D:\app\", so the template is
            ' "D:\app\M2T-Templates\M2T_Notification.tpl". When that file is missing, the _example
            ' variant is tried next.
            Dim PHPFileName As String = PHPPath & "M2T-Templates\M2T_Notification.tpl"

            If Not File.Exists(PHPFileName) Then
                PHPFileName = PHPPath & "M2T-Templates\M2T_Notification_example.tpl"
            End If

            ' The database template further down is used only if one of the two files exists.
            ' Otherwise the plain fallback in the Else branch runs.
            If File.Exists(PHPFileName) Then
                ' bodyString keeps the long text after the line breaks become <br />. It is
                ' written back after sending, so the iframe stripping below does not persist on
                ' newTicket, but the <br /> conversion does.
                Dim bodyString As String = ""

                If newTicket.ticketLongText <> "" Then
                    newTicket.ticketLongText = newTicket.ticketLongText.Replace(vbNewLine, "<br />")
                    bodyString = newTicket.ticketLongText
                End If


                ' Read again here. The edit-only case already made sure this body is not empty.
                Dim Body_pattern As String = ""
                If (MailReply4TicketEditOnly) Then
                    Body_pattern = getReplyContent("MailReply4TicketEditOnly", newTicket.MandantenID)(1)
                Else
                    Body_pattern = getReplyContent("MailReply", newTicket.MandantenID)(1)
                End If

                Try

                    ' ticketLongText is replaced unconditionally, so it must not be Nothing.
                    ' LastEventDescription below is touched only when non-empty.
                    newTicket.ticketLongText = newTicket.ticketLongText.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                    newTicket.ticketLongText = newTicket.ticketLongText.Replace("[/iframe]", "")
                    If newTicket.LastEventDescription <> "" Then
                        newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                        newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[/iframe]", "")
                    End If

                    ' Fills in two passes: first the "[%Key%]" forms, then every remaining
                    ' "[%...%]" becomes "[...]" and the bracket-only keys are filled. Example:
                    ' "[%ticketShortText%]" is not in the first list, becomes "[ticketShortText]",
                    ' and then the short text.
                    If Body_pattern <> "" Then
                        Dim msymbon As String = "[% "
                        Dim msymboff As String = " %]"
                        Body_pattern = Body_pattern.Replace(msymbon, "[%")
                        Body_pattern = Body_pattern.Replace(msymboff, "%]")
                        Body_pattern = Body_pattern.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                        Body_pattern = Body_pattern.Replace("[%Status%]", newTicket.ticketStatusText)
                        Body_pattern = Body_pattern.Replace("[%Title%]", newTicket.ticketShortText)
                        ' In the first pass [%Description%] inserts the latest event. The bracket
                        ' form [Description] in the second pass inserts the full long text.
                        Body_pattern = Body_pattern.Replace("[%Description%]", newTicket.LastEventDescription)
                        Body_pattern = Body_pattern.Replace("[%CreateDate%]", newTicket.ticketCreateDate)
                        Body_pattern = Body_pattern.Replace("[%DesireDate%]", newTicket.ticketDesireDate)
                        Body_pattern = Body_pattern.Replace("[%ContactMail%]", newTicket.ticketContactEmail)
                        Body_pattern = Body_pattern.Replace("[%ContactName%]", newTicket.ticketContactName)
                        Body_pattern = Body_pattern.Replace("[%LastEvent%]", newTicket.LastEventDescription)
                        Body_pattern = Body_pattern.Replace("[%Priority%]", newTicket.ticketPrioText)
                        ' Same link construction as in the contact mail.
                        Body_pattern = Body_pattern.Replace("[%TicketURL%]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString())
                        Body_pattern = Body_pattern.Replace("[%Category1%]", newTicket.Category1Name)
                        Body_pattern = Body_pattern.Replace("[%Category2%]", newTicket.Category2Name)
                        Body_pattern = Body_pattern.Replace("[%CreateBy%]", newTicket.CreateUserName)
                        Body_pattern = Body_pattern.Replace("[%UpdateDate%]", newTicket.UpdateDate)
                        Body_pattern = Body_pattern.Replace("[%UpdateBy%]", newTicket.UpdateUserName)
                        Body_pattern = Body_pattern.Replace("[%TicketExpense%]", "")
                        ' Supporter-Daten
                        Body_pattern = Body_pattern.Replace("[%SupporterName%]", newTicket.SupporterName)
                        Body_pattern = Body_pattern.Replace("[%SupporterEMail%]", newTicket.SupporterEMail)
                        Body_pattern = Body_pattern.Replace("[%SupporterGroup%]", newTicket.GroupName)
                        Body_pattern = Body_pattern.Replace("[%ImportantContact%]", newTicket.ImportantContact)
                        ' Kontakt-Daten
                        Body_pattern = Body_pattern.Replace("[%ContactCompany%]", newTicket.ContactCompany)
                        Body_pattern = Body_pattern.Replace("[%ContactStreet%]", newTicket.ContactStreet)
                        Body_pattern = Body_pattern.Replace("[%ContactZip%]", newTicket.ContactZip)
                        Body_pattern = Body_pattern.Replace("[%ContactCity%]", newTicket.ContactCity)
                        Body_pattern = Body_pattern.Replace("[%ContactPhone%]", newTicket.ContactPhone)
                        Body_pattern = Body_pattern.Replace("[%ContactPrename%]", newTicket.ContactPrename)
                        Body_pattern = Body_pattern.Replace("[%ContactSurname%]", newTicket.ContactSurname)
                        Body_pattern = Body_pattern.Replace("[%ContactSalutation%]", newTicket.ContactSalutation)
                        Body_pattern = Body_pattern.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)
                        Body_pattern = Body_pattern.Replace("[%UserName%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserMail%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserCompany%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserStreet%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserZip%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserCity%]", "")
                        Body_pattern = Body_pattern.Replace("[%UserPhone%]", "")
                        ' Ticket reference and event list have no value in this reply and are
                        ' removed.
                        Body_pattern = Body_pattern.Replace("[%TicketReference%]", "")
                        Body_pattern = Body_pattern.Replace("[%Ticketevents%]", "")

                        ' Turns remaining percent placeholders into plain bracket keys for the
                        ' second pass.
                        Body_pattern = Body_pattern.Replace("[%", "[")
                        Body_pattern = Body_pattern.Replace("%]", "]")

                        Body_pattern = Body_pattern.Replace("[TicketID]", newTicket.ticketID.ToString())
                        Body_pattern = Body_pattern.Replace("[ticketID]", newTicket.ticketID.ToString())
                        Body_pattern = Body_pattern.Replace("[Status]", newTicket.ticketStatusText)
                        Body_pattern = Body_pattern.Replace("[ticketShortText]", newTicket.ticketShortText)
                        Body_pattern = Body_pattern.Replace("[Title]", newTicket.ticketShortText)
                        Body_pattern = Body_pattern.Replace("[Description]", newTicket.ticketLongText)
                        Body_pattern = Body_pattern.Replace("[ticketLongText]", newTicket.ticketLongText)
                        Body_pattern = Body_pattern.Replace("[CreateDate]", newTicket.ticketCreateDate)
                        Body_pattern = Body_pattern.Replace("[DesireDate]", newTicket.ticketDesireDate)
                        Body_pattern = Body_pattern.Replace("[ticketDesireDate]", newTicket.ticketDesireDate)
                        Body_pattern = Body_pattern.Replace("[ContactMail]", newTicket.ticketContactEmail)
                        Body_pattern = Body_pattern.Replace("[ticketContactEmail]", newTicket.ticketContactEmail)
                        Body_pattern = Body_pattern.Replace("[ContactName]", newTicket.ticketContactName)
                        Body_pattern = Body_pattern.Replace("[ticketContactName]", newTicket.ticketContactName)
                        Body_pattern = Body_pattern.Replace("[LastEvent]", newTicket.LastEventDescription)
                        Body_pattern = Body_pattern.Replace("[TicketURL]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString())

                        ' After both passes every remaining bracket becomes an entity, so leftover
                        ' unknown keys and brackets from ticket text appear literally in the mail.
                        Body_pattern = Body_pattern.Replace("[", "&#91;")
                        Body_pattern = Body_pattern.Replace("]", "&#93;")

                        Body_pattern = Body_pattern.Replace("[% ", "[%")
                        Body_pattern = Body_pattern.Replace(" %]", "%]")
                        Body_pattern = Body_pattern.Replace("[%", "[")
                        Body_pattern = Body_pattern.Replace("%]", "]")
                    End If

                    Dim content As String = ""

                    ' Mailformat mit TDS
                    If Body_pattern <> "" Then

                        ' Renders the pattern with the Limilabs Template class. DataFrom exposes
                        ' newTicket's properties, and AddKey adds named values in both naming
                        ' styles used above.
                        content = Template.Create(Body_pattern) _
                            .DataFrom(newTicket) _
                            .AddKey("TicketID", newTicket.ticketID.ToString()) _
                            .AddKey("ticketID", newTicket.ticketID.ToString()) _
                            .AddKey("Status", newTicket.ticketStatusText) _
                            .AddKey("ticketShortText", newTicket.ticketShortText) _
                            .AddKey("Title", newTicket.ticketShortText) _
                            .AddKey("Description", newTicket.ticketLongText) _
                            .AddKey("ticketLongText", newTicket.ticketLongText) _
                            .AddKey("CreateDate", newTicket.ticketCreateDate) _
                            .AddKey("ticketDesireDate", newTicket.ticketDesireDate) _
                            .AddKey("ContactMail", newTicket.ticketContactEmail) _
                            .AddKey("ticketContactEmail", newTicket.ticketContactEmail) _
                            .AddKey("ContactName", newTicket.ticketContactName) _
                            .AddKey("ticketContactName", newTicket.ticketContactName) _
                            .AddKey("LastEvent", newTicket.LastEventDescription) _
                            .AddKey("TicketURL", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString()) _
                            .AddKey("ContactPrename", newTicket.ContactPrename) _
                            .AddKey("ContactSurname", newTicket.ContactSurname) _
                            .AddKey("ContactSalutation", newTicket.ContactSalutation) _
                            .AddKey("TicketTypeName", newTicket.TicketTypeName) _
                            .Render()

                    Else
                        ' Without a database body template, the .tpl file found above is rendered
                        ' with the same keys.
                        content = Template.FromFile(PHPFileName) _
                            .DataFrom(newTicket) _
                            .AddKey("TicketID", newTicket.ticketID.ToString()) _
                            .AddKey("ticketID", newTicket.ticketID.ToString()) _
                            .AddKey("Status", newTicket.ticketStatusText) _
                            .AddKey("ticketShortText", newTicket.ticketShortText) _
                            .AddKey("Title", newTicket.ticketShortText) _
                            .AddKey("Description", newTicket.ticketLongText) _
                            .AddKey("ticketLongText", newTicket.ticketLongText) _
                            .AddKey("CreateDate", newTicket.ticketCreateDate) _
                            .AddKey("ticketDesireDate", newTicket.ticketDesireDate) _
                            .AddKey("ContactMail", newTicket.ticketContactEmail) _
                            .AddKey("ticketContactEmail", newTicket.ticketContactEmail) _
                            .AddKey("ContactName", newTicket.ticketContactName) _
                            .AddKey("ticketContactName", newTicket.ticketContactName) _
                            .AddKey("LastEvent", newTicket.LastEventDescription) _
                            .AddKey("TicketURL", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString()) _
                            .AddKey("ContactPrename", newTicket.ContactPrename) _
                            .AddKey("ContactSurname", newTicket.ContactSurname) _
                            .AddKey("ContactSalutation", newTicket.ContactSalutation) _
                            .AddKey("TicketTypeName", newTicket.TicketTypeName) _
                            .Render()
                    End If

                    ' Replies carry no attachments. SendEmail returns False when SMTP is off or
                    ' sending throws.
                    bResult = SendEmail(mailAddrToMail, mailAddrToName, Subject, content)

                    ' Diagnostics only. The four cases log whether SMTPAUTH is nonzero (the OAuth
                    ' value 2 counts as with auth) and whether a database template was used.
                    If SMTPAUTH Then

                        If Body_pattern <> "" Then
                            WriteLog(" <SendEmail2Recipients >: Fall 1 mit SMTPAuth und Mailcontent", True)
                        Else
                            WriteLog(" <SendEmail2Recipients >: Fall 2 mit SMTPAuth, ohne Mailcontent", True)
                        End If

                    Else

                        If Body_pattern <> "" Then
                            WriteLog(" <SendEmail2Recipients >: Fall 3 Ohne SMTPAuth, mit Mailcontent", True)
                        Else
                            WriteLog(" <SendEmail2Recipients >: Fall 4 ohne SMTPAuth, ohne Mailcontent", True)
                        End If

                    End If

                Catch ex As Exception
                    ' Failure here does not leave the method, so the long text is still restored
                    ' below.
                    WriteLog("Fehler in <SendEmail2Recipient>: " & ex.Message)
                    bResult = False
                End Try

                ' Writes back the saved long text for later callers that reuse the same newTicket.
                newTicket.ticketLongText = bodyString

            Else
                ' Neither template file exists. GenerateBodyForResponse with contactFlag False
                ' leaves out sender and date, and its mode argument does not change the text.
                WriteLog(" <SendEmail2Recipient>:M2T-Vorlage nicht gefunden im Pfad: [" & PHPFileName & "]. Verwende Standardtemplate.", True)
                Body = GenerateBodyForResponse(False, newTicket, True)

                bResult = SendEmail(mailAddrToMail, mailAddrToName, Subject, Body)

            End If


        Catch ex As Exception
            ' Outer handler for failures outside template processing, e.g. in getReplyContent or
            ' getPHPConfigName.
            WriteLog("Fehler in <SendEmail2Recipient>: " & ex.Message)
            Return False
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Sendet eine Benachrichtigung an den Supporter, der für das Ticket angegeben ist und an
    ''' die Supporter, die für dieses Ticket angemeldet sind.
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="supporterArray"></param>
    ''' <param name="isNewTicket"></param>
    ''' <param name="T2TMail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Supporter(ByVal newTicket As newTicketClass, ByVal supporterArray As Array, ByVal isNewTicket As Boolean, ByVal T2TMail As Boolean) As Boolean

        ' Looked up before the SMTP check, so all supporters of this run are stored against the
        ' same event.
        Dim EventID As Integer = GetLastTicketEventID(newTicket.ticketID)

        ' The result ends as Not bFailed, so one failed send makes the whole call False while the
        ' remaining supporters are still tried. An exception leaves bResult at whatever the last
        ' send returned.
        Dim bResult As Boolean = False
        Dim bFailed As Boolean = False
        Dim MailboxName As String
        Dim MailboxMail As String
        Dim i As Integer

        ' SMTP off returns False, whereas a run without any usable supporter row returns True.
        If SMTP_ACTIVE = False Then
            WriteLog("Der Mailversand ist nicht aktiviert. Die Mail wurde nicht gesendet")
            Return False
        End If

        Try
            ' supporterArray is two-dimensional, with name in column 0, address in column 1 and
            ' language in column 2. This is the reverse of CCsArray, where the address comes
            ' first.
            For i = supporterArray.GetLowerBound(0) To supporterArray.GetUpperBound(0)
                MailboxName = supporterArray(i, 0)
                MailboxMail = supporterArray(i, 1)
                ' Rows missing either name or address are skipped silently and do not count as
                ' failures.
                If MailboxMail <> "" And MailboxName <> "" Then
                    ' Email vom Supporter != POP3-Mailaccount
                    If check4MailLoop(MailboxMail) Then
                        WriteLog("INFO - <SendEmail2Supporter>: To-Email-Adresse vom Supporter '" & MailboxName & "'<" & MailboxMail & "> und die Email-Adreese vom POP3-User sind identisch!")
                        WriteLog("INFO - <SendEmail2Supporter>: Um Mail-Loop zu vermeiden wird keine Email an Supporter verschickt. Bitte ändern Sie die Email-Adresse vom Supporter!")
                    Else
                        ' Each supporter's own language picks the subject wording.
                        Dim Subject As String = GenerateSubject(False, newTicket.ticketID, newTicket.ticketShortText, isNewTicket, supporterArray(i, 2), newTicket)
                        Dim Body As String = ""
                        If isNewTicket Then
                            ' Supporters and contacts share the ServiceOpen and ServiceEdit body
                            ' templates. Only reopening has a separate SupportReopen template.
                            Body = getReplyContent("ServiceOpen", newTicket.MandantenID)(1)

                        Else

                            If newTicket.ticketStatus = "3" Then
                                ' Ticket ist erneut offen
                                Subject = getReplyContent("SupportReopen", newTicket.MandantenID)(0)
                                Body = getReplyContent("SupportReopen", newTicket.MandantenID)(1)

                                ' Reloaded inside the loop, once per supporter, before the reopen
                                ' placeholders are filled.
                                newTicket.loadTicketData()

                                If Subject = "" Then
                                    ' Same fixed German fallback subject as for contacts.
                                    Subject = "Ihr Ticket wurde wieder eröffnet: " & " (#" & newTicket.ticketID.ToString() & ") - " & newTicket.ticketShortText
                                Else
                                    Dim msymbon As String = "[% "
                                    Dim msymboff As String = " %]"
                                    Subject = Subject.Replace(msymbon, "[%")
                                    Subject = Subject.Replace(msymboff, "%]")
                                    Subject = Subject.Replace("[%$", "[%")
                                    Subject = Subject.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                                    Subject = Subject.Replace("[%ticketID%]", newTicket.ticketID.ToString())
                                    Subject = Subject.Replace("[%ShortText%]", newTicket.ticketShortText)
                                    Subject = Subject.Replace("[%PrioText%]", newTicket.ticketPrioText)
                                    Subject = Subject.Replace("[%TicketStatus%]", newTicket.ticketStatusText)
                                    Subject = Subject.Replace("[%Title%]", newTicket.ticketShortText)
                                    Subject = Subject.Replace("[%Priority%]", newTicket.ticketPrioText)
                                    Subject = Subject.Replace("[%Status%]", newTicket.ticketStatusText)
                                    Subject = Subject.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)
                                End If

                            Else
                                Body = getReplyContent("ServiceEdit", newTicket.MandantenID)(1)
                            End If

                        End If

                        ' Mailbody bilden
                        If Body <> "" Then
                            ' Changes newTicket itself. After the first supporter the markers are
                            ' gone, so later iterations change nothing.
                            newTicket.ticketLongText = newTicket.ticketLongText.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                            newTicket.ticketLongText = newTicket.ticketLongText.Replace("[/iframe]", "")
                            newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[iframe=" & newTicket.ticketIFrameID & "]", "")
                            newTicket.LastEventDescription = newTicket.LastEventDescription.Replace("[/iframe]", "")

                            Dim msymbon As String = "[% "
                            Dim msymboff As String = " %]"
                            ' Same normalization and gettext removal order as in
                            ' SendEmail2Contact. This list has no [%ticketShortText%] or
                            ' [%ticketLongText%] keys, so those end up encoded as literal text.
                            Body = Body.Replace(msymbon, "[%")
                            Body = Body.Replace(msymboff, "%]")
                            Body = Body.Replace("')%]", "")
                            Body = Body.Replace("[%$user->gettext('", "")
                            Body = Body.Replace("[%$", "[%")
                            Body = Body.Replace("[%TicketID%]", newTicket.ticketID.ToString())
                            Body = Body.Replace("[%Status%]", newTicket.ticketStatusText)
                            Body = Body.Replace("[%Title%]", newTicket.ticketShortText)
                            Body = Body.Replace("[%Description%]", newTicket.ticketLongText)
                            Body = Body.Replace("[%CreateDate%]", newTicket.ticketCreateDate)
                            Body = Body.Replace("[%DesireDate%]", newTicket.ticketDesireDate)
                            Body = Body.Replace("[%ContactMail%]", newTicket.ticketContactEmail)
                            Body = Body.Replace("[%ContactName%]", newTicket.ticketContactName)
                            Body = Body.Replace("[%LastEvent%]", newTicket.LastEventDescription)
                            Body = Body.Replace("[%Priority%]", newTicket.ticketPrioText)
                            Body = Body.Replace("[%TicketURL%]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString())
                            Body = Body.Replace("[%Category1%]", newTicket.Category1Name)
                            Body = Body.Replace("[%Category2%]", newTicket.Category2Name)
                            Body = Body.Replace("[%CreateBy%]", newTicket.CreateUserName)
                            Body = Body.Replace("[%UpdateDate%]", newTicket.UpdateDate)
                            Body = Body.Replace("[%UpdateBy%]", newTicket.UpdateUserName)
                            ' Expenses are blanked for supporters as well.
                            Body = Body.Replace("[%TicketExpense%]", "")
                            ' Supporter-Daten
                            Body = Body.Replace("[%SupporterName%]", newTicket.SupporterName)
                            Body = Body.Replace("[%SupporterEMail%]", newTicket.SupporterEMail)
                            Body = Body.Replace("[%SupporterGroup%]", newTicket.GroupName)
                            Body = Body.Replace("[%ImportantContact%]", newTicket.ImportantContact)
                            ' Kontakt-Daten
                            Body = Body.Replace("[%ContactCompany%]", newTicket.ContactCompany)
                            Body = Body.Replace("[%ContactStreet%]", newTicket.ContactStreet)
                            Body = Body.Replace("[%ContactZip%]", newTicket.ContactZip)
                            Body = Body.Replace("[%ContactCity%]", newTicket.ContactCity)
                            Body = Body.Replace("[%ContactPhone%]", newTicket.ContactPhone)
                            ' Userdaten leeren
                            Body = Body.Replace("[%UserName%]", "")
                            Body = Body.Replace("[%UserMail%]", "")
                            Body = Body.Replace("[%UserCompany%]", "")
                            Body = Body.Replace("[%UserStreet%]", "")
                            Body = Body.Replace("[%UserZip%]", "")
                            Body = Body.Replace("[%UserCity%]", "")
                            Body = Body.Replace("[%UserPhone%]", "")
                            ' Reference and event list keys are removed here too, which the
                            ' contact template path does not do.
                            Body = Body.Replace("[%TicketReference%]", "")
                            Body = Body.Replace("[%Ticketevents%]", "")

                            Body = Body.Replace("[%ContactPrename%]", newTicket.ContactPrename)
                            Body = Body.Replace("[%ContactSurname%]", newTicket.ContactSurname)
                            Body = Body.Replace("[%ContactSalutation%]", newTicket.ContactSalutation)
                            Body = Body.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)

                            ' Encodes leftover brackets, then turns line breaks into <br/>. The
                            ' contact template path leaves line breaks as they are.
                            Body = Body.Replace("[", "&#91;")
                            Body = Body.Replace("]", "&#93;")

                            Body = Body.Replace(vbNewLine, "<br/>")
                        ElseIf (T2TMail) Then
                            Body = GenerateBodyForTemplate2Ticket(False, newTicket, isNewTicket)
                        Else
                            Body = GenerateBody(False, newTicket, isNewTicket)
                        End If

                        ' Mail versenden
                        bResult = SendEmail(MailboxMail, MailboxName, Subject, Body, TicketAttachmentsFilenames)
                        ' One failure is enough to make the overall result False.
                        If Not bResult Then bFailed = True
                        If DEBUG_MODE And bResult Then
                            WriteLog("INFO - <SendEmail2Supporter>: Benachrichtigung an '" & MailboxName & "'<" & MailboxMail & "> wurde versendet")
                        End If

                        ' Stored even when the send failed.
                        StoreSendingMailForEvent(EventID, MailboxMail, MailboxName, "Supporter")

                    End If
                End If
            Next

            bResult = Not bFailed
        Catch ex As Exception
            ' An exception stops the loop, so supporters after the failing row get no mail.
            WriteLog("Fehler in <SendEmail2Supporter>: " & ex.Message)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Picks recipients from the ticket's own lookup for a new or an updated ticket and passes the
    ''' Hashtable to SendEmail2SupporterNewVersion with T2TMail False. Its result is returned
    ''' unchanged.
    ''' </summary>
    Public Function sendMailToSupporter(ByVal Ticket As newTicketClass, ByVal createTicket As Boolean) As Boolean
        '
        '   neue Routine, die anhand der Gruppen die Supporter ermittelt
        '

        Dim shArray As New Hashtable
        If createTicket Then
            shArray = Ticket.getSupportRecipientsForNewTicket()
        Else
            shArray = Ticket.getSupportRecipientsForUpdatedTicket()
        End If

        Return SendEmail2SupporterNewVersion(Ticket, shArray, createTicket, False)

    End Function

    ''' <summary>
    ''' Certificate check for Limilabs clients. A name mismatch or chain error rejects the
    ''' certificate; otherwise it is accepted only when there are no policy errors at all, so a
    ''' missing certificate also fails.
    ''' </summary>
    Private Sub Validate(ByVal sender As Object, ByVal e As Limilabs.Client.ServerCertificateValidateEventArgs)
        Try
            Const errorsToFix = System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch _
                Or System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors

            ' Bitwise test of the flag set: a nonzero result means at least one of the two errors
            ' is present.
            If (e.SslPolicyErrors And errorsToFix) <> 0 Then
                ' The server name doesn’t match. We can’t do anything helpful.
                e.IsValid = False
            Else
                e.IsValid = (e.SslPolicyErrors = System.Net.Security.SslPolicyErrors.None)
            End If
        Catch ex As Exception
            WriteLog("Fehler in <SSL-Validate>: " & ex.Message)
            ' Any exception during the check rejects the certificate.
            e.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Sendet eine Mail an den in den Einstellungen angegebenen Admin, wenn eine Mail eingegangeun ist, die nicht einem Ticket zugeordnet werden kann
    ''' </summary>
    ''' <param name="contName"></param>
    ''' <param name="contEmail"></param>
    ''' <param name="mode"></param>
    ''' <param name="lang"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Admin(ByVal contName As String, ByVal contEmail As String, ByVal mode As Boolean, ByVal lang As String) As Boolean

        Dim bResult As Boolean = False

        ' FAILED_SMTP_TO is the admin address from the service ini. If it is empty, the call ends
        ' with the default False.
        If FAILED_SMTP_TO = "" Then
            WriteLog("<SendEmail2Admin>: Der Parameter <Mail2TicketAdmin> ist in der <mail2ticket_service.ini> nicht gesetzt!")
            Exit Function
        End If

        ' Informing the admin about unknown senders is optional. When switched off, the call
        ' returns False.
        If Not M2T_INFORMADMINUNKNOWNSENDER Then
            WriteLog("Mail von unbekannten Absender verarbeitet. Der Admin wurde nicht informiert.")
            Exit Function
        End If

        ' Email des Supporters != POP3-Mailaccount
        If check4MailLoop(FAILED_SMTP_TO) Then
            ' The admin address equals the polled mailbox, so nothing is sent.
            WriteLog("INFO - <SendEmail2Admin>: To-Email-Adresse vom Service-Admin '" & SMTP_FROM_NAME.ToString() & "'<" & FAILED_SMTP_TO & "> und die Email-Adreese vom POP3-User sind identisch!")
            WriteLog("INFO - <SendEmail2Admin>: Um Mail-Loop zu vermeiden wird keine Email an diesen Supporter verschickt. Bitte ändern Sie die Email-Adresse vom Service-Admin in der Service-Ini-Datei!")
            Exit Function
        End If

        Try

            Dim Subject As String
            ' mode True means a ticket was created and False that one was edited. lang "en" gives
            ' English; any other value gives German.
            If mode Then
                If lang = "en" Then
                    Subject = "A new ticket was created from an unknown contact via email."
                Else
                    Subject = "Ein neues Ticket wurde per Email von einem unbekannten Kontakt erstellt."
                End If
            Else
                If lang = "en" Then
                    Subject = "A ticket was edited from an unknown contact via email."
                Else
                    Subject = "Ein Ticket wurde per Email von einem unbekannten Kontakt bearbeitet."
                End If
            End If

            Dim Body As String
            If lang = "en" Then
                ' Name and address are HTML-encoded because SendEmail sends HTML. The literal &lt;
                ' and &gt; render as angle brackets around the address.
                Body = "The contact [" & System.Net.WebUtility.HtmlEncode(contName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(contEmail) & "&gt;] does not exist in the BRIVAFEN DB."
            Else
                Body = "Der Kontakt [" & System.Net.WebUtility.HtmlEncode(contName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(contEmail) & "&gt;] existiert in der BRIVAFEN DB nicht."
            End If

            ' The admin mail uses the sender display name as the recipient's name.
            bResult = SendEmail(FAILED_SMTP_TO, SMTP_FROM_NAME, Subject, Body)

        Catch ex As Exception
            WriteLog("Fehler in <SendEmail2Admin>: " & ex.Message)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sendet den übergebenen Fehlertext an den konfigurierten Adin
    ''' </summary>
    ''' <param name="Body"></param>
    ''' <returns></returns>
    Public Function SendEmail2AdminError(ByVal Body As String) As Boolean

        ' Same checks as SendEmail2Admin except the unknown-sender switch. Body goes out unchanged
        ' as HTML, so callers supply text that is ready for an HTML body.
        Dim bResult As Boolean = False

        If FAILED_SMTP_TO = "" Then
            WriteLog("<SendEmail2AdminError>: Der Parameter <Mail2TicketAdmin> ist in der <mail2ticket_service.ini> nicht gesetzt!")
            Exit Function
        End If

        ' Email des Supporters != POP3-Mailaccount
        If check4MailLoop(FAILED_SMTP_TO) Then
            WriteLog("INFO - <SendEmail2AdminError>: To-Email-Adresse vom Service-Admin '" & SMTP_FROM_NAME.ToString() & "'<" & FAILED_SMTP_TO & "> und die Email-Adreese vom POP3-User sind identisch!")
            WriteLog("INFO - <SendEmail2AdminError>: Um Mail-Loop zu vermeiden wird keine Email an diesen Supporter verschickt. Bitte ändern Sie die Email-Adresse vom Service-Admin in der Service-Ini-Datei!")
            Exit Function
        End If

        Try
            ' Supportenden Betreff definieren
            Dim Subject As String = "Fehler im Brivafen-Dienst"

            ' One fixed German subject is used for every error.
            bResult = SendEmail(FAILED_SMTP_TO, SMTP_FROM_NAME, Subject, Body)
        Catch ex As Exception
            WriteLog("Fehler in <SendEmail2AdminError>: " & ex.Message)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sendet eine Benachichtigung an den Admin, dass eine Email nicht importiert wurde, 
    ''' weil es einen Fehler in der DB gab.
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="mode"></param>
    ''' <param name="backupMail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Admin_FailMail(ByVal newTicket As newTicketClass, ByVal mode As Boolean, ByVal backupMail As String) As Boolean

        ' Unlike SendEmail2Admin, there is no loop check and no on/off switch. The language
        ' follows the ticket contact, and mode is not read.
        Dim bResult As Boolean = False

        Dim Subject As String
        Dim Body As String = ""
        If FAILED_SMTP_TO = "" Then
            WriteLog("<SendEmail2Admin_FailDom>: Der Parameter <Mail2TicketAdmin> ist in der <mail2ticket_service.ini> nicht gesetzt!")
            Exit Function
        End If

        Try

            If newTicket.ticketContactLang = "en" Then
                Subject = "Fatal error during parsing of the new Email."
            Else
                Subject = "Ein fataler Fehler wurde beim Bearbeiten einer neuen Email festgestellt."
            End If

            If newTicket.ticketContactLang = "en" Then
                ' Only the name and address are HTML-encoded. The backup path, subject and text go
                ' in as they are, and line breaks stay vbNewLine inside the HTML body.
                Body = "A email from user [" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactEmail) & "&gt;] was not imported, because the error in BRIVAFEN database was detected. Please notify DRARIRA-Administrator." & vbNewLine
                Body &= "-----------------------------------------------------------------------------------------" & vbNewLine
                Body &= "Email is archieved on the BRIVAFEN server:" & vbNewLine
                Body &= "[" & backupMail & "]" & vbNewLine & vbNewLine
                Body &= "Subject: " & vbTab & newTicket.ticketShortText & vbNewLine
            Else
                Body = "Eine Email vom Benutzer [" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactEmail) & "&gt;] wurde nicht verarbeitet, weil ein Fehler in der DB erkannt wurde. Bitte DRARIRA-Admins informieren." & vbNewLine
                Body &= "Wenn die Datenbank wieder erreichbar ist, wird die Mail verarbeitet." & vbNewLine
                Body &= "-----------------------------------------------------------------------------------------" & vbNewLine
                Body &= "Email wurde auf dem BRIVAFEN-Server archiviert:" & vbNewLine
                Body &= "[" & backupMail & "]" & vbNewLine & vbNewLine
                Body &= "Betreff: " & vbTab & newTicket.ticketShortText & vbNewLine
            End If
            ' Both languages end with the long text of the mail that was not imported.
            Body &= "Text: " & vbTab & newTicket.ticketLongText & vbNewLine

            bResult = SendEmail(FAILED_SMTP_TO, SMTP_FROM_NAME, Subject, Body)


        Catch ex As Exception
            WriteLog("Fehler in <SendEmail2Admin_FailMail>: " & ex.Message)
        End Try

        Return bResult
    End Function


    ''' <summary>
    ''' Sendet eine Benachichtigung an den Admin, dass eine Mail aufgrund der geblockten Absenderdomäne abgewiesen wurde.
    ''' </summary>
    ''' <param name="newTicket"></param>
    ''' <param name="mode"></param>
    ''' <param name="backupMail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SendEmail2Admin_FailDom(ByVal newTicket As newTicketClass, ByVal mode As Boolean, ByVal backupMail As String) As Boolean

        ' The language comes from DEFAULT_LANG, not the contact. mode True means a blocked attempt
        ' to create a ticket, False an attempt to edit one, and only the edit subject shows the
        ' ticket ID.
        Dim bResult As Boolean = False

        Dim Subject As String
        Dim Body As String = ""
        If FAILED_SMTP_TO = "" Then
            WriteLog("<SendEmail2Admin_FailDom>: Der Parameter <Mail2TicketAdmin> ist in der <mail2ticket_service.ini> nicht gesetzt!")
            Exit Function
        End If

        Try

            If (mode) Then
                If (DEFAULT_LANG = "en") Then
                    Subject = "A blocked email domain tried to create a ticket."
                Else
                    Subject = "Es wurde von einer gesperrten E-Mail-Domäne versucht ein Ticket anzulegen." 'default
                End If
            Else
                If (DEFAULT_LANG = "en") Then
                    Subject = "A blocked email domain tried to edit ticket (#" & newTicket.ticketID & ")."
                Else
                    Subject = "Eine Bearbeitung von Ticket (#" & newTicket.ticketID & ") wurde von einer gesperrten E-Mail-Domäne versucht."
                End If
            End If

            If DEFAULT_LANG = "en" Then
                Body = "A email from user [" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactEmail) & "&gt;] was deleted, because the sending address is blocked for BRIVAFEN." & vbNewLine
                Body &= "-----------------------------------------------------------------------------------------" & vbNewLine
                Body &= "Email is archieved on the BRIVAFEN server:" & vbNewLine
                Body &= "[" & backupMail & "]" & vbNewLine & vbNewLine
                Body &= "Subject: " & vbTab & newTicket.ticketShortText & vbNewLine
            Else
                Body = "Eine Email vom Benutzer [" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactName) & ", &lt;" & System.Net.WebUtility.HtmlEncode(newTicket.ticketRealContactEmail) & "&gt;] wurde gelöscht, weil die Absenderdomäne für BRIVAFEN gesperrt ist." & vbNewLine
                Body &= "-----------------------------------------------------------------------------------------" & vbNewLine
                Body &= "Email wurde auf dem BRIVAFEN-Server archiviert:" & vbNewLine
                Body &= "[" & backupMail & "]" & vbNewLine & vbNewLine
                Body &= "Betreff: " & vbTab & newTicket.ticketShortText & vbNewLine
            End If
            ' As in the fail-mail notice, the blocked mail's long text is appended without
            ' encoding.
            Body &= "Text: " & vbTab & newTicket.ticketLongText & vbNewLine

            bResult = SendEmail(FAILED_SMTP_TO, SMTP_FROM_NAME, Subject, Body)

        Catch ex As Exception
            WriteLog("Fehler in <SendEmail2Admin_FailDom>: " & ex.Message)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Generiert den Betreff der E-Mail
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateSubject(ByVal contactFlag As Boolean,
                                    ByVal tckID As Integer, ByVal tckShortDescr As String,
                                    ByVal isNewTicket As Boolean, ByVal lang As String, ByVal newTicket As newTicketClass) As String
        ' bodySet is True only when a template subject was taken, and only then are placeholders
        ' filled, because the built-in subjects are already complete.
        Dim bodySet As Boolean = False
        Dim replycontent As String = ""
        Dim Subject As String = ""
        Try

            ' Turns common HTML entities back into characters, since a subject is plain text and
            ' would otherwise show them literally.
            tckShortDescr = tckShortDescr.Replace("&auml;", "ä").Replace("&Auml;", "Ä").Replace("&ouml;", "ö").Replace("&Ouml;", "Ö").Replace("&uuml;", "ü").Replace("&Uuml;", "Ü").Replace("&szlig;", "ß").Replace("&minus;", "–").Replace("&hellip;", "…").Replace("&quot;", """").Replace("&ldquo;", Chr(147)).Replace("&bdquo;", Chr(132))
            ' Fall 1 Kontakt
            If contactFlag Then
                '
                ' Betreff für neues Ticket und beteiltigte Kontakte
                '
                If isNewTicket Then
                    ' English always uses the fixed subject. Templates are consulted only for
                    ' other languages.
                    If lang = "en" Then
                        Subject = "Contact: A new ticket was created" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                    Else
                        'default -> deutsch
                        replycontent = getReplyContent("ServiceOpen", newTicket.MandantenID)(0)
                        ' A non-empty template subject replaces the built-in text entirely.
                        If replycontent <> "" Then
                            Subject = replycontent
                            bodySet = True
                        Else
                            Subject = "Kontakt: Ein neues Ticket wurde erstellt" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                        End If

                    End If

                Else
                    '
                    ' Betreff für aktualisiertes Ticket und beteiltigte Kontakte
                    '
                    If lang = "en" Then
                        Subject = "Contact: A ticket was edited" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                    Else
                        'default -> deutsch
                        replycontent = getReplyContent("ServiceEdit", newTicket.MandantenID)(0)
                        If replycontent <> "" Then
                            Subject = replycontent
                            bodySet = True
                        Else
                            Subject = "Kontakt: Ein Ticket wurde bearbeitet" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                        End If
                    End If
                End If

                ' Fall 2 Supporter
            Else
                ' Supporters get the same template lookup as contacts and differ only in the
                ' built-in fallback wording.
                If isNewTicket Then
                    '
                    ' Betreff für neues Ticket und beteiltigte Supporter
                    '
                    If lang = "en" Then
                        Subject = "Supporter: A new ticket was created" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                    Else
                        'default -> deutsch
                        replycontent = getReplyContent("ServiceOpen", newTicket.MandantenID)(0)
                        If replycontent <> "" Then
                            Subject = replycontent
                            bodySet = True
                        Else
                            Subject = "Supporter: Ein neues Ticket wurde erstellt(#" & tckID.ToString() & "): - " & tckShortDescr
                        End If
                    End If
                Else
                    '
                    ' Betreff für aktualisiertes Ticket und beteiltigte Supporter
                    '
                    If lang = "en" Then
                        Subject = "Supporter: A ticket was edited" & " (#" & tckID.ToString() & "): - " & tckShortDescr
                    Else
                        'default -> deutsch
                        replycontent = getReplyContent("ServiceEdit", newTicket.MandantenID)(0)
                        If replycontent <> "" Then
                            Subject = replycontent
                            bodySet = True
                        Else
                            Subject = "Supporter: Ein Ticket wurde bearbeitet(#" & tckID.ToString() & "): - " & tckShortDescr
                        End If
                    End If
                End If
            End If

            ' Example: the template "Ticket [% TicketID %]: [% ShortText %]" for ticket 4711
            ' "Drucker" becomes "Ticket 4711: Drucker". The status key gets a literal OPEN or
            ' ACTIVE, not the ticket's status text.
            If bodySet Then
                Subject = Subject.Replace("[% ", "[%")
                Subject = Subject.Replace(" %]", "%]")
                Subject = Subject.Replace("[%TicketID%]", tckID.ToString())
                Subject = Subject.Replace("[%ShortText%]", tckShortDescr)
                Subject = Subject.Replace("[%TicketTypeName%]", newTicket.TicketTypeName)
                If isNewTicket Then
                    Subject = Subject.Replace("[%TicketStatus%]", "OPEN")
                Else
                    Subject = Subject.Replace("[%TicketStatus%]", "ACTIVE")
                End If
            End If

        Catch ex As Exception
            ' On an exception, the subject built so far is returned, possibly empty.
            WriteLog("Fehler in <GenerateSubject>: " & ex.Message)
        End Try
        Return Subject
    End Function

    ''' <summary>
    ''' Generiert den Rumpf der E-Mail
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateBody(ByVal contactFlag As Boolean, ByVal newTicket As newTicketClass, ByVal isNewTicket As Boolean) As String
        ' Built as plain text with vbNewLine and converted to HTML line breaks at the end. On an
        ' exception, the text built so far is returned.
        Dim Body As String = ""

        Try

            ' contactFlag picks the contact header. Supporters get one header for both new and
            ' updated tickets.
            If contactFlag Then
                '
                ' Body für neues Ticket und beteiltigte Kontakte
                ' 
                If isNewTicket Then
                    If newTicket.ticketContactLang = "en" Then
                        Body = "Contact: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                        Body &= "--------------------------------------------------------------" & vbNewLine
                        Body &= "- Your ticket was created with the ID " & newTicket.ticketID & " -" & vbNewLine
                        Body &= "--------------------------------------------------------------" & vbNewLine

                    Else
                        'default -> deutsch
                        Body = "Kontakt: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                        Body &= "--------------------------------------------------------------" & vbNewLine
                        Body &= "- Ihr Ticket wurde erstellt und hat die Nummer " & newTicket.ticketID & " erhalten. -" & vbNewLine
                        Body &= "--------------------------------------------------------------" & vbNewLine

                    End If
                Else
                    '
                    ' Body für aktualisiertes Ticket und beteiltigte Kontakte
                    '
                    If newTicket.ticketContactLang = "en" Then
                        Body = "Contact: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                    Else
                        Body = "Kontakt: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine 'deutsch
                    End If
                    Body &= "--------------------------------------------------------------" & vbNewLine

                End If
                ' Fall 2 Supporter
            Else
                '
                ' Body für neues oder aktualisiertes Ticket und beteiltigte Supporter
                '
                Body = "Supporter: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                Body &= "-------------------------------------------------------------" & vbNewLine

            End If

            ' The section title depends on new versus updated ticket: a description for new
            ' tickets, the recent change for updates.
            Body &= vbNewLine & vbNewLine
            If isNewTicket Then
                ' Neues Ticket
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Description:" & vbNewLine
                Else
                    Body &= "Beschreibung:" & vbNewLine ' default Deutsch
                End If
            Else
                ' ticket Aktualisierung
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Recent change:" & vbNewLine
                Else
                    Body &= "Letzte Änderung:" & vbNewLine ' default Deutsch
                End If
            End If

            ' A TicketTemplateID of 0 or less marks a ticket not created from a template. Only
            ' those get the stripped event description and the reporting sender.
            If newTicket.TicketTemplateID <= 0 Then

                ' StripTags removes markup from the event text, since this body is assembled as
                ' plain text first.
                Body &= StripTags(newTicket.LastEventDescription) & vbNewLine
                Body &= vbNewLine
                Body &= "-------------------------------------------------------------" & vbNewLine
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Reported via email from:" & vbNewLine & vbTab
                Else
                    Body &= "Per Email gemeldet von:" & vbNewLine & vbTab
                End If
                Body &= newTicket.ticketRealContactName & ", Email: " & newTicket.ticketRealContactEmail & vbNewLine
                Body &= vbNewLine

            End If

            ' Leaves out dates, priority, status and link when the mail goes to a contact and
            ' DONTSENTDATATOCONTACT is 1. The <br/> conversion sits inside this block, so such a
            ' contact body keeps plain line breaks.
            If Not (contactFlag And DONTSENTDATATOCONTACT = 1.0) Then
                If isNewTicket Then
                    If newTicket.ticketContactLang = "en" Then
                        ' New tickets show the current time from getGermanyTime as creation date.
                        ' Updates show the stored creation date plus the current time as update
                        ' date.
                        Body &= "Create date" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine
                        ' MAILDUEDATE adds the desired date line.
                        If MAILDUEDATE Then
                            Body &= "Due date" & vbTab & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                        End If
                    Else
                        Body &= "Erstellt am" & vbTab & ": " & getGermanyTime(Now) & vbNewLine 'Default deutsch
                        If MAILDUEDATE Then
                            Body &= "Fälligkeitstermin" & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                        End If
                    End If
                Else
                    If newTicket.ticketContactLang = "en" Then
                        Body &= "Create date" & vbTab & ": " & newTicket.ticketCreateDate & vbNewLine
                        Body &= "Update date" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine
                        If MAILDUEDATE Then
                            Body &= "Due date" & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                        End If
                    Else
                        Body &= "Erstellt am" & vbTab & ": " & newTicket.ticketCreateDate & vbNewLine  'Default deutsch
                        Body &= "Aktualisiert am" & vbTab & ": " & getGermanyTime(Now) & vbNewLine 'Default deutsch
                        If MAILDUEDATE Then
                            Body &= "Fälligkeitstermin" & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                        End If
                    End If
                End If
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Priority" & vbTab & vbTab & ": " & newTicket.ticketPrioText & vbNewLine
                Else
                    Body &= "Priorität" & vbTab & vbTab & ": " & newTicket.ticketPrioText & vbNewLine 'Default deutsch
                End If

                If isNewTicket Then
                    ' Neues Ticket
                    If newTicket.ticketContactLang = "en" Then
                        Body &= "Status" & vbTab & vbTab & ": OPEN" & vbNewLine
                    Else
                        Body &= "Status" & vbTab & vbTab & ": OFFEN" & vbNewLine ' default Deutsch
                    End If
                Else
                    ' New tickets show a fixed open status; updates use the ticket's status text.
                    Body &= "Status" & vbTab & vbTab & ": " & newTicket.ticketStatusText & vbNewLine
                End If

                ' Link 
                If MAILLINK = "1" And HTTPURL <> "" Then
                    If NEWFRAMEWORK Then
                        Body &= "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString() & vbNewLine
                    Else
                        Body &= "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString() & vbNewLine
                    End If
                End If
                Body &= vbNewLine

                ' Zeilenumrüche zu HTML machen
                Body = Body.Replace(vbNewLine, "<br/>")

            End If

        Catch ex As Exception
            WriteLog("Fehler in <GenerateBody>: " & ex.Message)
        End Try

        Return Body
    End Function

    ''' <summary>
    ''' Generiert den Rumpf der E-Mail für eine Rückantwort
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateBodyForResponse(ByVal contactFlag As Boolean,
                                    ByVal newTicket As newTicketClass, ByVal mode As Boolean) As String
        ' Plain text with vbNewLine and no HTML conversion. The mode argument does not change the
        ' output.
        Dim Body As String = ""

        Try
            '
            ' Body für neues oder aktualisiertes Ticket
            '
            If newTicket.ticketContactLang = "en" Then
                Body &= "--------------------------------------------------------------" & vbNewLine
                Body &= "- Your ticket was created with the ID " & newTicket.ticketID & " -" & vbNewLine
                Body &= "--------------------------------------------------------------" & vbNewLine
            Else
                Body &= "--------------------------------------------------------------" & vbNewLine
                Body &= "- Ihr Ticket wurde erstellt und hat die Nummer " & newTicket.ticketID & " erhalten. -" & vbNewLine
                Body &= "--------------------------------------------------------------" & vbNewLine

            End If

            Body &= vbNewLine & vbNewLine
            If newTicket.ticketContactLang = "en" Then
                Body &= "Description:" & vbNewLine
            Else
                Body &= "Beschreibung:" & vbNewLine 'Default Deutsch

            End If
            ' Uses the full long text of the ticket, not the last event.
            Body &= StripTags(newTicket.ticketLongText) & vbNewLine
            Body &= vbNewLine
            Body &= "-------------------------------------------------------------" & vbNewLine
            ' contactFlag adds the sender's name and address and the current time. The only call
            ' shown passes False.
            If contactFlag Then
                Body &= newTicket.ticketRealContactName & ", Email: " & newTicket.ticketRealContactEmail & vbNewLine
                Body &= vbNewLine
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Create date" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine
                Else
                    Body &= "Erstellt am" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine 'Default Deutsch
                End If
            End If

            Body &= vbNewLine

        Catch ex As Exception
            WriteLog("Fehler in <GenerateBodyForResponse>: " & ex.Message)
        End Try

        Return Body
    End Function

    ''' <summary>
    ''' Generiert den Rumpf der E-Mail
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateAllgemeinBody(ByVal newTicket As newTicketClass) As String
        ' Uses the M2TEdit template when it has a body; otherwise builds a plain-text supporter
        ' body. Neither path converts line breaks to <br/>.
        Dim Body As String = ""

        Try
            '
            ' Allgemeine Vorlage 1125 - Brivafen
            '
            Body = getReplyContent("M2TEdit", newTicket.MandantenID)(1)
            If "" <> Body Then
                ' Keys are registered with brackets and spaces included, e.g. "[% TicketID %]",
                ' matching the raw template spelling rather than the normalized "[%X%]" form used
                ' elsewhere.
                Body = Template.Create(Body) _
                .DataFrom(newTicket) _
                .AddKey("[% TicketID %]", newTicket.ticketID.ToString()) _
                .AddKey("[% Status %]", newTicket.ticketStatusText) _
                .AddKey("[% Title %]", newTicket.ticketShortText) _
                .AddKey("[% Description %]", newTicket.ticketLongText) _
                .AddKey("[% CreateDate %]", newTicket.ticketCreateDate) _
                .AddKey("[% DesireDate %]", newTicket.ticketDesireDate) _
                .AddKey("[% ContactMail %]", newTicket.ticketContactEmail) _
                .AddKey("[% ContactName %]", newTicket.ticketContactName) _
                .AddKey("[% LastEvent %]", newTicket.LastEventDescription) _
                .AddKey("[% TicketURL %]", HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString()) _
                .Render()
            Else
                Body = "Supporter: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                Body &= "-------------------------------------------------------------" & vbNewLine

                Body &= vbNewLine & vbNewLine
                If newTicket.ticketContactLang = "en" Then
                    Body &= "Recent change:" & vbNewLine
                Else
                    Body &= "Letzte Änderung:" & vbNewLine 'Default Deutsch
                End If
                Body &= StripTags(newTicket.LastEventDescription) & vbNewLine
                '
                ' Body für neues oder aktualisiertes Ticket und beteiltigte Supporter
                '
                If newTicket.TicketTemplateID <= 0 Then
                    Body &= vbNewLine
                    Body &= "-------------------------------------------------------------" & vbNewLine
                    If newTicket.ticketContactLang = "en" Then
                        Body &= "Reported via email from:" & vbNewLine & vbTab
                    Else
                        Body &= "Per Email gemeldet von:" & vbNewLine 'Default Deutsch
                    End If
                    Body &= newTicket.ticketRealContactName & ", Email: " & newTicket.ticketRealContactEmail & vbNewLine
                    Body &= vbNewLine
                End If

                If newTicket.ticketContactLang = "en" Then
                    Body &= "Create date" & vbTab & vbTab & ": " & newTicket.ticketCreateDate & vbNewLine
                    Body &= "Update date" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine
                    If MAILDUEDATE Then
                        Body &= "Due date" & vbTab & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                    End If
                    Body &= "Priority" & vbTab & vbTab & ": " & newTicket.ticketPrioText & vbNewLine
                Else
                    Body &= "Erstellt am" & vbTab & ": " & newTicket.ticketCreateDate & vbNewLine  'Default Deutsch
                    Body &= "Aktualisiert am" & vbTab & ": " & getGermanyTime(Now) & vbNewLine  'Default Deutsch
                    If MAILDUEDATE Then
                        Body &= "Fälligkeitstermin" & vbTab & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine
                    End If
                    Body &= "Priorität" & vbTab & vbTab & ": " & newTicket.ticketPrioText & vbNewLine  'Default Deutsch
                End If


                ' Always the ticket's status text, with no fixed open status as in GenerateBody.
                Body &= "Status" & vbTab & vbTab & ": " & newTicket.ticketStatusText & vbNewLine

                ' Link 
                If MAILLINK = "1" And HTTPURL <> "" Then
                    If NEWFRAMEWORK Then
                        Body &= "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString() & vbNewLine
                    Else
                        Body &= "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & SSO_OR_INDEX & "?module=ticket&event=show&id=" & newTicket.ticketID.ToString() & vbNewLine
                    End If
                End If
                Body &= vbNewLine
            End If


        Catch ex As Exception
            WriteLog("Fehler in <GenerateAllgemeinBody>: " & ex.Message)
        End Try

        Return Body
    End Function

    ''' <summary>
    ''' Generiert den Rumpf der E-Mail, die den Supporter über die Aktivitäten eines Ticketautomatismus informiert.
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateBodyForTemplate2Ticket(ByVal contactFlag As Boolean, ByVal newTicket As newTicketClass, ByVal isNewTicket As Boolean) As String
        ' Always German, whatever the contact's language. The text is for tickets created on a
        ' schedule from a template or a serial template.
        Dim Body As String = ""

        Try
            If contactFlag Then
                Body = "Kontakt: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                Body &= "----------------------------------------------------------------------------" & vbNewLine
                Body &= "- Dieses Ticket wurde automatisch erstellt und hat die Nummer " & newTicket.ticketID & " erhalten. -" & vbNewLine
                Body &= "----------------------------------------------------------------------------" & vbNewLine
            Else
                Body = "Supporter: " & newTicket.ticketShortText & "(#" & newTicket.ticketID & ")" & vbNewLine
                Body &= "-------------------------------------------------------------" & vbNewLine
            End If

            Body &= vbNewLine
            Body &= "Beschreibung:" & vbNewLine 'Default Deutsch
            Body &= vbTab & newTicket.ticketLongText & vbNewLine
            Body &= vbNewLine

            ' ticketIsSerial selects the wording for serial-template tickets.
            If Not newTicket.ticketIsSerial Then
                Body &= "Dieses Ticket wurde zeitgesteuert über eine Ticketvorlage erstellt." & vbNewLine & vbNewLine & vbNewLine   'Default Deutsch
            Else
                Body &= "Dieses Ticket wurde zeitgesteuert über eine Serienticketvorlage erstellt." & vbNewLine & vbNewLine & vbNewLine  'Default Deutsch
            End If
            Body &= "Erstellt am" & vbTab & vbTab & ": " & getGermanyTime(Now) & vbNewLine 'Default Deutsch
            Body &= "Fälligkeitstermin" & vbTab & ": " & newTicket.ticketDesireDate & vbNewLine 'Default Deutsch
            Body &= "Status" & vbTab & vbTab & vbTab & ": OFFEN" & vbNewLine ' default Deutsch

            ' Link 

            If MAILLINK = "1" And HTTPURL <> "" Then
                ' This link uses a different URL form from the other builders and does not use
                ' SSO_OR_INDEX.
                Body &= "Link" & vbTab & vbTab & vbTab & ": " & HTTPURL & "/index.php?option=ticket&task=details&id=" & newTicket.ticketID.ToString() & vbNewLine
            End If
            ' Entities in the assembled text are then decoded into characters, and line breaks
            ' become <br/> for the HTML body.
            Body &= vbNewLine

            ' umschreiben wegen utf8
            Body = Body.Replace("&auml;", "ä").Replace("&Auml;", "Ä").Replace("&ouml;", "ö").Replace("&Ouml;", "Ö").Replace("&uuml;", "ü").Replace("&Uuml;", "Ü").Replace("&szlig;", "ß").Replace("&minus;", "–").Replace("&hellip;", "…").Replace("&quot;", """").Replace("&ldquo;", Chr(147)).Replace("&bdquo;", Chr(132))

            ' Zeilenumrüche zu HTML machen
            Body = Body.Replace(vbNewLine, "<br/>")

        Catch ex As Exception
            WriteLog("Fehler in <GenerateBodyForTemplate2Ticket>: " & ex.Message)
        End Try

        Return Body
    End Function

    ''' <summary>
    ''' Tests write access by creating and deleting a file with a random GUID name, so no existing
    ''' file is touched.
    ''' </summary>
    Public Function checkWritePermission(ByVal DirectoryName As String) As Boolean
        Dim filePath As String = Path.Combine(DirectoryName, Guid.NewGuid().ToString() & ".tmp")
        ' Assigning the function name sets the return value. Any exception, such as a missing
        ' directory, denied access or a failed delete, leaves it False.
        checkWritePermission = False

        Try
            Using fs As FileStream = File.Create(filePath)
            End Using

            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If

            checkWritePermission = True
        Catch
            checkWritePermission = False
        End Try
    End Function

    ''' <summary>
    ''' In debug mode, first asks the SMTP server for its authentication methods, then sends a fixed
    ''' test mail to the admin address through SendEmail, so the test follows the same SMTP or OAuth
    ''' path as real notifications.
    ''' </summary>
    Public Function sendTestMail() As Boolean

        ' test mail in debug-mode
        If DEBUG_MODE Then
            Try
                ' Ascii or UTF8 mail
                Using client = New Smtp()
                    ' Connects without logging in, only to list the supported authentication
                    ' methods. Errors are logged without details and do not stop the test mail.
                    client.Connect(SMTP_HOST, SMTP_PORT)
                    WriteLog("Supported authentication methods for " & SMTP_HOST & ":", True)
                    For Each method In client.SupportedAuthenticationMethods()
                        WriteLog(method.Name, True)
                    Next
                    client.Close()

                End Using

            Catch ex As Exception
                WriteLog("<sendTestMail>: Fehler beim versucht, die verwendeten Verschlüsselungsprotokolle zu ermitteln")
            End Try

        End If

        ' A missing admin address, or one that matches the polled mailbox, ends the call with the
        ' default False.
        If FAILED_SMTP_TO = "" Then
            WriteLog("<sendTestMail>: Der Parameter <Mail2TicketAdmin> ist in der <mail2ticket_service.ini> nicht gesetzt!")
            Exit Function
        End If

        ' Email des Supporters != POP3-Mailaccount
        If check4MailLoop(FAILED_SMTP_TO) Then
            Exit Function
        End If

        Dim bResult As Boolean = False

        Try
            ' The pangram contains umlauts, ß, capital ẞ and the euro sign, so broken characters
            ' reveal encoding problems. Lines are separated with <br/> because the body is HTML.
            bResult = SendEmail(FAILED_SMTP_TO, SMTP_FROM_NAME, "Testmail des HM-Mail2Ticket Services.",
                                "Der ElroRix wurde gestartet." & "<br/>" &
                                "Diese Mail wird als Funktionstest gesendet wenn der DebugMode aktiviert ist." & "<br/>" &
                                "Zum Test der Zeichenkodierung hier ein Pangramm mit dem kompletten Alphabet:" & "<br/>" &
                                "Dieser Satz enthält fünf A, drei B, vier C, zehn D, zweiunddreißig E, zehn F, vier G, sieben H, fünfundzwanzig I, ein J, ein K, drei L, ein M, siebenundzwanzig N, ein O, ein P, ein Q, acht R, neun S, fünf T, sechs U, drei V, sechs W, ein X, ein Y, elf Z, zwei Ä, ein Ö, fünf Ü und zwei ẞ. Das kostet Sie keinen €.")

        Catch ex As Exception
            WriteLog("Fehler in <sendTestMail>: " & ex.Message)
        End Try

        Return bResult

    End Function

End Module
