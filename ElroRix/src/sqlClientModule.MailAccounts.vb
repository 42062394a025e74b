' Builds the list of mailboxes to poll and looks up routing values for incoming mail. All of it
' works against the module-wide OleDb connection that CreateSQLConnection opens.
' fillMaillAccountsArray fills the shared MAILACCOUNTS array: slot 0 comes from global settings,
' and the following slots come from rows of hm_MailAccounts, where database values override the
' global defaults. checkIfAdditionalMailAccountsUsing counts accounts that match a sender address.
' The two category functions return Hashtables of routing IDs, one chosen by sender address or
' domain and one by subject pattern. getSubjectFilters reads the active subject filter strings
' into a fixed-size array.
Imports System.Data.OleDb
Imports System.Collections
Imports System.Text.RegularExpressions

Partial Module sqlClientModule

#Region "Befülle Mailaccountsarray"

    ' fillMaillAccountsArray([WithInactiveAccounts])
    Public Function fillMaillAccountsArray(Optional WithInactiveAccounts As Boolean = False) As Boolean

        Dim strSql As String
        ' Created up front so that the Catch block can call Dispose even when the failure happens
        ' before the real command is assigned.
        Dim sqlCmd As New OleDbCommand
        Dim sqlRdr As OleDbDataReader
        ' Starts at 1 because index 0 is reserved for the mailbox built from global settings.
        Dim iActualCount As Integer = 1
        Dim objMailAccount As MailAccount

        Try

            If DEBUG_MODE Then
                WriteLog("DEBUG - <fillMaillAccountsArray>: Ermittle Accounts zum prüfen: ")
            End If

            ' Gives indexes 0 and 1. Each accepted row grows the array by one before it is stored,
            ' so after n rows the upper bound is n+1 and the top slot stays Nothing. With no rows,
            ' slot 1 is Nothing.
            ReDim MAILACCOUNTS(1)

            ' An Stelle 0 das Zielpostfach abspeichern
            objMailAccount = New MailAccount()
            ' Slot 0 uses only module-level settings, so it is present even if the database
            ' connection below fails or returns no rows.
            objMailAccount.MailServer = POP3_SRV
            objMailAccount.MailUser = POP3_USR
            objMailAccount.MailPassword = POP3_PWD
            objMailAccount.CategoryID = DEFAULT_CAT
            objMailAccount.GroupID = DEFAULT_GROUP
            objMailAccount.SupporterID = DEFAULT_SUPPORTER
            objMailAccount.ContactID = DEFAULT_CONTACT
            objMailAccount.LeaveMessages = POP3_LEAVE_MSG
            objMailAccount.MailDomain = MAILDOMAIN
            objMailAccount.SecureConnection = POP3_SECURE_CONNECTION
            objMailAccount.ResponseToSender = REPLAY_TO_SENDER_ACTIVE
            objMailAccount.CatForSender = CATFORSENDER
            objMailAccount.checkAutoReplys = CHECKAUTOREPLYS
            objMailAccount.UseIFrame = USEIFRAME
            objMailAccount.TicketEditOnly = M2T_TICKETEDITONLY
            objMailAccount.replyaddress = POP3_USR_EMAIL
            objMailAccount.replyname = POP3_USR_NAME
            objMailAccount.subjectfilter = M2T_SUBJECTFILTER
            objMailAccount.replymailtemplateid = M2T_REPLYMAILTEMPLATEID
            objMailAccount.TicketTypeID = TICKETTYPEID
            objMailAccount.MandantenID = MANDANTENID
            objMailAccount.ReplyTpl4TicketEditOnly = M2T_REPLYTPL4TICKETEDITONLY
            objMailAccount.ClientID = OAUTH_CLIENTID
            objMailAccount.TenantID = OAUTH_TENANTID
            objMailAccount.MaildomainKeepInbox = MAILDOMAIN_KEEPINBOX
            MAILACCOUNTS(0) = objMailAccount

            If CreateSQLConnection() Then

                ' The LEFT JOINs make CatID null when the category is missing or unpublished, and
                ' UserID null when the supporter is deleted. The fallbacks below read these joined
                ' columns, not the raw CategoryID and SupporterID.
                strSql = "SELECT DISTINCT MailAccountID, " _
                        & "MailServer, " _
                        & "MailUser, " _
                        & "MailPassword, " _
                        & "CategoryID, " _
                        & "GroupID, " _
                        & "SupporterID, " _
                        & "ContactID, " _
                        & "LeaveMessages, " _
                        & " C.id CatID, " _
                        & "hm_MailAccounts.GroupID GID, " _
                        & "U.user_id UserID, " _
                        & " maildomain," _
                        & " SecureConnection, " _
                        & " ResponseToSender ," _
                        & " CatForSender," _
                        & " checkAutoReplys," _
                        & " UseIFrame," _
                        & " TicketEditOnly," _
                        & " hm_MailAccounts.MaildomainKeepInbox, " _
                        & " subjectfilter," _
                        & " replyaddress," _
                        & " replyname," _
                        & " replymailtemplateid," _
                        & " TicketTypeID," _
                        & " hm_MailAccounts.MandantenID," _
                        & " hm_MailAccounts.ReplyTpl4TicketEditOnly," _
                        & " hm_MailAccounts.ClientID," _
                        & " hm_MailAccounts.TenantID," _
                        & " hm_MailAccounts.PWisEncrypted " _
                        & " FROM hm_MailAccounts " _
                        & " LEFT JOIN hm_Categories C ON C.id = hm_MailAccounts.CategoryID And C.published = 1 " _
                        & " LEFT JOIN hm_Users U ON U.user_id = hm_MailAccounts.SupporterID And (U.Deleted = 0 Or U.Deleted Is NULL)" _
                        & " "

                ' With WithInactiveAccounts the Active filter is left off, so inactive accounts
                ' are loaded as well. In that case the run is logged as a token-generation pass.
                If WithInactiveAccounts Then
                    WriteLog("INFO - <fillMaillAccountsArray>: Ermittle Accounts zum generieren der Tokens ")
                Else
                    strSql = strSql & " WHERE Active = 1"
                End If

                If DEBUG_MODE Then
                    WriteLog("DEBUG - <fillMaillAccountsArray>: SQL: " & strSql)
                End If

                ' sqlConn is the shared connection opened by CreateSQLConnection. The command only
                ' borrows it.
                sqlCmd = New OleDbCommand(strSql, sqlConn)

                sqlRdr = sqlCmd.ExecuteReader()
                If sqlRdr.HasRows Then

                    While (sqlRdr.Read)

                        ' A row is skipped only when both MailServer and MailUser are null. If
                        ' only one is null, ToString on DBNull stores an empty string for it.
                        If Not (IsDBNull(sqlRdr("MailServer")) And IsDBNull(sqlRdr("MailUser"))) Then

                            objMailAccount = New MailAccount()

                            objMailAccount.MailServer = sqlRdr("MailServer").ToString()
                            objMailAccount.MailUser = sqlRdr("MailUser").ToString()

                            ' A flag of 1 means the stored password has to be decrypted before
                            ' use. Any other value means the column is used as it is.
                            If sqlRdr("PWisEncrypted") = 1 Then
                                objMailAccount.MailPassword = TokenCacheHelper.EncDec4PHP.Decrypt(sqlRdr("MailPassword").ToString(), "<ENCRYPTION_KEY>")
                                If DEBUG_MODE Then
                                End If
                            Else
                                objMailAccount.MailPassword = sqlRdr("MailPassword").ToString()
                            End If

                            ' A null here means the category is missing or unpublished, so the
                            ' account falls back to 0 instead of the global DEFAULT_CAT used for
                            ' slot 0.
                            If Not IsDBNull(sqlRdr("CatID")) Then
                                objMailAccount.CategoryID = CInt(sqlRdr("CatID"))
                            Else
                                objMailAccount.CategoryID = 0
                            End If

                            If Not IsDBNull(sqlRdr("GID")) Then
                                objMailAccount.GroupID = sqlRdr("GID").ToString()
                            Else
                                objMailAccount.GroupID = 0
                            End If

                            ' A null UserID means the supporter row is missing or marked deleted,
                            ' and the account then gets 0.
                            If Not IsDBNull(sqlRdr("UserID")) Then
                                objMailAccount.SupporterID = CInt(sqlRdr("UserID"))
                            Else
                                objMailAccount.SupporterID = 0
                            End If

                            If Not IsDBNull(sqlRdr("ContactID")) Then
                                objMailAccount.ContactID = CInt(sqlRdr("ContactID"))
                            Else
                                objMailAccount.ContactID = 0
                            End If

                            If Not IsDBNull(sqlRdr("LeaveMessages")) Then
                                objMailAccount.LeaveMessages = CInt(sqlRdr("LeaveMessages"))
                            Else
                                objMailAccount.LeaveMessages = 0
                            End If

                            ' From here on, null database columns fall back to the same global
                            ' settings used for slot 0. Per-account values therefore override, and
                            ' the globals fill gaps.
                            If Not IsDBNull(sqlRdr("maildomain")) Then
                                objMailAccount.MailDomain = CStr(sqlRdr("maildomain"))
                            Else
                                objMailAccount.MailDomain = MAILDOMAIN
                            End If

                            If Not IsDBNull(sqlRdr("SecureConnection")) Then
                                objMailAccount.SecureConnection = CStr(sqlRdr("SecureConnection"))
                            Else
                                objMailAccount.SecureConnection = POP3_SECURE_CONNECTION
                            End If

                            If Not IsDBNull(sqlRdr("ResponseToSender")) Then
                                objMailAccount.ResponseToSender = CStr(sqlRdr("ResponseToSender"))
                            Else
                                objMailAccount.ResponseToSender = REPLAY_TO_SENDER_ACTIVE
                            End If

                            If Not IsDBNull(sqlRdr("CatForSender")) Then
                                ' Any nonzero integer counts as True. For example, 2 gives True
                                ' and 0 gives False.
                                objMailAccount.CatForSender = CInt(sqlRdr("CatForSender")) <> 0
                            Else
                                objMailAccount.CatForSender = CATFORSENDER
                            End If

                            If Not IsDBNull(sqlRdr("checkAutoReplys")) Then
                                objMailAccount.checkAutoReplys = CInt(sqlRdr("checkAutoReplys")) <> 0
                            Else
                                objMailAccount.checkAutoReplys = CHECKAUTOREPLYS
                            End If

                            If Not IsDBNull(sqlRdr("UseIFrame")) Then
                                objMailAccount.UseIFrame = CInt(sqlRdr("UseIFrame"))
                            Else
                                objMailAccount.UseIFrame = USEIFRAME
                            End If

                            If Not IsDBNull(sqlRdr("TicketEditOnly")) Then
                                objMailAccount.TicketEditOnly = CInt(sqlRdr("TicketEditOnly"))
                            Else
                                objMailAccount.TicketEditOnly = M2T_TICKETEDITONLY
                            End If

                            ' There is no Else branch, so a null subjectfilter leaves whatever
                            ' value a new MailAccount already holds.
                            If Not IsDBNull(sqlRdr("subjectfilter")) Then
                                objMailAccount.subjectfilter = CBool(sqlRdr("subjectfilter"))
                            End If

                            ' Null or empty strings are both ignored, and the property keeps its
                            ' value from the new MailAccount.
                            If Not IsDBNull(sqlRdr("replyaddress")) Then
                                If Not CStr(sqlRdr("replyaddress")) = "" Then
                                    objMailAccount.replyaddress = CStr(sqlRdr("replyaddress"))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("replyname")) Then
                                If Not CStr(sqlRdr("replyname")) = "" Then
                                    objMailAccount.replyname = CStr(sqlRdr("replyname"))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("replymailtemplateid")) Then
                                If Not CStr(sqlRdr("replymailtemplateid")) = "" Then
                                    ' The value is read as a string and then converted. A
                                    ' non-numeric text throws, the Catch ends the whole load, and
                                    ' MAILACCOUNTS keeps only the accounts stored so far.
                                    objMailAccount.replymailtemplateid = CInt(CStr(sqlRdr("replymailtemplateid")))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("TicketTypeID")) Then
                                If Not CStr(sqlRdr("TicketTypeID")) = "" Then
                                    objMailAccount.TicketTypeID = CInt(CStr(sqlRdr("TicketTypeID")))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("MandantenID")) Then
                                If Not CStr(sqlRdr("MandantenID")) = "" Then
                                    objMailAccount.MandantenID = CInt(CStr(sqlRdr("MandantenID")))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("ReplyTpl4TicketEditOnly")) Then
                                If Not CStr(sqlRdr("ReplyTpl4TicketEditOnly")) = "" Then
                                    objMailAccount.ReplyTpl4TicketEditOnly = CInt(CStr(sqlRdr("ReplyTpl4TicketEditOnly")))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("ClientID")) Then
                                If Not CStr(sqlRdr("ClientID")) = "" Then
                                    objMailAccount.ClientID = CStr(sqlRdr("ClientID"))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("TenantID")) Then
                                If Not CStr(sqlRdr("TenantID")) = "" Then
                                    objMailAccount.TenantID = CStr(sqlRdr("TenantID"))
                                End If
                            End If

                            If Not IsDBNull(sqlRdr("MaildomainKeepInbox")) Then
                                ' Convert.ToBoolean turns a numeric 0 into False and any other
                                ' number into True.
                                objMailAccount.MaildomainKeepInbox = Convert.ToBoolean(sqlRdr("MaildomainKeepInbox"))
                            Else
                                objMailAccount.MaildomainKeepInbox = False
                            End If

                            ' Trace for two accepted rows: the first row raises UBound from 1 to 2
                            ' and is stored at 1, and the second row raises it to 3 and is stored
                            ' at 2. Index 3 stays Nothing.
                            ReDim Preserve MAILACCOUNTS(UBound(MAILACCOUNTS) + 1)

                            MAILACCOUNTS(iActualCount) = objMailAccount

                            If DEBUG_MODE Then
                                WriteLog("DEBUG - <fillMaillAccountsArray>: " & (iActualCount + 1).ToString() & "ter Mailaccount: [" & objMailAccount.MailServer & " (" & objMailAccount.MailUser & ")]")
                            End If

                            iActualCount += 1

                        End If

                    End While

                End If

                ' The reader is closed before the command is disposed and before the connection is
                ' closed further down.
                sqlRdr.Close()

                sqlCmd.Dispose()

            End If

            ' Runs whether or not CreateSQLConnection succeeded, so the shared connection is
            ' released after each load.
            CloseSQLConnection()

        Catch ex As Exception

            WriteLog("Fehler in <fillMaillAccountsArray>: " & ex.Message)
            ' On any error the command and the connection are released. MAILACCOUNTS keeps
            ' whatever had been filled before the exception.
            sqlCmd.Dispose()
            CloseSQLConnection()

        End Try

        ' The result is True even after a caught error, so callers cannot use it to detect a
        ' failed load.
        Return True

    End Function

#End Region

#Region "Ermittlung weiterer Mail-Accounts"

    ' checkIfAdditionalMailAccountsUsing(<Emailadresse>, [<UseFullAcceress>])
    Public Function checkIfAdditionalMailAccountsUsing(MailAddress As String, Optional UseFullAddress As Boolean = False) As Boolean

        Dim strSql As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlRdr As OleDbDataReader
        Dim blnIsAdditionalAccount As Boolean = False

        Try

            ' An empty address returns False without a query. A Nothing address throws here, and
            ' the Catch then leads to a False result.
            If MailAddress.ToString <> "" Then

                Dim arrMail() As String
                Dim arrMailFull() As String

                ' Both branches assign the same arrays, so UseFullAddress does not change the
                ' result. Element 0 of the split on "@" is the part before the first "@". The
                ' split on ChrW(0) keeps the whole address unless it contains a null character.
                ' For x@y the parameters become x and x@y.
                If UseFullAddress Then
                    arrMailFull = MailAddress.Split(ChrW(0))
                    arrMail = MailAddress.Split("@")
                Else
                    arrMailFull = MailAddress.Split(ChrW(0))
                    arrMail = MailAddress.Split("@")
                End If

                ' Matches accounts whose MailUser is either the local part alone or the full
                ' address.
                strSql = "SELECT COUNT(MailAccountID) cnt FROM hm_MailAccounts WHERE MailUser = ? OR MailUser = ?"

                ' The return value is not checked, and this function does not close the connection
                ' afterwards.
                CreateSQLConnection()

                If DEBUG_MODE Then
                    WriteLog(" DEBUG - <checkIfAdditionalMailAccountsUsing>: SQL:" & strSql, True)
                End If

                sqlCmd = New OleDbCommand(strSql, sqlConn)
                ' OleDb binds "?" placeholders by position, so the order of these two AddWithValue
                ' calls must follow the order of the placeholders. The names are ignored.
                sqlCmd.Parameters.AddWithValue("@MailUser", arrMail(0))
                sqlCmd.Parameters.AddWithValue("@MailUserFull", arrMailFull(0))

                ' COUNT always yields exactly one row, so SingleRow is enough and Read is not
                ' checked.
                sqlRdr = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

                sqlRdr.Read()

                If Not IsDBNull(sqlRdr("cnt")) And sqlRdr("cnt") > 0 Then
                    blnIsAdditionalAccount = True
                End If

                sqlRdr.Close()

                sqlCmd.Dispose()

            End If

        Catch ex As Exception

            WriteLog("Fehler in <checkIfAdditionalMailAccountsUsing>: " & ex.Message)
            sqlCmd.Dispose()

        End Try

        ' True only when the count was read and was greater than zero. It is False for an empty
        ' input or after any error.
        Return blnIsAdditionalAccount

    End Function

#End Region

#Region "Ermittlung Kategorie nach Absender"

    Public Function getCategory1IDFromSender(MailAddress As String) As Hashtable

        Dim strSql As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlRdr As OleDbDataReader
        Dim hashReturn As New Hashtable

        Try
            Dim intPosAt As Integer
            ' Without an "@", IndexOf gives -1 and Substring(0) returns the whole address, so the
            ' domain parameter equals the address itself.
            intPosAt = MailAddress.IndexOf("@")
            Dim strMailAddressDomain As String = MailAddress.Substring(intPosAt + 1)
            ' AddressOrSubject 1 rows match the exact sender address, and 3 rows match the
            ' sender's domain. For x@y the parameters are x@y and y.
            strSql = "SELECT CategoryID, GroupID, TicketTypeID, DesiredDate, SupporterID, TicketPrioID FROM hm_CategoryMailSender WHERE (AddressOrSubject = 1 AND MailAddress = ?) OR (AddressOrSubject = 3 AND MailAddress = ?) "

            CreateSQLConnection()

            If DEBUG_MODE Then
                WriteLog(" DEBUG - <getCategory1IDFromSender>: SQL:" & strSql, True)
            End If

            sqlCmd = New OleDbCommand(strSql, sqlConn)
            sqlCmd.Parameters.AddWithValue("@MailAddress", MailAddress)
            sqlCmd.Parameters.AddWithValue("@MailAddressDomain", strMailAddressDomain)

            ' Only the first returned row is used. The query has no ORDER BY, so when an address
            ' row and a domain row both match, which one wins is not fixed by this code.
            sqlRdr = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

            sqlRdr.Read()

            ' When nothing matches, the result is an empty Hashtable. Unlike the subject lookup,
            ' no zero defaults are added.
            If sqlRdr.HasRows Then
                If Not hashReturn.ContainsKey("CategoryID") Then
                    If Not IsDBNull(sqlRdr("CategoryID")) Then
                        ' Only positive IDs are added. A zero or null column leaves its key
                        ' absent, and callers must treat a missing key as having no value from the
                        ' sender.
                        If CInt(sqlRdr("CategoryID")) > 0 Then
                            hashReturn.Add("CategoryID", CInt(sqlRdr("CategoryID")))
                        End If
                    End If
                End If

                If Not hashReturn.ContainsKey("GroupID") Then
                    If Not IsDBNull(sqlRdr("GroupID")) Then
                        If CInt(sqlRdr("GroupID")) > 0 Then
                            hashReturn.Add("GroupID", CInt(sqlRdr("GroupID")))
                        End If
                    End If
                End If

                If Not hashReturn.ContainsKey("TicketTypeID") Then
                    If Not IsDBNull(sqlRdr("TicketTypeID")) Then
                        If CInt(sqlRdr("TicketTypeID")) > 0 Then
                            hashReturn.Add("TicketTypeID", CInt(sqlRdr("TicketTypeID")))
                        End If
                    End If
                End If

                If Not hashReturn.ContainsKey("SupporterID") Then
                    If Not IsDBNull(sqlRdr("SupporterID")) Then
                        If CInt(sqlRdr("SupporterID")) > 0 Then
                            hashReturn.Add("SupporterID", CInt(sqlRdr("SupporterID")))
                        End If
                    End If
                End If

                If Not hashReturn.ContainsKey("TicketPrioID") Then
                    If Not IsDBNull(sqlRdr("TicketPrioID")) Then
                        If CInt(sqlRdr("TicketPrioID")) > 0 Then
                            hashReturn.Add("TicketPrioID", CInt(sqlRdr("TicketPrioID")))
                        End If
                    End If
                End If

                If Not hashReturn.ContainsKey("DesiredDate") Then
                    If Not IsDBNull(sqlRdr("DesiredDate")) Then
                        ' DesiredDate is converted with CInt like the IDs, so the column must hold
                        ' an integer.
                        If CInt(sqlRdr("DesiredDate")) > 0 Then
                            hashReturn.Add("DesiredDate", CInt(sqlRdr("DesiredDate")))
                        End If
                    End If
                End If
            End If

            sqlRdr.Close()

            sqlCmd.Dispose()

        Catch ex As Exception

            WriteLog("Fehler in <getCategory1IDFromSender>: " & ex.Message)
            sqlCmd.Dispose()

        End Try

        ' On an error the keys added before the failure stay in the Hashtable that is returned.
        Return hashReturn

    End Function

#End Region

#Region "Ermittlung Kategorie nach Betreff"

    Public Function getCategory1IDFromSubject(MailSubject As String) As Hashtable

        Dim hashReturn As New Hashtable
        Dim strSubjectFilter As String = ""

        Try
            If DEBUG_MODE Then
                WriteLog(" DEBUG - ...Prüfe Betreff... ", True)
            End If

            ' an den HashReturn die Filter vom Betreff vergleichen; Wenn keiner passt aus der tabelle holen!
            Dim hashSubjectFilter As Hashtable = getSubjectFiltersForCategory()
            strSubjectFilter = ""

            ' Each key is a subject pattern and each value holds the routing values for it.
            ' Hashtable enumeration order is unspecified, so when several patterns match, which
            ' one is taken is not fixed.
            For Each entFilter As DictionaryEntry In hashSubjectFilter
                strSubjectFilter = entFilter.Key.ToString()
                If "" <> strSubjectFilter Then

                    If DEBUG_MODE Then
                        WriteLog(" DEBUG- <getCategory1IDFromSubject> prüfe nach Betrefffilter [" & strSubjectFilter & "] ([" & entFilter.Key & "])", True)
                    End If

                    ' The key is compiled as a regular expression, so characters such as "." or
                    ' "[" have regex meaning. An invalid pattern throws, the Catch ends the loop,
                    ' and the zero defaults below are skipped.
                    Dim MailSubjectFilter As New Regex(strSubjectFilter)

                    ' Regex.Split returns a single element when there is no match, so more than
                    ' one element means the pattern occurs at least once. For example, pattern
                    ' "Invoice" on subject "Re: Invoice 12" gives two parts.
                    If MailSubjectFilter.Split(MailSubject).Length > 1 Then
                        ' Übertragung der Werte aus der Hashtable in das Ausgabeobjekt
                        ' Wenn dieser Schlüssel gefunden wurde: bereits ermittelte Eigenschaften für die Kategorie / Gruppe ebenfalls in die HashReturn übertragen!
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG - ...String [" & entFilter.Key & "] im Betreff gefunden. ", True)
                        End If
                        ' The first matching filter's routing values become the result, and Exit
                        ' For stops further checks.
                        hashReturn = entFilter.Value

                        WriteLog("Kategoriezuordnung: Betreff enthält String: '" & entFilter.Key & "' => TicketTypeID = [" & entFilter.Value.Item("TicketTypeID") & "] SupporterID = [" & entFilter.Value.Item("SupporterID") & "] TicketPrioID = [" & entFilter.Value.Item("TicketPrioID") & "] DesireDate = [" & entFilter.Value.Item("DesireDate") & "] KategorieID = [" & entFilter.Value.Item("CategoryID") & "] ODER GroupID = [" & entFilter.Value.Item("GroupID") & "]. ", True)
                        Exit For
                    End If
                End If
            Next

            ' Without a match all six keys are present with value 0, so callers can read any of
            ' them without checking whether the key exists.
            If hashReturn.Count = 0 Then
                hashReturn.Add("CategoryID", 0)
                hashReturn.Add("GroupID", 0)
                hashReturn.Add("TicketTypeID", 0)
                hashReturn.Add("SupporterID", 0)
                hashReturn.Add("TicketPrioID", 0)
                hashReturn.Add("DesiredDate", 0)
            End If
        Catch ex As Exception
            WriteLog("Fehler in <getCategory1IDFromSubject>: " & ex.Message)
        End Try

        ' After a caught error the result can be empty or partly filled, depending on where the
        ' exception happened.
        Return hashReturn

    End Function

#End Region

#Region "Ermittlung Subject Filters"

    Public Function getSubjectFilters() As String()

        Dim strSql As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlRdr As OleDbDataReader
        ' Declares indexes 0 to 30, which is 31 slots. Unused slots stay Nothing, and callers must
        ' skip them.
        Dim arrSubjectFilters(30) As String
        Dim iActualCount As Integer = 0

        Try

            If DEBUG_MODE Then
                WriteLog("DEBUG - <getSubjectFilters>: Ermittle SubjectFilters zum prüfen")
            End If

            If CreateSQLConnection() Then

                strSql = "SELECT DISTINCT SubjectFilter FROM hm_SubjectFilters WHERE Active = 1"

                If DEBUG_MODE Then
                    WriteLog("DEBUG - <getSubjectFilters>: SQL: " & strSql)
                End If

                sqlCmd = New OleDbCommand(strSql, sqlConn)

                sqlRdr = sqlCmd.ExecuteReader()

                If sqlRdr.HasRows Then
                    While (sqlRdr.Read)
                        ' Null filters are skipped without using a slot, and the values that are
                        ' stored are trimmed of surrounding spaces.
                        If Not IsDBNull(sqlRdr("SubjectFilter")) Then
                            arrSubjectFilters(iActualCount) = Trim(sqlRdr("SubjectFilter").ToString())
                            ' A 32nd active filter would index past 30 and throw. The Catch then
                            ' returns the 31 filters already stored.
                            iActualCount += 1
                        End If
                    End While
                End If

                sqlRdr.Close()

                ' This function leaves the shared connection open after reading.
                sqlCmd.Dispose()

            End If

        Catch ex As Exception
            WriteLog("Fehler in <getSubjectFilters>: " & ex.Message)
            sqlCmd.Dispose()
        End Try

        ' The array is returned even after a caught error. It holds whatever was read before the
        ' failure, and the rest of the slots are Nothing.
        Return arrSubjectFilters

    End Function

#End Region

End Module
