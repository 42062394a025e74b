' Reads and updates ticket data through the shared OleDb connection sqlConn, and triggers
' server-side jobs of the web application at HTTPURL with HTTP POST requests. The database
' functions build SQL text by concatenation, run it either with an OleDbCommand on sqlConn or
' through ExecuteSQLCMD, and log errors through writeLog instead of throwing them.
' getTicketGroupNames and storePysicalPathToLocation call CreateSQLConnection first, while
' existTicketID, addThirdPartyIDinTicketTitle and isActivityTicket use sqlConn as it stands, so
' the caller must have it open. Every request function follows one pattern: get the service user's
' ruid, force TLS 1.2, optionally route through the system proxy, POST "ruid=..." to index.php
' with an action in the query string, and read the reply only for the debug log.
' CloseTicketRESTRequest sends its own request and then runs the other jobs in a fixed order, and
' setSenderAdressForMandant changes the module-wide sender globals SMTP_FROM and SMTP_FROM_NAME.
Imports System.Data.OleDb
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Net
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.ServiceProcess

Partial Module sqlClientModule


    ''' <summary>
    ''' Returns a comma-separated list of the names of the groups currently assigned to a ticket,
    ''' taking only hm_TicketGroup rows whose removeDate is 0. Example: rows "Netz" and "Server"
    ''' give "Netz, Server". It returns "" when there is no connection, no matching row, or an error
    ''' before the first name.
    ''' </summary>
    Public Function getTicketGroupNames(ByVal TicketID As Integer) As String

        ' sqlCmd is created at declaration so the Catch block can call Dispose on it even if the
        ' failure happens before the real command is built.
        Dim sqlCmd As New OleDbCommand,
            sqlString As String,
            reader As OleDbDataReader,
            names As String = ""

        Try

            ' When CreateSQLConnection returns False, nothing is queried and the empty string is
            ' returned.
            If CreateSQLConnection() Then

                ' TicketID is an Integer, so the concatenated condition always contains just a
                ' number.
                sqlString = "SELECT G.Name FROM hm_TicketGroup TG INNER JOIN hm_Groups G ON TG.GroupID = G.Group_ID  WHERE TG.removeDate = 0  AND TG.TicketID = " & TicketID


                If DEBUG_MODE Then
                    writeLog("DEBUG - <getTicketGroupNames>: SQL: " & sqlString)
                End If

                sqlCmd = New OleDbCommand(sqlString, sqlConn)
                reader = sqlCmd.ExecuteReader

                If reader.HasRows Then

                    While reader.Read
                        ' Rows with a NULL name are skipped, so no empty entries or doubled
                        ' separators appear in the list.
                        If Not IsDBNull(reader("Name")) Then
                            ' The separator goes only between names: the first non-null name
                            ' starts the string and each later one is appended after ", ".
                            If names <> "" Then

                                names = names + ", " + reader("Name")
                            Else
                                names = reader("Name")
                            End If
                        End If
                    End While
                End If

                reader.Close()
                sqlCmd.Dispose()

            End If

        Catch ex As Exception
            ' The error is logged and the names collected up to the failure are still returned.
            writeLog("Fehler in <getTicketGroupNames>: " & ex.Message)
            sqlCmd.Dispose()
        End Try

        Return names

    End Function


    ''' <summary>
    ''' Returns True when the ticket's ID exists in hm_Ticket, or when hm_MergedTicket lists it as
    ''' an old ID that was merged into another ticket. In the merged case it also replaces
    ''' newTicket.ticketID with the new ID. On an exception the error is logged and the value set so
    ''' far is returned, normally False.
    ''' </summary>
    Public Function existTicketID(ByVal newTicket As newTicketClass) As Boolean
        Dim sqlCmd As New OleDbCommand,
            sqlString As String,
            reader As OleDbDataReader,
            CurrentTicketID As Integer = newTicket.ticketID

        ' Default result, kept when neither table knows the ID.
        existTicketID = False
        Try

            ' COUNT always returns exactly one row, so the Read below always has a value to look
            ' at.
            sqlString = "SELECT COUNT(ID) as cntTicket FROM hm_Ticket WHERE ID = " & CurrentTicketID

            sqlCmd = New OleDbCommand(sqlString, sqlConn)
            reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

            reader.Read()

            If Not IsDBNull(reader("cntTicket")) Then
                ' The count is converted to Boolean: 0 gives False and any positive count, such as
                ' 1, gives True.
                existTicketID = reader("cntTicket")
            End If

            ' The merge table is checked only when the ID is not in hm_Ticket, and the first
            ' reader must be closed before a new command is run on the same connection.
            If Not existTicketID Then
                'Prüfen ob das Ticket in hm_MergedTicket bereits geführt wird
                reader.Close()
                ' If no merge row exists, Read returns False and reading the column raises an
                ' exception, which the Catch block logs before the function returns False.
                sqlString = "SELECT NewTicketID FROM hm_MergedTicket WHERE OldTicketID = " & CurrentTicketID
                sqlCmd = New OleDbCommand(sqlString, sqlConn)
                reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

                reader.Read()

                If Not IsDBNull(reader("NewTicketID")) Then
                    'neue ID auslesen, und 'TicketID' ersetzen,
                    'damit die Meldung im Betreff ketin doppeltes Ticket [Tickethinweis unterdrückt ]!
                    Dim newTicketID As Integer = reader("NewTicketID")
                    writeLog(" INFO - Das Ticket mit der ID (#" & CurrentTicketID & ") wurde mit einem anderen Ticket zusammengeführt. Die neue ID des Tickets ist (#" & newTicketID & ") .")
                    existTicketID = True
                    ' From here on the ticket object carries the ID of the ticket it was merged
                    ' into.
                    newTicket.ticketID = newTicketID
                End If

            End If


            ' One close for both paths, covering the first reader or the merge-table reader,
            ' whichever is open.
            reader.Close()
            sqlCmd.Dispose()

            Return existTicketID
        Catch ex As Exception
            writeLog("Fehler in <existTicketID>: " & ex.Message)
            ' The reader is checked for Nothing because the exception can occur before any
            ' ExecuteReader has assigned it.
            If reader IsNot Nothing Then reader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Appends ThirdPartyID, after one space, to the ticket's TicketDescr unless the text already
    ''' contains it. It returns the result of ExecuteSQLCMD when it appends, True when nothing is
    ''' appended, and False on an exception. A TicketID with no row also counts 0 and takes the
    ''' "already present" branch.
    ''' </summary>
    Public Function addThirdPartyIDinTicketTitle(ByVal TicketID As Integer, ByVal ThirdPartyID As String) As Boolean
        'Sucht einen Eindeutigen Bezeichner (RemedyID oder ARS) im Ticket-Titel
        'in der Ticket-Beschreibung
        'Falls dieser nicht in der Beschreibung auftaucht, wird diese dem Titel angefügt.
        Dim sqlCmd As New OleDbCommand,
            sqlString As String

        Try

            ' For the LIKE pattern, "[" becomes "[[]" so a bracket in the ID matches literally
            ' instead of opening a character class, and single quotes are doubled for the string
            ' literal. Example: ID "A[1]'" becomes "A[[]1]''".
            sqlString = "SELECT COUNT(ID) as cntTicket  FROM hm_Ticket WHERE TicketDescr NOT LIKE '%" & ThirdPartyID.Replace("[", "[[]").Replace("'", "''") & "%' AND ID = " & TicketID

            sqlCmd = New OleDbCommand(sqlString, sqlConn)
            Dim reader As OleDbDataReader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            reader.Read()

            ' The count is 1 only when the ticket exists and its description does not yet contain
            ' the ID.
            If (Not IsDBNull(reader("cntTicket")) And reader("cntTicket") > 0) Then
                ' Here the ID sits in a plain string literal, not a LIKE pattern, so only quotes
                ' are doubled. Example: "Drucker defekt" with ID "REQ123" becomes "Drucker defekt
                ' REQ123".
                sqlString = "UPDATE hm_Ticket SET TicketDescr = TicketDescr + ' " & ThirdPartyID.ToString.Replace("'", "''") & "' WHERE ID = " & TicketID
                addThirdPartyIDinTicketTitle = ExecuteSQLCMD(sqlString)
                writeLog("INFO - <addThirdPartyIDinTicketTitle>: Die Kennung " & ThirdPartyID.ToString & " wurde dem Titel des Tickets [" & TicketID.ToString & "] zugefügt")
            Else
                writeLog("INFO - <addThirdPartyIDinTicketTitle>: Die Kennung " & ThirdPartyID.ToString & " ist im Ticket [" & TicketID.ToString & "] betreits vorhanden")
                ' Finding the ID already present counts as success, so the caller sees True.
                addThirdPartyIDinTicketTitle = True
            End If

            reader.Close()
            sqlCmd.Dispose()

        Catch ex As Exception
            writeLog("Fehler in <addThirdPartyIDinTicketTitle>: " & ex.Message)
            Return False
        End Try

        ' Returns the value set in whichever branch ran above.
        Return addThirdPartyIDinTicketTitle

    End Function

    ''' <summary>
    ''' Returns True when at least one hm_WF_Activity row refers to the ticket, by converting the
    ''' count to Boolean: 3 gives True, 0 gives False. On an error it logs the message and the SQL
    ''' and returns False.
    ''' </summary>
    Public Function isActivityTicket(ByVal TicketID As Integer) As Boolean
        Dim sqlCmd As New OleDbCommand,
            sqlString As String = "",
            reader As OleDbDataReader

        Try

            sqlString = "SELECT count(ActivityID) " &
                          " as isActivity" &
                          " FROM hm_WF_Activity" &
                          " WHERE TicketID = " & TicketID

            sqlCmd = New OleDbCommand(sqlString, sqlConn)
            reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)

            reader.Read()

            If Not IsDBNull(reader("isActivity")) Then
                isActivityTicket = reader("isActivity")
            End If

            reader.Close()

            sqlCmd.Dispose()

        Catch ex As Exception
            writeLog("Fehler in <isActivityTicket>: " & ex.Message)
            ' The failing SQL is logged on every error, not only in debug mode, so the statement
            ' can be reproduced.
            writeLog("Fehler in <isActivityTicket>: SQL: " & sqlString)
            isActivityTicket = False
        End Try

    End Function



    ''' <summary>
    ''' Sets the sender used for outgoing mail from a tenant's configured "from" value. With a "Name
    ''' &lt;address&gt;" value both SMTP_FROM_NAME and SMTP_FROM are replaced, and with a bare value
    ''' only SMTP_FROM is replaced. An empty or null value leaves both globals unchanged. The
    ''' globals are shared, so the values stay in effect for all later mail until this is called
    ''' again.
    ''' </summary>
    Private Sub setSenderAdressForMandant(ByVal MandantenSendFromAdress As String)
        Try
            If Not String.IsNullOrEmpty(MandantenSendFromAdress) Then
                ' The greedy groups split at the last "<" and the last ">" that still allow a
                ' match. Example: "Service Desk <x>" gives group 1 "Service Desk " with its
                ' trailing space kept and group 2 "x". Text after ">" is ignored because the
                ' pattern is not anchored.
                Dim SearchPattern As String = "(.*)<(.*)>"
                Dim match As Match = Regex.Match(MandantenSendFromAdress, SearchPattern, RegexOptions.IgnoreCase)
                If (match.Success) Then
                    Dim MandantSendFromName As String = match.Groups(1).Value
                    SMTP_FROM_NAME = match.Groups(1).Value
                    SMTP_FROM = match.Groups(2).Value
                    If DEBUG_MODE Then
                        writeLog("DEBUG - <setSenderAdressForMandant>: Setze Absendername " & SMTP_FROM_NAME & " und Adresse " & SMTP_FROM & " durch Mandant.")
                    End If
                Else
                    ' Without angle brackets the whole value becomes the address, and
                    ' SMTP_FROM_NAME keeps whatever it held before.
                    SMTP_FROM = MandantenSendFromAdress
                    If DEBUG_MODE Then
                        writeLog("DEBUG - <setSenderAdressForMandant>: Setze Absenderadresse " & SMTP_FROM & " durch Mandant.")
                    End If
                End If
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <setSenderAdressForMandant>: Setze Absenderadresse nicht durch Mandant.")
                End If
            End If

        Catch ex As Exception
            writeLog("Fehler in <setSenderAdressForMandant>: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' When ASSETDESK is on and the ticket has a positive ID, marks all of the ticket's
    ''' hm_TicketLocation rows inactive and inserts one new active row built from the ticket's
    ''' contact room, floor, building, location and log-group IDs. The result is True when this step
    ''' is skipped. Otherwise it is the outcome of the last step that ran, so the insert's result
    ''' overwrites the update's.
    ''' </summary>
    Public Function storePysicalPathToLocation(ByVal Ticket As newTicketClass) As Boolean
        Dim sqlCmd As New OleDbCommand,
        sqlString As String
        ' The default of True makes a skipped step (feature off, or a ticket with no ID yet) count
        ' as success.
        storePysicalPathToLocation = True

        If ASSETDESK = True Then
            ' A ticketID of 0 or less means there is no ticket row yet to attach a location to.
            If Ticket.ticketID > 0 Then
                Try
                    storePysicalPathToLocation = CreateSQLConnection()

                    If storePysicalPathToLocation Then

                        'alle anderen löschen
                        sqlString = "UPDATE hm_TicketLocation SET Active = 0 WHERE TicketID = " & Ticket.ticketID
                        ' Deactivation must come before the insert. In the other order the new row
                        ' would be set to Active = 0 as well, and the ticket would have no active
                        ' location.
                        storePysicalPathToLocation = ExecuteSQLCMD(sqlString)

                        ' All values go in as unquoted numbers, so each Contact*ID must render as
                        ' a numeric literal. Example: ticket 42, room 7 gives "VALUES (42, 1, 7,
                        ' ...". The creation date comes from the database server's GETDATE() and
                        ' the creating user is fixed at 1.
                        sqlString = "INSERT INTO hm_TicketLocation " &
                                    "(TicketID, Active, RoomID, FloorID, BuildingID, LocationID, LocationLogGroupID, " &
                                    "Createdate, Createuserid) " &
                                    "VALUES (" & Ticket.ticketID & ", " & "1" & ", " & Ticket.ContactRoomID & ", " & Ticket.ContactFloorID & ", " & Ticket.ContactBuildingID & ", " & Ticket.ContactLocationID & ", " & Ticket.ContactLogGroupID & ", " & "GETDATE() , " & "1)"
                        storePysicalPathToLocation = ExecuteSQLCMD(sqlString)

                        If DEBUG_MODE Then
                            ' The logged SQL is the INSERT, written after it has already run.
                            writeLog("DEBUG - <storePysicalPathToLocation>: SQL Standortdaten eintragen für Ticket [" & Ticket.ticketID & "] : " & sqlString)
                        End If

                    End If

                Catch ex As Exception
                    writeLog("Fehler in <storePysicalPathToLocation>: " & ex.Message)
                    sqlCmd.Dispose()
                End Try
            End If
        End If
    End Function


    ''' <summary>
    ''' Asks the web application to run its wokeupOnHolds job by POSTing the service user's ruid,
    ''' sent both in the query string and in the body. The reply is read only to write it to the
    ''' debug log, and its content is not evaluated.
    ''' </summary>
    Public Function wokeupOnHoldsRESTRequest() As Boolean
        Try
            Dim ruid As String = getServiceUserRUID()
            ' An empty ruid means no service account was found, and then no request is sent at
            ' all.
            If ruid <> "" Then
                ' ServicePointManager is process-wide, so this TLS 1.2 setting also applies to
                ' every later connection the process opens.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <wokeupOnHoldsRESTRequest>: Request URL: " & _
                            HTTPURL & "index.php?wokeupOnHolds&ruid=" & ruid _
                            )
                End If

                ' Create a request for the URL. 
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?wokeupOnHolds&ruid=" & ruid), HttpWebRequest)
                ' A POST with a body needs ContentLength set before GetRequestStream is called,
                ' which happens below.
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.              
                request.ContentType = "text/html; charset=UTF-8"
                ' A fixed browser-style User-Agent is sent with every request from this module.
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                ' With USEPROXYFORREQUESTS on, the system proxy is used with the process account's
                ' default network credentials. Otherwise the request keeps the default proxy
                ' setting of WebRequest.
                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    ' The server reply shows up only in debug mode and is otherwise discarded.
                    writeLog("DEBUG - <wokeupOnHoldsRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                ' Closing the response releases the connection so a later request can reuse it.
                response.Close()
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <wokeupOnHoldsRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, including network and TLS errors and error
            ' HTTP statuses, which GetResponse raises as WebException. Callers such as
            ' CloseTicketRESTRequest therefore carry on.
            writeLog("Fehler in <wokeupOnHoldsRESTRequest>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Triggers the workflow module's StartScheduledWorkflows event with the same POST pattern as
    ''' the other request functions. In debug mode it first logs an INFO line saying that the call
    ''' is made.
    ''' </summary>
    Public Function startsheduledWorkflowsRESTRequest() As Boolean
        Try
            If DEBUG_MODE Then
                writeLog(" INFO - <...RESTRequest> StartScheduledWorkflows wird aufgerufen.",
                     True)
            End If

            Dim ruid As String = getServiceUserRUID()
            If ruid <> "" Then
                ' This is the same process-wide TLS 1.2 setting, repeated so the function also
                ' works when it is called on its own.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <startsheduledWorkflowsRESTRequest>: Request URL: " & _
                            HTTPURL & "index.php?module=workflow&event=StartScheduledWorkflows&ruid=" & ruid _
                            )
                End If

                ' Create a request for the URL.
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?module=workflow&event=StartScheduledWorkflows&ruid=" & ruid), HttpWebRequest)
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.              
                request.ContentType = "text/html; charset=UTF-8"
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    ' The workflow module's reply is logged only in debug mode.
                    writeLog("DEBUG - <startsheduledWorkflowsRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                response.Close()
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <startsheduledWorkflowsRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed so the calling job chain continues.
            writeLog("Fehler in <startsheduledWorkflowsRESTRequest>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Triggers the sendReminder4Activities action with the service user's ruid, following the same
    ''' request pattern.
    ''' </summary>
    Public Function sendReminder4ActivitiesRESTRequest() As Boolean
        Try
            Dim ruid As String = getServiceUserRUID()
            If ruid <> "" Then
                ' Applied again here because this function can run without any other request
                ' having set TLS 1.2 first.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <sendReminder4ActivitiesRESTRequest>: Request URL: " &
                            HTTPURL & "index.php?sendReminder4Activities&ruid=" & ruid
                            )
                End If

                ' Create a request for the URL. 
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?sendReminder4Activities&ruid=" & ruid), HttpWebRequest)
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.              
                request.ContentType = "text/html; charset=UTF-8"
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    writeLog("DEBUG - <sendReminder4ActivitiesRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                response.Close()
            Else
                If DEBUG_MODE Then
                    ' No ruid means nothing is sent, and only debug mode records why.
                    writeLog("DEBUG - <sendReminder4ActivitiesRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            writeLog("Fehler in <sendReminder4ActivitiesRESTRequest>: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Triggers the autoCloseTickets action. Its log lines use the tag autoCloseTicketsRESTRequest,
    ''' so search the log for that name.
    ''' </summary>
    Public Function autoCloseTicketRESTRequest() As Boolean
        Try
            Dim ruid As String = getServiceUserRUID()
            If ruid <> "" Then
                ' The process-wide TLS 1.2 setting is applied again before connecting.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoCloseTicketsRESTRequest>: Request URL: " &
                            HTTPURL & "index.php?autoCloseTickets&ruid=" & ruid
                            )
                End If

                ' Create a request for the URL. 
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?autoCloseTickets&ruid=" & ruid), HttpWebRequest)
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.              
                request.ContentType = "text/html; charset=UTF-8"
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoCloseTicketsRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                response.Close()
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoCloseTicketsRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            ' The error is logged under the autoCloseTicketsRESTRequest tag and not rethrown.
            writeLog("Fehler in <autoCloseTicketsRESTRequest>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends the deleteOlderTickets request and then runs the whole chain of follow-on maintenance
    ''' jobs. It therefore works as a single entry point for periodic housekeeping.
    ''' </summary>
    Public Function CloseTicketRESTRequest() As Boolean
        Try
            If DEBUG_MODE Then
                writeLog(" INFO - <...RESTRequest> deleteOlderTickets wird aufgerufen.",
                     True)
            End If

            ' If the service account is missing, this request is skipped, but the job chain after
            ' the Try block still runs.
            Dim ruid As String = getServiceUserRUID()
            If ruid <> "" Then
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <CloseTicketRESTRequest>: Request URL: " &
                            HTTPURL & "index.php?deleteOlderTickets&ruid=" & ruid
                            )
                End If

                ' Create a request for the URL. 
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?deleteOlderTickets&ruid=" & ruid), HttpWebRequest)
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.
                request.ContentType = "text/html; charset=UTF-8"
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    If DEBUG_MODE Then
                        ' Only this request function logs that the system proxy is being used.
                        writeLog("DEBUG - <CloseTicketRESTRequest>: Es wird die Default-Proxy-Einstellung für jeden Web-Request verwendet")
                    End If
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    writeLog("DEBUG - <CloseTicketRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                response.Close()
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <CloseTicketRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            writeLog("Fehler in <CloseTicketRESTRequest>: " & ex.Message)
        End Try
        ' The chain sits after the Try block, so it runs whether or not deleteOlderTickets
        ' succeeded. The jobs run one after another in this order. The request functions in this
        ' module log their own errors instead of throwing, so one failed job does not stop the
        ' ones after it.
        wokeupOnHoldsRESTRequest()
        sendReminder4ActivitiesRESTRequest()
        autoTicketDeleteActionRESTRequest()
        autoTicketCloseActionRESTRequest()
        startsheduledWorkflowsRESTRequest()
        autoTicketCheckGATickets()
        autoTicketReminderCheck()
        ' The import is added to the chain only when AUTOAZUREIMPORTACTIVE is set.
        If AUTOAZUREIMPORTACTIVE Then
            autoAzureImport()
        End If
    End Function

    ''' <summary>
    ''' Triggers the ticketlist module's deleteTicketService event with the same POST pattern. It is
    ''' the third job in the chain run by CloseTicketRESTRequest.
    ''' </summary>
    Public Function autoTicketDeleteActionRESTRequest() As Boolean
        Try
            Dim ruid As String = getServiceUserRUID()
            If ruid <> "" Then
                ' The process-wide TLS 1.2 setting is applied once more before this request
                ' connects.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoTicketDeleteActionRESTRequest>: Request URL: " &
                            HTTPURL & "index.php?module=ticketlist&event=deleteTicketService&ruid=" & ruid
                            )
                End If

                ' Create a request for the URL. 
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(HTTPURL & "index.php?module=ticketlist&event=deleteTicketService&ruid=" & ruid), HttpWebRequest)
                request.Method = "POST"

                ' Set the ContentType property of the WebRequest.              
                request.ContentType = "text/html; charset=UTF-8"
                request.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
                request.Accept = "*/*"

                If USEPROXYFORREQUESTS Then
                    'Proxyserver verwenden
                    Dim proxy As IWebProxy = WebRequest.GetSystemWebProxy()
                    request.Proxy = proxy
                    request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If

                'Get the parameters for the request
                Dim PostString As String = "ruid=" & ruid,
                    byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostString)

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byteArray.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byteArray, 0, byteArray.Length)
                ' Close the Stream object.
                dataStream.Close()
                ' Get the response.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' Get the stream containing content returned by the server.
                dataStream = response.GetResponseStream()
                ' Open the stream using a StreamReader for easy access.
                Dim reader As New StreamReader(dataStream)
                ' Read the content.
                Dim responseFromServer As String = reader.ReadToEnd()
                ' Display the content.
                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoTicketDeleteActionRESTRequest>: ServerResponse: " & responseFromServer)
                End If

                ' Clean up the streams.
                reader.Close()
                dataStream.Close()
                response.Close()
            Else
                If DEBUG_MODE Then
                    writeLog("DEBUG - <autoTicketDeleteActionRESTRequest>: hm_ServiceAccount nicht gefunden")
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, so the chain in CloseTicketRESTRequest goes on
            ' to the close-action job.
            writeLog("Fehler in <autoTicketDeleteActionRESTRequest>: " & ex.Message)
        End Try
    End Function


End Module
