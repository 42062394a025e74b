' Builds and opens the shared OleDb connection sqlConn from the DB_* settings, and provides the
' data access for tickets, ticket events, attachments, contacts and users. It can run arbitrary
' statements, read back the newest ticket, event and attachment IDs, map a sender address to a
' contact or user ID, check supporter rights and delete a failed ticket row. Every query method
' uses sqlConn, so CreateSQLConnection must have succeeded before any of them is called, and
' CloseSQLConnection ends the session. Each method catches and logs its own exceptions, so callers
' see failures only as False, 0 or default-contact results. The connection path and ExecuteSQLCMD
' share the keepMailsBecauseOfServerError flag, and the connection path also raises
' DB_ERRORCOUNTER, which mails the admin when it reaches 30.
Imports System.Data.OleDb

Partial Module sqlClientModule

    ''' <summary>
    ''' Funktion erzeugt eine Datenbankverbindung
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Date		   Comments
    ''' -----------------------------------------------------------
    ''' xx.07.11   Revisions
    ''' 01.07.16   SupportCenter 6.3 => Error, if Microsoft.ACE.OLEDB.12.0 is not installed on Cust Env
    ''' 05.07.16   Building DbConnection taken into function
    ''' </remarks>
    Public Function CreateSQLConnection() As Boolean

        Dim connectionString As String
        Dim rc As Boolean = False


        Try
            ' A new OleDbConnection replaces sqlConn on every call. The connection string is
            ' assigned only after one of the provider branches below has built it.
            sqlConn = New OleDbConnection ' mit aktuellen Logindaten muss Neuanmeldung erfolgen

            Select Case DB_TYPE
                Case "sqlsrv"
                    ' The password check applies only to sqlsrv. Returning here skips the error
                    ' counter and leaves keepMailsBecauseOfServerError unchanged.
                    If (DB_TYPE = "sqlsrv" And DB_PWD = "") Then
                        helpFunctions.WriteLog("INFO - CreateSQLConnection:Kein DBPasswort übergeben. Bitte Konfiguration prüfen. ABBRUCH", True)
                        Return False
                    End If
                    ' DB_USE_OLD_OLEDB chooses between two providers. One is MSOLEDBSQL19.1 with
                    ' data encryption switched on. The other is SQLOLEDB, whose string is the same
                    ' as in the mssql branch.
                    If DB_USE_OLD_OLEDB = False Then
                        connectionString = "Provider=MSOLEDBSQL19.1;Server=" & DB_HOST & ";Database=" & DB_NAME & ";UID=" & DB_USER & ";PWD=" & DB_PWD & ";Persist Security Info=True;Use Encryption for Data=True;"

                        If (DEBUG_MODE = True) Then
                            helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Verwende Microsoft OLE DB Driver for SQL Server (MSOLEDBSQL19.1, Version 19) ", True)
                        End If
                    Else
                        connectionString = "Provider=SQLOLEDB;" & _
                         "Data Source=" & DB_HOST & ";" & _
                         "Initial Catalog=" & DB_NAME & ";" & _
                         "User ID=" & DB_USER & ";" & _
                         "Password=" & DB_PWD & ";"
                    End If
                ' mssql always uses SQLOLEDB and, unlike sqlsrv, also accepts an empty password.
                Case "mssql"
                    connectionString = "Provider=SQLOLEDB;" & _
                    "Data Source=" & DB_HOST & ";" & _
                    "Initial Catalog=" & DB_NAME & ";" & _
                    "User ID=" & DB_USER & ";" & _
                    "Password=" & DB_PWD & ";"

                ' Oracle strings take one of three forms: a full TCP descriptor from DB_ADDRESS
                ' and DB_PORT with DB_SERVICENAME as the service; the same descriptor using
                ' DB_HOST as the service; or a plain Data Source name when DB_ADDRESS is empty.
                Case "oci8"
                    If DB_ADDRESS <> "" Then
                        If DB_SERVICENAME <> "" Then
                            If (DEBUG_MODE = True) Then
                                helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Mit DB_ADDRESS [" & DB_ADDRESS & "] und DB_SERVICENAME [" & DB_SERVICENAME & "] ", True)
                            End If
                            connectionString = "Provider=OraOLEDB.Oracle;" &
                             "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & DB_ADDRESS & ")(PORT=" & DB_PORT & ")))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=" & DB_SERVICENAME & ")));" &
                             "User Id=" & DB_USER & ";Password=" & DB_PWD & ";"
                        Else
                            If (DEBUG_MODE = True) Then
                                helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Mit DB_ADDRESS [" & DB_ADDRESS & "] ohne DB_SERVICENAME ", True)
                            End If
                            ' Without DB_SERVICENAME the host setting is used as SERVICE_NAME
                            ' inside the descriptor.
                            connectionString = "Provider=OraOLEDB.Oracle;" &
                             "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & DB_ADDRESS & ")(PORT=" & DB_PORT & ")))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=" & DB_HOST & ")));" &
                             "User Id=" & DB_USER & ";Password=" & DB_PWD & ";"

                        End If
                    Else
                        If (DEBUG_MODE = True) Then
                            helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Ohne DB_ADDRESS und ohne DB_SERVICENAME ", True)
                        End If
                        connectionString = "Provider=OraOLEDB.Oracle;" &
                        "User ID=" & DB_USER & ";" &
                        "Password=" & DB_PWD & ";"
                        ' With an empty DB_NAME, a DB_HOST like "dbhost/svc" is split after the
                        ' first slash and gives Data Source=svc. The derived value is written back
                        ' into the shared DB_NAME, so later calls take the Else branch. A slash at
                        ' position 0 does not count, so "/svc" is used whole.
                        If (DB_NAME = "") Then
                            If DB_HOST.IndexOf("/") > 0 Then
                                DB_NAME = DB_HOST.Substring(DB_HOST.IndexOf("/") + 1).Trim
                                If (DEBUG_MODE = True) Then
                                    helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Ohne DB_NAME : connString += Data Source=[" & DB_NAME & "] ", True)
                                End If
                                connectionString += "Data Source=" & DB_NAME & ";"
                            Else
                                If (DEBUG_MODE = True) Then
                                    helpFunctions.WriteLog(" DEBUG - CreateSQLConnection: Ohne DB_NAME : connString += Data Source=[" & DB_HOST & "] ", True)
                                End If
                                connectionString += "Data Source=" & DB_HOST & ";"
                            End If
                        Else
                            connectionString += "Data Source=" & DB_NAME & ";"
                        End If
                    End If
                ' For odbc, DB_NAME is used as the DSN, not as a database name.
                Case "odbc"
                    connectionString = "DSN=" & DB_NAME & ";" & _
                    "Uid=" & DB_USER & ";" & _
                    "Pwd=" & DB_PWD
                ' An unknown DB_TYPE counts as a connection failure. The shared counter is raised,
                ' and at 30 the admin is mailed and the counter reset. No exception is thrown,
                ' keepMailsBecauseOfServerError is not touched, and sqlConn stays unopened.
                Case Else
                    helpFunctions.WriteLog(" Fehler in <CreateSQLConnection>: [dbServer].[type] aus INI-Datei ist unbekannt! (" & DB_TYPE & ")")
                    DB_ERRORCOUNTER += 1
                    If DB_ERRORCOUNTER = 30 Then
                        SendEmail2AdminError(" Fehler in <CreateSQLConnection>: [dbServer].[type] aus INI-Datei ist unbekannt! (" & DB_TYPE & ")")
                        DB_ERRORCOUNTER = 0
                    End If
                    Return False
            End Select
            ' Open is the step that contacts the server. A missing provider, a wrong host or wrong
            ' credentials all surface here as an exception and end up in the Catch.
            sqlConn.ConnectionString = connectionString
            sqlConn.Open()

            rc = True

            ' A successful open clears the flag that failed opens and failed statements set to
            ' True.
            keepMailsBecauseOfServerError = False

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <CreateSQLConnection>: " & ex.Message)

            ' Open failures and unknown-type failures raise the same counter. For example, 29
            ' failures in total send nothing; the 30th sends one mail and restarts the count at 0.
            DB_ERRORCOUNTER += 1
            If DB_ERRORCOUNTER = 30 Then
                SendEmail2AdminError("Fehler in <CreateSQLConnection>: " & ex.Message)
                DB_ERRORCOUNTER = 0
            End If
            keepMailsBecauseOfServerError = True

        End Try
        ' The result is returned through the function name; the early Return False paths bypass
        ' this assignment.
        CreateSQLConnection = rc

    End Function

    ''' <summary>
    ''' Funktion schließt eine Datenbankverbindung
    ''' </summary>
    ''' <remarks>
    ''' Date		   Comments
    ''' -----------------------------------------------------------
    ''' xx.07.11     Revisions
    ''' 05.07.16     Handling when called twice 
    ''' </remarks>
    Public Sub CloseSQLConnection()
        Try
            ' ConnectionState converts to Boolean by being nonzero. Closed (0) skips Close, so a
            ' second call does nothing, while Open or any other state closes the connection. If
            ' sqlConn was never created, the resulting exception is only logged.
            If sqlConn.State Then sqlConn.Close()

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <CloseSQLConnection>: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Funktion zur Ausführung von SQL-Befehlen in der DB
    ''' </summary>
    ''' <param name="strSQL"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Date		 Comments
    ''' -----------------------------------------------------------
    ''' 27.02.05    Rootine überarbeitet
    ''' 01.07.16    SupportCenter 6.3 => User of DB_SCHEMA added to SQL-Statement
    ''' </remarks>
    Public Function ExecuteSQLCMD(ByVal strSQL As String) As Boolean

        Dim rc As Boolean = False
        Try
            ' The statement runs exactly as given on the shared connection, with no parameters
            ' bound, so values must already be inside the SQL text.
            Dim l_cmd As New OleDbCommand(strSQL, sqlConn)

            l_cmd.ExecuteNonQuery()

            rc = True

            l_cmd.Dispose()

            ' Success clears and failure sets the same flag that CreateSQLConnection maintains, so
            ' it reflects the most recent of these operations.
            keepMailsBecauseOfServerError = False

        Catch ex As Exception

            helpFunctions.WriteLog("Fehler in <ExecuteSQLCMD>: " & ex.Message)
            ' The whole statement is logged so that the failing SQL can be reproduced; the return
            ' value stays False.
            helpFunctions.WriteLog("SQL-CMD:[" & strSQL & "]")

            keepMailsBecauseOfServerError = True
        End Try

        ExecuteSQLCMD = rc

    End Function

    ''' <summary>
    ''' Funktion zur Ermittlung der zuletzt erzeugten Ticket-ID
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Date		Comments
    ''' -----------------------------------------------------------
    ''' 28.04.04    Revision
    ''' 05.07.16    convert if not system is null
    ''' </remarks>
    Public Function GetLastID(ByVal userID As String) As Integer

        Dim rc As Integer
        Dim strSQL As String

        ' The command is created up front so the Catch can dispose it even when the failure
        ' happens before the real command is built.
        Dim sqlCmd As New OleDbCommand
        Dim myReader As OleDbDataReader

        ' 0 stands both for no match and for any error, so callers cannot tell these apart.
        rc = 0

        Try
            ' Both variants return the highest ticket ID created by userID within the last 60
            ' seconds. Oracle subtracts dates in days, so the difference is multiplied by 86400. A
            ' ticket 0.0005 days old gives 43.2, rounded to 43, which passes the 60 limit. The
            ' other branch uses DATEDIFF in seconds against GETDATE().
            If DB_TYPE = "oci8" Then
                strSQL = "SELECT MAX(ID) as tck_id FROM hm_Ticket WHERE CreateUserID = " & userID & " AND to_char(round(((SYSDATE-hm_Ticket.CreateDate)*86400))) <= 60"
            Else
                strSQL = "SELECT MAX(ID) as tck_id FROM hm_Ticket WHERE CreateUserID = " & userID & " AND DATEDIFF(s,hm_Ticket.CreateDate, GETDATE()) <= 60"
            End If
            sqlCmd = New OleDbCommand(strSQL, sqlConn)

            ' MAX over no matching rows still returns one row holding NULL. Read therefore always
            ' finds a row, and the IsDBNull test is what detects that no ticket is recent enough.
            myReader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            myReader.Read()

            If Not IsDBNull(myReader("tck_id")) Then
                rc = CInt(myReader("tck_id"))
            End If

            myReader.Close()
            sqlCmd.Dispose()

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <GetLastID>: " & ex.Message)
            sqlCmd.Dispose()
        End Try
        GetLastID = rc

    End Function

    ''' <summary>
    ''' Funktion zur Ermittlung der zuletzt erzeugten EventID für das Ticket
    ''' </summary>
    ''' <param name="TicketID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Date		Comments
    ''' -----------------------------------------------------------
    ''' 22.01.04    Revision        
    ''' 05.07.16    convert if not system is null
    ''' </remarks>
    Public Function GetLastTicketEventID(ByVal TicketID As String) As Integer

        Dim rc As Integer
        Dim strSQL As String

        Dim sqlCmd As New OleDbCommand
        Dim myReader As OleDbDataReader

        rc = 0

        Try

            ' Both branches build the same statement: the highest event ID of the ticket, whatever
            ' its age or creator.
            If DB_TYPE = "oci8" Then
                strSQL = "SELECT MAX(ID) as EventID FROM hm_TicketEvent WHERE TicketID = " & TicketID
            Else
                strSQL = "SELECT MAX(ID) as EventID FROM hm_TicketEvent WHERE TicketID = " & TicketID
            End If
            sqlCmd = New OleDbCommand(strSQL, sqlConn)

            myReader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            myReader.Read()

            If Not IsDBNull(myReader("EventID")) Then
                rc = CInt(myReader("EventID"))
            End If

            myReader.Close()
            sqlCmd.Dispose()

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <GetLastTicketEventID>: " & ex.Message)
            sqlCmd.Dispose()
        End Try
        GetLastTicketEventID = rc

    End Function

    ''' <summary>
    ''' Ermittelt die zuletzt erzeugte Attach ID
    ''' </summary>
    ''' <param name="userID">[in] Int userID</param>
    ''' <returns>[out] Int ID</returns>
    ''' <remarks>
    ''' Date	   Comments
    ''' -----------------------------------------------------------
    ''' 28.05.12   Ermittlung der letzten AttachmentID funktionstüchtig gemacht
    ''' 05.07.16   convert if db value is null
    ''' </remarks>
    Public Function GetLastAttachID(ByVal userID As Integer) As Integer

        Dim rc As Integer
        Dim strSQL As String

        Dim sqlCmd As New OleDbCommand

        ' Debug output traces the input, the SQL, the value found and the final return, so a wrong
        ' attachment link can be followed in the log.
        If (DEBUG_MODE = True) Then
            helpFunctions.WriteLog(" DEBUG - <GetLastAttachID>: Aufruf der Funktion mit UserID [" & userID.ToString & "] ... ", True)
        End If

        Dim myReader As OleDbDataReader

        rc = 0

        Try

            ' On oci8 there is no user or time condition, so the highest AttachmentID in the whole
            ' table is returned. On other types the search is limited to userID's attachments from
            ' the last 60 seconds, as in GetLastID.
            If DB_TYPE = "oci8" Then
                strSQL = "SELECT MAX(AttachmentID) as att_id FROM hm_Attachment "
            Else
                strSQL = "SELECT MAX(AttachmentID) as att_id FROM hm_Attachment WHERE CreateUserID = " & userID.ToString & " AND DATEDIFF(s,hm_Attachment.CreateDate, GETDATE()) <= 60"
            End If
            If (DEBUG_MODE = True) Then
                helpFunctions.WriteLog(" DEBUG - <GetLastAttachID>: ... SQL zur Ermittlung der letzten ID: " & strSQL, True)
            End If
            sqlCmd = New OleDbCommand(strSQL, sqlConn)

            myReader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            myReader.Read()

            ' NULL means no attachment matched and leaves rc at 0.
            If Not IsDBNull(myReader("att_id")) Then
                rc = CInt(myReader("att_id"))
                If (DEBUG_MODE = True) Then
                    helpFunctions.WriteLog(" DEBUG - <GetLastAttachID>: ... als ID wurde ermittelt: [" & rc.ToString & "]  ", True)
                End If
            Else
                If (DEBUG_MODE = True) Then
                    helpFunctions.WriteLog(" DEBUG - <GetLastAttachID>: ... ID ist NULL  ", True)
                End If
            End If

            myReader.Close()
            sqlCmd.Dispose()

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <GetLastAttachID>: " & ex.Message)
            sqlCmd.Dispose()
        End Try
        If (DEBUG_MODE = True) Then
            helpFunctions.WriteLog(" DEBUG - <GetLastAttachID>: ... Return ID [" & rc.ToString & "]. FERTIG ", True)
        End If
        GetLastAttachID = rc

    End Function


    ''' <summary>
    ''' Funktion zur Erzeugung einer UCID
    ''' </summary>
    ''' <returns>UCID als String</returns>
    ''' <remarks>
    ''' Date    Comments
    ''' -----------------------------------------------------------
    ''' xx.05.11  Randomization of UniqueID ausgetauscht gegen 
    '''           zuverlässigere Methode
    ''' </remarks>
    Public Function GetUniqueID() As String

        Dim b() As Byte
        ' ReDim b(Length) creates indices 0 through 13, i.e. 14 random bytes. The loop reads only
        ' the first 13, so the result is always 13 characters unless an exception occurs.
        Dim Length As Byte = 13
        Dim i As Byte
        Dim Pos As Integer

        Dim rc As String = ""

        Try

            ReDim b(Length)
            Pos = 0

            ' Create the byte array and get its value
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(b)

            For i = 0 To Length - 1
                Pos = b(i)
                ' Each byte (0 to 255) is reduced modulo 16, the length of the alphabet. Because
                ' 256 is a multiple of 16, every character is equally likely. For example, byte
                ' 200 gives 200 Mod 16 = 8, which selects '2'.
                Pos = Pos Mod "abcdef0123456789".Length
                ' Do the string selecting thingy and
                ' join the resulting string to what we've
                '  already built.
                rc += "abcdef0123456789".Substring(Pos, 1)
            Next
        Catch ex As Exception
            ' After an exception the characters built so far are returned, possibly an empty
            ' string.
            helpFunctions.WriteLog("Fehler in <GetUniqueID>: " & ex.Message)
        End Try

        GetUniqueID = rc

    End Function

    ''' <summary>
    ''' Funktion zur Ermittlung der ID eines Contact Datensatzes
    ''' </summary>
    ''' <param name="ContEmail">Emailadresse der Anfrage</param>
    ''' <param name="ContName">Contact Name</param>
    ''' <returns>Contact-ID aus der DB</returns>
    ''' <remarks>
    ''' Date		Comments
    ''' -----------------------------------------------------------
    ''' 4.4.16      wenn kein unpublizierter Benutzer gefunden wurde, nochmal nach einem Default him         
    ''' 19.7.16     Suche auch in Schattenkontakten, die ihre Email ursprünglich irgendwo mal abgelegt hatten
    ''' 30.6.17     Schattenkontakte: Default-Kontaktname nehmen
    ''' </remarks>
    Public Function GetContactID(ByVal ContEmail As String, ByVal ContName As String) As Integer

        Dim rc As Integer
        Dim strSQL As String
        Dim sqlCmd As New OleDbCommand
        Dim myReader As OleDbDataReader

        rc = 0

        Try

            ' Test auf Emailadresse, wenn Null damit wird root (DEFAULT_CONTACT) angesprochen
            If ContEmail = "" Then
                helpFunctions.WriteLog(" INFO - Die Mail hat keine Absenderadresse. Es wird der Standardkontakt (ID: " & DEFAULT_CONTACT & ") genommen.")
                ' This function only ever sets contactNotFound to True and never clears it.
                contactNotFound = True
                Return DEFAULT_CONTACT
            End If

            ' 1.) suche nach einem Kontakt, wo auch der Name stimmt
            ' 2.) das Suchkriterium auf unpublizierte Kontakte einschränken
            If (ContName <> "") Then
                ' The first search compares the lowercased address with both the contact's own
                ' email and any extra addresses in hm_ContactMailAddress. Only rows with published
                ' = 1 count, and with a name given it must match exactly. MAX picks the highest
                ' contact_id if several match.
                strSQL = "SELECT MAX(contact_id) as contact_id FROM hm_Contacts LEFT JOIN " & _
                        " hm_ContactMailAddress addMail " & _
                        " ON addMail.ContactID = hm_Contacts.contact_id " & _
                        " WHERE (LOWER(email) = ? " & _
                        " OR LOWER(addMail.MailAddress) = ? ) " & _
                        " AND name=? AND published = 1"
            Else
                strSQL = "SELECT MAX(contact_id) as contact_id FROM hm_Contacts LEFT JOIN " & _
                        " hm_ContactMailAddress addMail " & _
                        " ON addMail.ContactID = hm_Contacts.contact_id " & _
                        " WHERE ( LOWER(email) = ? " & _
                        " OR LOWER(addMail.MailAddress) = ?) " & _
                        " AND published = 1"
            End If

            If (DEBUG_MODE = True) Then
                helpFunctions.WriteLog(" DEBUG - <GetContactID> SQL: [" & strSQL & "]", True)
            End If
            sqlCmd = New OleDbCommand(strSQL, sqlConn)
            ' OleDb binds ? placeholders by position, so both email values must be added before
            ' the name to line up with the WHERE clause. The email is lowercased to match LOWER()
            ' on the columns; the name is passed unchanged.
            sqlCmd.Parameters.AddWithValue("?", ContEmail.ToLower)
            sqlCmd.Parameters.AddWithValue("?", ContEmail.ToLower)
            If (ContName <> "") Then sqlCmd.Parameters.AddWithValue("?", ContName)

            Dim l_myReader As OleDbDataReader
            l_myReader = sqlCmd.ExecuteReader()
            l_myReader.Read()

            If Not IsDBNull(l_myReader("contact_id")) Then
                rc = CInt(l_myReader("contact_id"))
                l_myReader.Close()
                sqlCmd.Dispose()

                helpFunctions.WriteLog(" INFO - Für den Kontakt mit der Email-Adresse [" & ContEmail & "] und Namen [" & ContName & "] wurde folgende ID aus der DB ermittelt: [" & rc.ToString & "]")
            Else
                ' 3.) wenn in 1.) kein Ergebnis, dann führe 2.) durch! d.h. suche nach Schattenkontakt
                l_myReader.Close()
                sqlCmd.Dispose()
                ' This fallback drops the name condition and the extra-address join and matches
                ' only the primary email column.
                strSQL = "SELECT MAX(contact_id) as contact_id FROM hm_Contacts WHERE LOWER(email) = ? AND published = 1"
                sqlCmd = New OleDbCommand(strSQL, sqlConn)
                sqlCmd.Parameters.AddWithValue("?", ContEmail.ToLower)
                myReader = sqlCmd.ExecuteReader()
                myReader.Read()

                If Not IsDBNull(myReader("contact_id")) Then
                    rc = CInt(myReader("contact_id"))

                    myReader.Close()
                    sqlCmd.Dispose()

                    helpFunctions.WriteLog(" INFO - Für den Kontakt mit der Email-Adresse [" & ContEmail & "] wurde folgende ID aus der DB ermittelt: [" & rc.ToString & "]")
                Else
                    ' 4.) keiner gefunden? 
                    ' dies kann nur der Fall sein, wenn durch einen Benutzer eine Mail an jemand anderen geschrieben wurde

                    myReader.Close()
                    sqlCmd.Dispose()

                    ' When neither search matches, DEFAULT_CONTACT is returned and contactNotFound
                    ' records this.
                    contactNotFound = True
                    rc = DEFAULT_CONTACT
                    helpFunctions.WriteLog(" INFO - Es konnte keine Contact_ID in der DB zu Email-Adresse [" & ContEmail & "] und Name [" & ContName & "] ermittelt werden.")
                    helpFunctions.WriteLog(" INFO - Beim Erzeugen vom Ticket wird StandardkontaktID verwendet: [" & DEFAULT_CONTACT & "]")
                End If
                myReader.Close()
                sqlCmd.Dispose()
            End If

        Catch ex As Exception
            ' An exception before a match returns 0, not DEFAULT_CONTACT, and leaves
            ' contactNotFound unchanged.
            helpFunctions.WriteLog("Fehler in <GetContactID>: " & ex.Message)
            sqlCmd.Dispose()
        End Try

        GetContactID = rc

    End Function


    ''' <summary>
    ''' Funktion zur Ermittlung der ID eines Benutzer-Datensatzes
    ''' </summary>
    ''' <param name="ContEmail">Email-Adresse des Benutzers</param>
    ''' <param name="ContName">Name des Kontakten</param>
    ''' <returns>Int ID des Benutzers in der hm_Users Tabelle</returns>
    ''' <remarks>
    ''' Date   Comments
    ''' -----------------------------------------------------------
    ''' 06.05.04 Revision
    ''' 25.09.10 Spez. Kontakte werden nicht angezogen
    ''' 15.07.16 getUser from AD entfernt
    ''' </remarks>
    Public Function GetUserID(ByVal ContEmail As String, ByVal ContName As String) As Integer

        Dim sqlCmd As New OleDbCommand
        Dim myReader As OleDbDataReader
        Dim strSQL As String
        Dim rc As Integer

        rc = 0

        Try

            ' Test auf Emailaddresse, wenn Null damit wird root (DEFAULT_CONTACT) angesprochen
            If ContEmail = "" Then
                ' Without a sender address the user linked to DEFAULT_CONTACT in hm_Contacts is
                ' returned, or 0 if that contact has no user_id.
                sqlCmd = New OleDbCommand("SELECT MAX(user_id) as user_id FROM hm_Contacts WHERE contact_id = " & DEFAULT_CONTACT, sqlConn)
                myReader = sqlCmd.ExecuteReader()
                myReader.Read()
                If Not IsDBNull(myReader("user_id")) Then rc = CInt(myReader("user_id"))
                myReader.Close()
                sqlCmd.Dispose()
                Return rc
            End If

            If (ContName <> "") Then
                ' Only users that are not marked deleted (Deleted 0 or NULL) and not blocked
                ' qualify. With a name given, it must match exactly as well.
                strSQL = "SELECT MAX(user_id) as user_id FROM hm_Users WHERE LOWER(email) = ? AND name=? AND ( Deleted = 0 OR Deleted IS NULL ) AND block = 0"
            Else
                strSQL = "SELECT MAX(user_id) as user_id FROM hm_Users WHERE LOWER(email) = ? AND ( Deleted = 0 OR Deleted IS NULL ) AND block = 0"
            End If

            sqlCmd = New OleDbCommand(strSQL, sqlConn)
            sqlCmd.Parameters.AddWithValue("?", ContEmail.ToLower)
            If (ContName <> "") Then sqlCmd.Parameters.AddWithValue("?", ContName)

            myReader = sqlCmd.ExecuteReader()
            myReader.Read()

            If Not IsDBNull(myReader("user_id")) Then
                rc = CInt(myReader("user_id"))
                myReader.Close()
                sqlCmd.Dispose()
            Else
                myReader.Close()
                sqlCmd.Dispose()

                ' This second attempt matches on the address alone, so a user whose stored name
                ' differs from the given name is still found.
                strSQL = "SELECT MAX(user_id) as user_id FROM hm_Users WHERE LOWER(email) = ? AND ( Deleted = 0 OR Deleted IS NULL ) AND block = 0"
                sqlCmd = New OleDbCommand(strSQL, sqlConn)
                sqlCmd.Parameters.AddWithValue("?", ContEmail.ToLower)
                myReader = sqlCmd.ExecuteReader()
                myReader.Read()

                If Not IsDBNull(myReader("user_id")) Then
                    rc = CInt(myReader("user_id"))
                    myReader.Close()
                    sqlCmd.Dispose()
                Else
                    myReader.Close()
                    sqlCmd.Dispose()
                    ' As a last resort the user of DEFAULT_CONTACT is used, the same lookup as in
                    ' the empty-address case, and the function returns at once.
                    strSQL = "SELECT MAX(user_id) as user_id FROM hm_Contacts WHERE contact_id = " & DEFAULT_CONTACT
                    sqlCmd = New OleDbCommand(strSQL, sqlConn)
                    myReader = sqlCmd.ExecuteReader()
                    myReader.Read()

                    If Not IsDBNull(myReader("user_id")) Then
                        rc = CInt(myReader("user_id"))
                    End If
                    helpFunctions.WriteLog(" INFO - Es konnte kein Benutzer in der Tabelle hm_Users zu der Email-Adresse [" & ContEmail & "] und zum Namen [" & ContName & "] ermittelt werden.")
                    helpFunctions.WriteLog(" INFO - ES wird der dem Standardkontakt zugeordnete Benutzer (ID: " & CStr(rc) & " ) genommen.")
                    myReader.Close()
                    sqlCmd.Dispose()
                    Return rc
                End If
            End If

        Catch ex As Exception
            ' An exception before a match returns 0, not the default contact's user.
            helpFunctions.WriteLog("Fehler in <GetUserID>: " & ex.Message)
            sqlCmd.Dispose()
        End Try

        GetUserID = rc

    End Function

    ''' <summary>
    ''' Funktion zur Ermittlung, ob der aktuelle Benutzer ein Supporter ist
    ''' </summary>
    ''' <param name="UserID">[in] BenuterID</param>
    ''' <returns>[out] Boolean ob Supporter oder nicht</returns>
    ''' <remarks>
    ''' Datum       Kommentar
    ''' ----------------------------------------------------------------------------
    ''' xx.09.2012  Demnach der DEFAULT_CONTACT einem Supporter zugeordnet ist
    '''             erfolgt die Hinzufügung von Supportern über eine Supporter-
    '''             Gruppe
    ''' ----------------------------------------------------------------------------
    ''' </remarks>
    Public Function isSupporter(ByVal UserID As String) As Boolean

        Dim sqlCmd As New OleDbCommand
        Dim myReader As OleDbDataReader
        Dim strSQL As String

        ' The function-name variable holds the result; it starts False, and only one path below
        ' sets it to True.
        isSupporter = False

        Try


            ' Test auf Support-Eigenschaft. DEFAULT_CONTACT (i.A. 2) muss user_id haben und muss Supporter sein
            strSQL = "SELECT MAX(user_id) as user_id FROM hm_Contacts WHERE contact_id = " & DEFAULT_CONTACT
            sqlCmd = New OleDbCommand(strSQL, sqlConn)
            myReader = sqlCmd.ExecuteReader()

            myReader.Read()
            ' If UserID is the user linked to DEFAULT_CONTACT, the code only logs and the result
            ' stays False. If that contact has no user_id, the group check is skipped and False is
            ' returned.
            If Not IsDBNull(myReader("user_id")) Then
                If myReader("user_id") = UserID Then
                    helpFunctions.WriteLog(" INFO - Der ermittelte Benutzer ist der mit dem Standardkontakt verknüpfte Benutzer.")
                Else
                    ' This query looks for UserID among users that are neither deleted nor blocked
                    ' and belong to a group holding right_id 26. UserID is placed directly into
                    ' the SQL text, so it has to be a numeric string.
                    strSQL = "SELECT UX.user_id FROM hm_Users UX " & _
                             "INNER JOIN  hm_UserGroups UG ON UX.user_id = UG.user_id " & _
                             "INNER JOIN hm_GroupRights GR ON UG.group_id = GR.group_id " & _
                             "WHERE UX.Deleted <> 1 AND UX.block <> 1 AND " & _
                             " GR.right_id = 26  AND UX.user_id = " & UserID

                    sqlCmd = New OleDbCommand(strSQL, sqlConn)
                    ' The first reader is closed before the second command runs on the same
                    ' connection.
                    myReader.Close()
                    myReader = sqlCmd.ExecuteReader()
                    ' If no row matches, Read returns False and reading the column throws. The
                    ' Catch logs that, and the result stays False.
                    myReader.Read()

                    If Not IsDBNull(myReader("user_id")) Then
                        If myReader("user_id") = UserID Then
                            helpFunctions.WriteLog(" INFO - Der ermittelte Benutzer mit der ID [" & UserID & "] ist ein Supporter.")
                            isSupporter = True
                        End If
                    End If

                End If
            End If
            myReader.Close()
            sqlCmd.Dispose()

        Catch ex As Exception
            helpFunctions.WriteLog("Fehler in <isSupporter>: " & ex.Message)
            ' myReader may still be Nothing if the first ExecuteReader failed, hence the check
            ' before closing it.
            If myReader IsNot Nothing Then myReader.Close()
            sqlCmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Löscht einen angelegten Ticketdatensatz wegen Fehler im Ticketprozess
    ''' </summary>
    ''' <param name="tckID">[in] ID des Ticketdatensatzes in der Tabelle hm_Ticket </param>
    ''' <returns>[out] Boolean ob erfolgreich oder nicht</returns>
    ''' <remarks>
    ''' Date		   Comments
    ''' -----------------------------------------------------------
    ''' xx.07.11     Revisions
    ''' </remarks>
    Public Function DeleteFailedTicket(ByVal tckID As Integer) As Boolean

        Dim rc As Boolean = False
        Dim strSQL As String = ""

        Try

            ' Only the hm_Ticket row with this ID is deleted. True means the statement ran, even
            ' if no row had that ID, because the affected-row count is not checked.
            strSQL = "DELETE FROM hm_Ticket WHERE ID = " & tckID.ToString

            Dim l_cmd As New OleDbCommand(strSQL, sqlConn)
            l_cmd.ExecuteNonQuery()
            rc = True

            l_cmd.Dispose()

        Catch ex As Exception
            ' Unlike ExecuteSQLCMD, a failure here leaves keepMailsBecauseOfServerError unchanged.
            helpFunctions.WriteLog("Fehler in <DeleteFailedTicket>: " & ex.Message)
            helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
        End Try
        DeleteFailedTicket = rc

    End Function

End Module
