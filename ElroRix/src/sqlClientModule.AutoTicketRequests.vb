' Starts server-side ticket and import jobs by posting the system account's RUID to the web
' application. It also provides database helpers for mail-account access tokens, priority names,
' ticket search and cache cleanup. The four request functions share one sequence: fetch the RUID
' with getServiceUserRUID, set TLS 1.2 and AcceptValidCertificates on ServicePointManager, POST to
' HTTPURL with a module/event query, then log the reply in DEBUG_MODE. Most database helpers call
' CreateSQLConnection and use the shared sqlConn. WriteAccessTokenInDB asks SpalteVorhanden which
' token column exists. Exceptions are logged instead of rethrown, so callers see only fallback
' results such as "", "0", "Medium", an empty list or False.
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Module sqlClientModule

	''' <summary>
	''' Access-Tokens werden mit diesem Key verschlüsselt.
	''' Muss mit Application.php::SERVICE_TOKEN_KEY übereinstimmen.
	''' </summary>
	Friend Const SERVICE_TOKEN_KEY As String = "SERVICE_TOKEN_KEY_PLACEHOLDER"


	''' <summary>
	''' Löst in Wartungstickets den Service hm_SystemAccount aus, der diese wieder
	''' autom. auf abgeschlossen setzt, falls diese die definierte Zeit überschritten haben, bzw. fällig sind
	''' </summary>
	Public Function autoTicketCloseActionRESTRequest() As Boolean
		' Any failure is logged here and not passed to the caller, whether from the RUID lookup,
		' the TLS handshake, the network, or a non-success HTTP status that makes GetResponse
		' throw a WebException.
		Try
			' An empty RUID means the hm_SystemAccount row was missing, its value was NULL, or the
			' query failed; in that case no request is sent.
			Dim serviceAccountRUID As String = getServiceUserRUID()
			If serviceAccountRUID <> "" Then
				' These ServicePointManager settings are process-wide, so they also apply to every
				' other HttpWebRequest the process makes afterwards. They are set before the
				' request is created so that this connection already uses them.
				ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCloseActionRESTRequest>: Request URL: " & HTTPURL & "index.php?module=ticketlist&event=closeTicketService&ruid=" & serviceAccountRUID)

				' The module and event query values choose the server action; here it is the
				' ticket-close service. The RUID is sent twice, in the query string and in the
				' POST body.
				Dim request As HttpWebRequest = WebRequest.Create(HTTPURL & "index.php?module=ticketlist&event=closeTicketService&ruid=" & serviceAccountRUID)
				request.Method = "POST"
				request.ContentType = "text/html; charset=UTF-8"
				request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
				request.Accept = "*/*"

				' When enabled, the request goes through the system proxy and authenticates with
				' the current Windows user's network credentials.
				If USEPROXYFORREQUESTS Then
					Dim wProxy As IWebProxy = WebRequest.GetSystemWebProxy
					request.Proxy = wProxy
					request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
				End If

				' Example: RUID "abc123" gives the body "ruid=abc123", which is 11 UTF-8 bytes, so
				' ContentLength is 11.
				Dim PostData As String = "ruid=" & serviceAccountRUID
				Dim byteArray As Byte() = Text.Encoding.UTF8.GetBytes(PostData)

				' ContentLength must be set before GetRequestStream, and the stream must be closed
				' before GetResponse; the request is sent only after the declared byte count has
				' been written.
				request.ContentLength = byteArray.Length
				Dim dataStream As IO.Stream = request.GetRequestStream()
				dataStream.Write(byteArray, 0, byteArray.Length)
				dataStream.Close()

				' The reply body is read in full but only logged, never parsed, so the only sign
				' of success is that no exception was raised.
				Dim response As HttpWebResponse = request.GetResponse()
				dataStream = response.GetResponseStream()
				Dim reader As New IO.StreamReader(dataStream)
				Dim responseFromServer As String = reader.ReadToEnd()
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCloseActionRESTRequest>: ServerResponse: " & responseFromServer)
				reader.Close()
				dataStream.Close()
				response.Close()
			Else
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCloseActionRESTRequest>: hm_ServiceAccount nicht gefunden")
			End If

		Catch ex As Exception
			' Only the exception message is logged; the stack trace and the server response are
			' lost.
			WriteLog("Fehler in <autoTicketCloseActionRESTRequest>: " & ex.Message)
		End Try
	End Function


	''' <summary>
	''' Überprüft, ob GlobalAdmin-Tickets in fälligen Tickets vorhanden sind, zu denen nun ein anderer User zugewiesen
	''' werden kann
	''' </summary>
	Public Function autoTicketCheckGATickets() As Boolean
		Try
			Dim serviceAccountRUID As String = getServiceUserRUID()
			If serviceAccountRUID <> "" Then
				ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCheckGATickets>: Request URL: " & HTTPURL & "index.php?module=ticket&event=checkCalls&ruid=" & serviceAccountRUID)

				' Same sequence as autoTicketCloseActionRESTRequest; only the module/event pair
				' differs (ticket/checkCalls).
				Dim request As HttpWebRequest = WebRequest.Create(HTTPURL & "index.php?module=ticket&event=checkCalls&ruid=" & serviceAccountRUID)
				request.Method = "POST"
				request.ContentType = "text/html; charset=UTF-8"
				request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
				request.Accept = "*/*"

				If USEPROXYFORREQUESTS Then
					Dim wProxy As IWebProxy = WebRequest.GetSystemWebProxy
					request.Proxy = wProxy
					request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
				End If

				Dim PostData As String = "ruid=" & serviceAccountRUID
				Dim byteArray As Byte() = Text.Encoding.UTF8.GetBytes(PostData)

				request.ContentLength = byteArray.Length
				Dim dataStream As IO.Stream = request.GetRequestStream()
				dataStream.Write(byteArray, 0, byteArray.Length)
				dataStream.Close()

				' HTTP error statuses throw here and are handled by the Catch below.
				Dim response As HttpWebResponse = request.GetResponse()
				dataStream = response.GetResponseStream()
				Dim reader As New IO.StreamReader(dataStream)
				Dim responseFromServer As String = reader.ReadToEnd()
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCheckGATickets>: ServerResponse: " & responseFromServer)
				reader.Close()
				dataStream.Close()
				response.Close()
			Else
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketCheckGATickets>: hm_ServiceAccount nicht gefunden")
			End If

		Catch ex As Exception
			WriteLog("Fehler in <autoTicketCheckGATickets>: " & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Überprüft, ob Ticketerinnerungen erinnert werden
	''' </summary>
	Public Function autoTicketReminderCheck() As Boolean
		Try
			Dim serviceAccountRUID As String = getServiceUserRUID()
			If serviceAccountRUID <> "" Then
				ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketReminderCheck>: Request URL: " & HTTPURL & "index.php?module=ticket&event=checkTicketReminder&ruid=" & serviceAccountRUID)

				' Same sequence again, with event checkTicketReminder in the ticket module.
				Dim request As HttpWebRequest = WebRequest.Create(HTTPURL & "index.php?module=ticket&event=checkTicketReminder&ruid=" & serviceAccountRUID)
				request.Method = "POST"
				request.ContentType = "text/html; charset=UTF-8"
				request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
				request.Accept = "*/*"

				If USEPROXYFORREQUESTS Then
					Dim wProxy As IWebProxy = WebRequest.GetSystemWebProxy
					request.Proxy = wProxy
					request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
				End If

				Dim PostData As String = "ruid=" & serviceAccountRUID
				Dim byteArray As Byte() = Text.Encoding.UTF8.GetBytes(PostData)

				request.ContentLength = byteArray.Length
				Dim dataStream As IO.Stream = request.GetRequestStream()
				dataStream.Write(byteArray, 0, byteArray.Length)
				dataStream.Close()

				Dim response As HttpWebResponse = request.GetResponse()
				dataStream = response.GetResponseStream()
				Dim reader As New IO.StreamReader(dataStream)
				Dim responseFromServer As String = reader.ReadToEnd()
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketReminderCheck>: ServerResponse: " & responseFromServer)
				reader.Close()
				dataStream.Close()
				response.Close()
			Else
				If DEBUG_MODE Then WriteLog("DEBUG - <autoTicketReminderCheck>: hm_ServiceAccount nicht gefunden")
			End If

		Catch ex As Exception
			WriteLog("Fehler in <autoTicketReminderCheck>: " & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Löst den automatischen Azure-Import über den hm_ServiceAccount aus
	''' </summary>
	Public Function autoAzureImport() As Boolean
		Try
			Dim serviceAccountRUID As String = getServiceUserRUID()
			If serviceAccountRUID <> "" Then
				ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
				If DEBUG_MODE Then WriteLog("DEBUG - <autoAzureImport>: Request URL: " & HTTPURL & "index.php?module=azure&event=auto_import&ruid=" & serviceAccountRUID)

				' Same sequence, here calling the auto_import event of the azure module.
				Dim request As HttpWebRequest = WebRequest.Create(HTTPURL & "index.php?module=azure&event=auto_import&ruid=" & serviceAccountRUID)
				request.Method = "POST"
				request.ContentType = "text/html; charset=UTF-8"
				request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
				request.Accept = "*/*"

				If USEPROXYFORREQUESTS Then
					Dim wProxy As IWebProxy = WebRequest.GetSystemWebProxy
					request.Proxy = wProxy
					request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
				End If

				Dim PostData As String = "ruid=" & serviceAccountRUID
				Dim byteArray As Byte() = Text.Encoding.UTF8.GetBytes(PostData)

				request.ContentLength = byteArray.Length
				Dim dataStream As IO.Stream = request.GetRequestStream()
				dataStream.Write(byteArray, 0, byteArray.Length)
				dataStream.Close()

				Dim response As HttpWebResponse = request.GetResponse()
				dataStream = response.GetResponseStream()
				Dim reader As New IO.StreamReader(dataStream)
				Dim responseFromServer As String = reader.ReadToEnd()
				If DEBUG_MODE Then WriteLog("DEBUG - <autoAzureImport>: ServerResponse: " & responseFromServer)
				reader.Close()
				dataStream.Close()
				response.Close()
			Else
				If DEBUG_MODE Then WriteLog("DEBUG - <autoAzureImport>: hm_ServiceAccount nicht gefunden")
			End If

		Catch ex As Exception
			WriteLog("Fehler in <autoAzureImport>: " & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Akzeptiert Zertifikate, welche die Standardprüfung des Systems (Kette, Gültigkeit, Hostname) bestehen.
	''' </summary>
	Public Function AcceptValidCertificates(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
		' Accepts a certificate only when the system found no chain, name or availability error.
		' Otherwise the handshake fails and GetResponse throws inside the caller's Try.
		Return sslPolicyErrors = SslPolicyErrors.None
	End Function

	''' <summary>
	''' Returns the RandomUserID2 value, aliased RUID, of the user named hm_SystemAccount. It
	''' returns "" when the value is NULL or any step throws.
	''' </summary>
	Public Function getServiceUserRUID() As String
		Dim sqlComm As New OleDb.OleDbCommand
		Dim sqlRead As OleDb.OleDbDataReader
		Dim sql_str As String
		Dim resultRUID As String = ""

		If DEBUG_MODE Then WriteLog(" INFO - <getServiceUserRUID> RUID des Service-Users wird ermittelt...", True)

		Try
			' SQL-Connection herstellen
			CreateSQLConnection()

			sql_str = "SELECT RandomUserID2 RUID FROM hm_Users WHERE username = 'hm_SystemAccount'"
			sqlComm = New OleDb.OleDbCommand(sql_str, sqlConn)
			sqlRead = sqlComm.ExecuteReader()
			' The result of Read is not checked. If no row matches, reading Item throws, and the
			' Catch turns that into "". If several rows match, only the first one is used.
			sqlRead.Read()
			If Not IsDBNull(sqlRead.Item("RUID")) Then
				resultRUID = sqlRead.Item("RUID")
				If DEBUG_MODE Then WriteLog("... RUID des Service-Users wurde ermittelt", True)
			Else
				If DEBUG_MODE Then WriteLog("... RUID des Service-Users konnte nicht ermittelt werden. SQL: " & sql_str, True)
			End If

			sqlRead.Close()
			sqlComm.Dispose()


		Catch ex As Exception
			WriteLog("Fehler in <getServiceUserRUID>: " & ex.Message)
			resultRUID = ""
		End Try

		Return resultRUID
	End Function

	''' <summary>
	''' Same lookup as getServiceUserRUID, but returns user_id converted to a string, with "0" as
	''' the fallback for a NULL value, a missing row or an error.
	''' </summary>
	Public Function getHMSystemAccountUserID() As String
		Dim sqlComm As New OleDb.OleDbCommand
		Dim sqlRead As OleDb.OleDbDataReader
		Dim sql_str As String
		Dim resultUserID As String = "0"

		Try
			' SQL-Connection herstellen
			CreateSQLConnection()

			sql_str = "select user_id from hm_Users where username = 'hm_SystemAccount' "
			sqlComm = New OleDb.OleDbCommand(sql_str, sqlConn)
			sqlRead = sqlComm.ExecuteReader()
			' With no matching row, Item throws on the next line and the result stays "0".
			sqlRead.Read()
			If Not IsDBNull(sqlRead.Item("user_id")) Then
				resultUserID = sqlRead.Item("user_id")
			End If

			sqlRead.Close()
			sqlComm.Dispose()
		Catch ex As Exception
			WriteLog("Fehler in <getHMSystemAccountUserID>: " & ex.Message)
			resultUserID = "0"
		End Try

		Return resultUserID
	End Function

	''' <summary>
	''' Returns the Descr text for a ticket priority ID. Example: 0 or -3 returns "Medium" without
	''' touching the database. A missing row throws and ends in "Medium"; a NULL Descr falls through
	''' to the last line and also gives "Medium".
	''' </summary>
	Public Function getPriorityByID(ticketPrioID As Int32) As String
		Dim sqlComm As New OleDb.OleDbCommand
		Dim sqlRead As OleDb.OleDbDataReader
		Dim sql_str As String

		Try
			If ticketPrioID < 1 Then
				WriteLog("NOTICE - <getPriorityByID>: Keine PrioID übergeben. Liefere Medium")
				Return "Medium"
			End If

			' SQL-Connection herstellen
			CreateSQLConnection()

			sql_str = "SELECT Descr FROM hm_TicketPrio WHERE TicketPrioID = " & ticketPrioID
			sqlComm = New OleDb.OleDbCommand(sql_str, sqlConn)
			' SingleRow tells the provider that only one row is needed, which matches the single
			' Read below.
			sqlRead = sqlComm.ExecuteReader(CommandBehavior.SingleRow)
			sqlRead.Read()
			If Not IsDBNull(sqlRead.Item("Descr")) Then
				' The Finally block still runs after this Return. The value has already been read,
				' so closing the reader does not affect it.
				Return sqlRead.Item("Descr")
			End If

		Catch ex As Exception
			WriteLog("Fehler in <getPriorityByID>: " & ex.Message)
			sqlComm.Dispose()
		Finally
			If sqlRead IsNot Nothing Then sqlRead.Close()
		End Try
		Return "Medium"
	End Function

	''' <summary>
	''' Schreibt den abgerufenen Access Token in die Datenbank. Der Access Token wird verschlüsselt abgelegt,
	''' sofern die Spalte encryptedAccessToken vorhanden ist (siehe SERVICE_TOKEN_KEY bzw. Application.php::SERVICE_TOKEN_KEY).
	''' </summary>
	''' <param name="userName">Emailadresse des Kontos (MailUser)</param>
	''' <param name="accessToken">Der (nicht verschlüsselte) Access Token, welcher verschlüsselt wird abgelegt</param>
	Public Function WriteAccessTokenInDB(userName As String, accessToken As String) As Boolean
		' Returns True once the UPDATE or INSERT has executed, and False on any exception. The
		' connection is opened only when it is missing or not open.
		Try
			If sqlConn Is Nothing OrElse sqlConn.State <> ConnectionState.Open Then
				CreateSQLConnection()
			End If

			' Liegt bereits die verschlüsselte Spalte (= DB-Update aufgespielt) vor?
			Dim mitEncryptedSpalte As Boolean = SpalteVorhanden("hm_MailAccounts", "encryptedAccessToken")

			' Token ggf. verschlüsseln; fehlt die Spalte, wird er im Klartext gespeichert
			Dim tokenDB As String = If(accessToken, "")
			' With the encrypted column, the token is encrypted with SERVICE_TOKEN_KEY. Otherwise
			' it is stored as given, and the warning is logged once per process because the
			' module-level flag _accessTokenKlartextGemeldet is set afterwards. A Nothing token
			' becomes "" first.
			If mitEncryptedSpalte Then
				tokenDB = TokenCacheHelper.EncDec4PHP.Encrypt(tokenDB, SERVICE_TOKEN_KEY)
			ElseIf Not _accessTokenKlartextGemeldet Then
				WriteLog("Hinweis <WriteAccessTokenInDB>: Spalte hm_MailAccounts.encryptedAccessToken fehlt, das Access-Token wird unverschlüsselt gespeichert. Bitte die Brivafen-Datenbank aktualisieren.")
				_accessTokenKlartextGemeldet = True
			End If

			' Statement direkt mit Parametern absetzen! Somit ist besser gegen SQL-Injections geschützt!
			' - zudem Null-sicher und es ist vermeiden, dass ein zu langes Statement zu einem Abbruch führt
			Dim tokenSpalte As String = If(mitEncryptedSpalte, "encryptedAccessToken", "accessToken")
			Using sqlcomm As New OleDbCommand()
				sqlcomm.Connection = sqlConn
				' The result of checkIfAdditionalMailAccountsUsing(userName, True) decides whether
				' the existing row for this MailUser is updated or a new row is inserted.
				If checkIfAdditionalMailAccountsUsing(userName, True) Then
					' Konto existiert bereits: aktualisieren
					sqlcomm.CommandText = "UPDATE hm_MailAccounts SET " & tokenSpalte & " = ?" & If(mitEncryptedSpalte, ", accessToken = NULL", "") & " WHERE MailUser = ?"
					' OleDb binds ? placeholders by position and ignores parameter names.
					' Parameters must therefore be added in statement order, token first and then
					' user.
					sqlcomm.Parameters.Add("@token", OleDbType.LongVarWChar).Value = tokenDB
					sqlcomm.Parameters.Add("@user", OleDbType.VarWChar, 255).Value = If(userName, "")
				Else
					' Noch kein hm_MailAccounts-Eintrag vorhanden: inaktiv neu anlegen und Token aufbewahren
					Dim sqlInsert As String = "INSERT INTO hm_MailAccounts (MailServer, MailPassword, MailUser, " & tokenSpalte & ", Active, clientid, tenantid) "
					' The new row is created with Active 0 and an empty password. Placeholder
					' order is user, token, client, tenant, and the four Add calls below follow
					' exactly that order.
					sqlInsert &= "VALUES ('smtp.office365.com', '', ?, ?, 0, ?, ?)"
					sqlcomm.CommandText = sqlInsert
					sqlcomm.Parameters.Add("@user", OleDbType.VarWChar, 255).Value = If(userName, "")
					sqlcomm.Parameters.Add("@token", OleDbType.LongVarWChar).Value = tokenDB
					' OAUTH_CLIENTID and OAUTH_TENANTID are stored as "" when they are Nothing, so
					' the parameters never carry a null value.
					sqlcomm.Parameters.Add("@client", OleDbType.VarWChar, 300).Value = If(OAUTH_CLIENTID, "")
					sqlcomm.Parameters.Add("@tenant", OleDbType.VarWChar, 300).Value = If(OAUTH_TENANTID, "")
				End If
				sqlcomm.ExecuteNonQuery()
			End Using

			Return True

		Catch ex As Exception
			WriteLog("Fehler in <WriteAccessTokenInDB>: " & ex.Message)
			Return False
		End Try

	End Function


	''' <summary>
	''' Ermittelt, ob eine Spalte in einer brivafen-Tabelle vorhanden ist.
	''' </summary>
	''' <param name="tabelle">Tabellenname (ohne dbo.)</param>
	''' <param name="spalte">Spaltenname</param>
	Friend Function SpalteVorhanden(tabelle As String, spalte As String) As Boolean

		' COL_LENGTH returns NULL when the table or column does not exist. Example:
		' ("hm_MailAccounts", "encryptedAccessToken") queries COL_LENGTH('dbo.hm_MailAccounts',
		' 'encryptedAccessToken'). This function does not open sqlConn itself, so the caller must
		' have opened it.
		Using sqlcomm As New OleDbCommand("SELECT COL_LENGTH(?, ?)", sqlConn)
			sqlcomm.Parameters.Add("@tabelle", OleDbType.VarWChar, 300).Value = "dbo." & tabelle
			sqlcomm.Parameters.Add("@spalte", OleDbType.VarWChar, 300).Value = spalte

			Dim spaltenLaenge As Object = sqlcomm.ExecuteScalar()

			' Both a .NET Nothing and a database NULL count as "column missing".
			Return Not (spaltenLaenge Is Nothing OrElse IsDBNull(spaltenLaenge))
		End Using

	End Function


	''' <summary>
	''' Returns the distinct IDs of tickets whose TicketDescr contains ThirdPartyKey anywhere as a
	''' substring. An empty key returns an empty list without running a query, and an error returns
	''' whatever IDs were collected before the error.
	''' </summary>
	Public Function getTicketIDsWithThirdPartyKey(ThirdPartyKey As String) As List(Of Integer)
		Dim resultList As New List(Of Integer)
		Dim sql_str As String
		Dim sqlComm As New OleDb.OleDbCommand
		Dim sqlRead As OleDb.OleDbDataReader

		If ThirdPartyKey <> "" Then
			Try
				CreateSQLConnection()
				' CHARINDEX returns the 1-based position of the key, or 0 if it is absent.
				' Example: key "ABC-1" in "Ref ABC-1 open" gives 5, so that row matches.
				sql_str = "SELECT ID FROM hm_Ticket WHERE CHARINDEX(?, TicketDescr) > 0"
				sqlComm = New OleDb.OleDbCommand(sql_str, sqlConn)
				sqlComm.Parameters.AddWithValue("@key", ThirdPartyKey)
				sqlRead = sqlComm.ExecuteReader

				If sqlRead.HasRows Then
					Do Until sqlRead.Read = False
						' NULL IDs are skipped, and the Contains check keeps each ID only once
						' even if the query returns it on several rows.
						If Not IsDBNull(sqlRead.Item("ID")) AndAlso Not resultList.Contains(sqlRead.Item("ID")) Then
							resultList.Add(sqlRead.Item("ID"))
						End If
					Loop
				End If

				sqlRead.Close()
				sqlComm.Dispose()

			Catch ex As Exception
				WriteLog("Fehler in <getTicketIDsWithThirdPartyKey>: " & ex.Message)
				sqlComm.Dispose()
			End Try
		End If
		Return resultList
	End Function

	Function RemoveOlderEntriesFromTicketListCache() As Boolean
		Dim sqlComm As New OleDb.OleDbCommand
		Dim sqlRead As OleDb.OleDbDataReader
		Dim sql_str As String

		Try
			' SQL-Connection herstellen
			CreateSQLConnection()

			' The current time in whole Unix seconds (UTC), compared with the Timestamp column,
			' which is assumed to use the same unit.
			Dim unixTimestamp As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()

			' 86400 seconds is 24 hours, so entries at least a day old are deleted. Example: now =
			' 1,700,086,400 deletes rows with Timestamp <= 1,700,000,000.
			sql_str = "DELETE FROM hm_TicketListCache WHERE Timestamp <= " & (unixTimestamp - 86400).ToString
			sqlComm = New OleDb.OleDbCommand(sql_str, sqlConn)
			' The DELETE runs through ExecuteReader, and the reader is closed at once because the
			' statement returns no rows.
			sqlRead = sqlComm.ExecuteReader()
			sqlRead.Close()
			sqlComm.Dispose()

		Catch ex As Exception
			WriteLog("Fehler in <RemoveOlderEntriesFromTicketListCache>: " & ex.Message)
			sqlComm.Dispose()
		End Try

		Return Nothing
	End Function


End Module
