' Sends notification mails for an existing ticket, records each mailing, and looks up user names,
' user languages and cost data over the shared OleDb connection sqlConn. sendEmailForExistTicket
' reads the ticket once and builds the subject and body once. It then tries recipient tiers in
' order: the assigned supporter; otherwise the group's members; otherwise users reached through
' the ticket's category tree; otherwise, for uncategorized tickets only, all holders of right_id
' 26. Each mailed address is passed to StoreSendingMailForEvent. fillCostCenter chains
' getcostGroupIDFromCat, a default-group lookup and getCurrentCostGroupValues, and date-dependent
' SQL switches between SYSDATE and GETDATE() on DB_TYPE.
Partial Module sqlClientModule

    ''' <summary>
    ''' Die Funktion versendet Emails
    ''' </summary>
    ''' <param name="ticketID">Ticket-ID, zu dem die Email versendet wird</param>
    ''' <returns>True oder False</returns>
    Public Function sendEmailForExistTicket(ByVal ticketID As Double, ByVal ticketDetails As newTicketClass) As Boolean

        ' Returns True whenever the run finishes without an exception, including when no ticket
        ' row exists or nobody is mailed. It returns False only when an exception reaches the
        ' Catch, and mails already sent by then stay sent.
        Dim sqlComm1, sqlComm2, sqlComm3, sqlComm4 As OleDb.OleDbCommand

        Dim sqlReader1, sqlReader2, sqlReader3, sqlReader4 As OleDb.OleDbDataReader

        Dim sql, mailBodyAllgemein, mailSubject As String

        ' Has rows 0 to 300, with column 0 for the address and column 1 for the name of each
        ' mailed recipient. counter1 is the next free row. The array is shared by all tiers and
        ' handed to checkDoubleEntry before each send. A 302nd recorded address would raise
        ' IndexOutOfRangeException, which the Catch turns into a False result.
        Dim toMailAddress(300, 1) As String

        Dim counter1, ticketEventID1 As Integer

        Dim categoryIDFound, GroupFound As Boolean

        Dim supportUserID, groupID, categoryID1, categoryID2 As Double

        Dim foundAtLeastOne As Boolean = False

        Dim ticketDescr As String = ""
        Dim email As String = ""
        Dim supportName As String = ""

        ' Reused by every tier for the sendEmail flag of the row being handled. A recipient is
        ' mailed only when the value equals exactly 1.
        Dim sendMail As Double

        supportName = ""

        Try

            'Erstelle Pflichtfelder und Text für Email 
            '********************************************
            counter1 = 0

            categoryIDFound = False

            GroupFound = False

            foundAtLeastOne = False

            ' Reallocated so that each call starts with an empty list of already-mailed addresses.
            toMailAddress = New String(300, 1) {}

            'Email-Adressen ermitteln
            '*************************
            sql = "SELECT hm_Ticket.ID, hm_Ticket.SupporterID, hm_Ticket.GroupID, " & _
                  "hm_Users.name, hm_Users.email, hm_Users.sendEmail, " & _
                  "hm_Ticket.CategoryID1, hm_Ticket.CategoryID2, hm_Ticket.TicketDescr FROM hm_Ticket " & _
                  "LEFT OUTER JOIN hm_Users ON hm_Ticket.SupporterID = hm_Users.user_id " & _
                  "WHERE hm_Ticket.ID = " & CStr(ticketID)

            ' The LEFT OUTER JOIN keeps the ticket row even when no user matches SupporterID. The
            ' Double ticketID is spliced in through CStr, so 1234 becomes "1234".
            sqlComm1 = New OleDb.OleDbCommand(sql, sqlConn)

            sqlReader1 = sqlComm1.ExecuteReader()

            If sqlReader1.HasRows Then

                ' If several rows come back, each Read overwrites the variables, so the last row's
                ' values win. foundAtLeastOne only records that some row existed.
                While sqlReader1.Read()

                    foundAtLeastOne = True

                    supportUserID = CheckNullNumber(sqlReader1.Item("SupporterID"))
                    groupID = CheckNullNumber(sqlReader1.Item("GroupID"))

                    categoryID1 = CheckNullNumber(sqlReader1.Item("CategoryID1"))
                    ' Both category IDs feed the category query and the categoryIDFound test.
                    categoryID2 = CheckNullNumber(sqlReader1.Item("CategoryID2"))

                    ticketDescr = CheckNullString(sqlReader1.Item("TicketDescr"))


                    supportName = CheckNullString(sqlReader1.Item("name"))
                    email = CheckNullString(sqlReader1.Item("email"))

                    sendMail = CheckNullNumber(sqlReader1.Item("sendEmail"))

                End While

            End If

            ' The reader is closed before any later command in this method executes on the same
            ' sqlConn.
            sqlReader1.Close()
            sqlComm1.Dispose()

            sqlComm1 = Nothing

            If (foundAtLeastOne) Then

                ' Every StoreSendingMailForEvent call below links its mailing record to this event
                ' id.
                ticketEventID1 = GetLastTicketEventID(CStr(ticketID))

                'Get Email-Bodies
                mailBodyAllgemein = mailClientModule.GenerateAllgemeinBody(ticketDetails)

                ' The subject comes from the first element returned for key "M2TEdit" and the
                ' ticket's MandantenID. If that element is empty, the default applies. For
                ' example, ticket 1234 with description "Drucker" gets "Ein Ticket wurde per Email
                ' bearbeitet(#1234): - Drucker".
                mailSubject = getReplyContent("M2TEdit", ticketDetails.MandantenID)(0)

                If ("" = mailSubject) Then
                    mailSubject = "Ein Ticket wurde per Email bearbeitet(#" & ticketID & "): - " & ticketDescr
                End If

                'falls irgendwelche Kategorie gesetzt ist, 
                'dann werden alle Supporter, die das Recht haben, Tickets zu kategorisieren,
                'benachrichtigt 

                If ((categoryID1 > 0) Or (categoryID2 > 0)) Then categoryIDFound = True

                'Email-Adresse für Supporter ermitteln
                '**************************************

                ' Supporter
                '----------
                If supportUserID > 0 Then

                    ' Reached only when SupporterID is above 0. In that case the group and
                    ' category tiers are never tried, so this branch mails at most the one
                    ' supporter.
                    If (sendMail = 1) Then

                        ' When check4MailLoop returns True, the supporter gets no mail and only
                        ' the two log lines are written.
                        If (check4MailLoop(email)) Then

                            Call WriteLog("INFO - <sendEmailForExistTicket>: To-Email-Adresse vom Supporter '" & supportName & "'<" & email & "> und die Email-Adreese vom POP3-User sind identisch!")
                            Call WriteLog("INFO - <sendEmailForExistTicket>: Um Mail-Loop zu vermeiden wird keine Email an diesen Supporter verschickt. Bitte ändern Sie die Email-Adresse vom Supporter!")

                        Else

                            Call WriteLog("Verschicke Email an Supporter: [" & email & "]...")

                            'wurde diese Adresse schon benachrichtigt? wenn nicht, dann  
                            'schreibe Adresse ins Mail-Array (um spätere Doppeleinträge zu anderen
                            'Benutzergruppen zu checken)
                            If Not checkDoubleEntry(email, supportName, toMailAddress, False) Then

                                ' The send happens first, then the mailing record, then the array
                                ' entry. This order means an address is marked as done only after
                                ' SendEmail has returned.
                                Call mailClientModule.SendEmail(email, supportName, mailSubject, mailBodyAllgemein, Nothing, Nothing)

                                'Store Mailing to DB
                                StoreSendingMailForEvent(ticketEventID1, email, supportName, "Supporter")

                                ' Filling the array here keeps counter1 and the duplicate list
                                ' consistent, even though no later tier runs in the supporter
                                ' branch.
                                toMailAddress(counter1, 0) = email
                                toMailAddress(counter1, 1) = supportName
                                counter1 = counter1 + 1

                            Else
                                Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an:[" & email & "] wurde schon verschickt!")
                            End If

                        End If

                    Else
                        Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an den Supporter:[" & email & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde.")
                    End If

                Else

                    ' Without a supporter, the group tier runs first. Its GroupFound result
                    ' decides whether the category tier runs at all.
                    Call WriteLog("(INFO,sendEmailForExistingTicket): Kein Supporter gefunden!")

                    ' Gruppe -----
                    '-------------

                    'ist der Filter1 gesetzt, dann lese die Benutzer aus, die dieser Gruppe angehören
                    'und das Recht <Tickets bearbeiten?> haben.

                    If (groupID > 0) Then

                        Call WriteLog("(INFO,sendEmailForExistingTicket): Für dieses Ticket wurde eine Gruppe gesetzt: GroupID=[" & groupID & "]")

                        ' DISTINCT over name, email and sendEmail returns each unblocked member of
                        ' the ticket's group once per distinct combination. The LEFT JOIN on
                        ' hm_GroupRights adds no WHERE condition, so only block = 0 and the group
                        ' id narrow the rows.
                        sql = "SELECT DISTINCT hm_Users.name, hm_Users.email, hm_Users.sendEmail FROM hm_UserGroups " & _
                              "INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id  " & _
                              "LEFT JOIN hm_GroupRights ON hm_GroupRights.group_id = hm_UserGroups.group_id AND hm_GroupRights.right_id = 222  " & _
                              "WHERE block = 0 AND hm_UserGroups.group_id = " & CStr(groupID) & " " & _
                              "ORDER BY name"

                        sqlComm2 = New OleDb.OleDbCommand(sql, sqlConn)

                        sqlReader2 = sqlComm2.ExecuteReader()

                        If sqlReader2.HasRows Then

                            While sqlReader2.Read()

                                ' Set for any member row that is read, even if no member is mailed
                                ' because sendEmail is not 1. Any such row makes the category tier
                                ' below be skipped.
                                GroupFound = True

                                ' Each member's own flag replaces the value left over from the
                                ' ticket query.
                                sendMail = CheckNullNumber(sqlReader2.Item("sendEmail"))

                                If (sendMail = 1) Then

                                    Call WriteLog("Verschicke Email an Supporter(über Gruppe): [" & CheckNullString(sqlReader2.Item("email")) & "]...")

                                    'wurde diese Adresse schon benachrichtigt? wenn nicht, dann  
                                    'schreibe Adresse ins Mail-Array (um spätere Doppeleinträge zu anderen
                                    'Benutzergruppen zu checken)
                                    If Not checkDoubleEntry(CheckNullString(sqlReader2.Item("email")), CheckNullString(sqlReader2.Item("name")), toMailAddress, False) Then

                                        Call mailClientModule.SendEmail(CheckNullString(sqlReader2.Item("email")), _
                                                               CheckNullString(sqlReader2.Item("name")), mailSubject, mailBodyAllgemein, Nothing, Nothing)

                                        'Store Mailing to DB
                                        StoreSendingMailForEvent(ticketEventID1, CheckNullString(sqlReader2.Item("email")), CheckNullString(sqlReader2.Item("name")), "Group")

                                        ' The array entry is made only after the send, so a member
                                        ' listed in several ways is mailed once within this call.
                                        toMailAddress(counter1, 0) = CheckNullString(sqlReader2.Item("email"))
                                        toMailAddress(counter1, 1) = CheckNullString(sqlReader2.Item("name"))
                                        counter1 = counter1 + 1

                                    Else
                                        Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an:[" & CheckNullString(sqlReader2.Item("email")) & "] wurde schon verschickt!")
                                    End If

                                Else
                                    Call WriteLog("(INFO,sendEmailForExistingTicket(über Gruppe)): Eine Email an den Supporter:[" & CheckNullString(sqlReader2.Item("email")) & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde.")
                                End If

                            End While

                        Else

                            Call WriteLog("(INFO,sendEmailForExistingTicket): Es konnte keine Supporter über Gruppe ermittelt werden!")
                            ' A group with no returned members counts as not found, which lets the
                            ' category tier run.
                            GroupFound = False

                        End If

                        ' Closed before the category query runs on the same connection.
                        sqlReader2.Close()
                        sqlComm2.Dispose()


                    Else

                        Call WriteLog("(INFO,sendEmailForExistingTicket): Für dieses Ticket wurde keine Gruppe gesetzt!")
                        GroupFound = False

                    End If

                    ' Kategorie-Berechtigung ----
                    '----------------------------

                    'ermittle alle Benutzer, die das Recht haben, Kategorie1 zu sehen
                    If (Not GroupFound) Then

                        ' Finds unblocked users with sendEmail = 1 in a group that holds right_id
                        ' 26. That group must be linked through hm_GroupCategory to any category
                        ' sharing root_id with category 1 or category 2, so the whole category
                        ' tree counts. Because sendEmail is already filtered in SQL, this loop has
                        ' no per-row flag check.
                        sql = "SELECT DISTINCT U.email, U.name" & " " &
                              "FROM hm_Categories CatA" & " " &
                              "INNER JOIN hm_Categories CatB ON CatA.root_id = CatB.root_id" & " " &
                              "INNER JOIN hm_GroupCategory GC ON GC.category_id = CatB.id" & " " &
                              "INNER JOIN hm_GroupRights GR ON GR.group_id = GC.group_id" & " " &
                              "INNER JOIN hm_UserGroups UG ON UG.group_id = GR.group_id" & " " &
                              "INNER JOIN hm_Users U ON U.user_id = UG.user_id" & " " &
                              "WHERE" & " " &
                              "(U.sendEmail = 1) AND (U.block = 0) AND (GR.right_id = 26) AND (CatA.id = " & CStr(categoryID1) & " OR" & " " &
                              "CatA.id = " & CStr(categoryID2) & ")"

                        sqlComm3 = New OleDb.OleDbCommand(sql, sqlConn)

                        sqlReader3 = sqlComm3.ExecuteReader()

                        If sqlReader3.HasRows Then

                            ' Each row is checked against the shared array before sending, because
                            ' one user can be reached through several categories or groups.
                            While sqlReader3.Read()

                                'richte Mailversand für die ermittelten Nutzer ein

                                'wurde diese Adresse schon benachrichtigt? wenn nicht, dann  
                                'schreibe Adresse ins Mail-Array (um spätere Doppeleinträge zu anderen
                                'Benutzergruppen zu checken)
                                If Not checkDoubleEntry(CheckNullString(sqlReader3.Item("email")), CheckNullString(sqlReader3.Item("name")), toMailAddress, False) Then

                                    Call WriteLog("Verschicke Email an Supporter(über Kategorie): [" & CheckNullString(sqlReader3.Item("email")) & "]...")

                                    Call mailClientModule.SendEmail(CheckNullString(sqlReader3.Item("email")), _
                                                                CheckNullString(sqlReader3.Item("name")), mailSubject, mailBodyAllgemein, Nothing, Nothing)

                                    'Store Mailing to DB
                                    StoreSendingMailForEvent(ticketEventID1, CheckNullString(sqlReader3.Item("email")), CheckNullString(sqlReader3.Item("name")), "Category")


                                    toMailAddress(counter1, 0) = CheckNullString(sqlReader3.Item("email"))
                                    toMailAddress(counter1, 1) = CheckNullString(sqlReader3.Item("name"))
                                    counter1 = counter1 + 1
                                Else
                                    Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an:[" & CheckNullString(sqlReader3.Item("email")) & "] wurde schon verschickt!")
                                End If


                            End While

                        Else

                            ' An empty category result leads to the broadcast below only for
                            ' uncategorized tickets.
                            Call WriteLog("(INFO,sendEmailForExistingTicket): Keine Benutzer über Kategorien gefunden!")

                            ' categoryIDFound is True when either category id is above 0. For
                            ' example, categoryID1 = 0 and categoryID2 = 5 gives True, which
                            ' suppresses the broadcast. Only when both ids are 0 or less are all
                            ' holders of right_id 26 mailed.
                            If (Not categoryIDFound) Then

                                'Benutzer ermitteln, die das Recht haben, Tickets zu bearbeiten
                                sql = "SELECT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.sendEmail FROM hm_Rights " & _
                                    "INNER JOIN hm_GroupRights INNER JOIN hm_UserGroups INNER JOIN hm_Users ON " & _
                                    "hm_UserGroups.user_id = hm_Users.user_id ON " & _
                                    "hm_GroupRights.group_id = hm_UserGroups.group_id ON hm_Rights.RightID = hm_GroupRights.right_id WHERE (hm_GroupRights.right_id = 26)"


                                ' reader3 must be closed before sqlComm4 executes on the same
                                ' connection. The second Close further down has no effect on an
                                ' already closed reader.
                                sqlReader3.Close()
                                ' The query has no DISTINCT, so a user holding right_id 26 through
                                ' two groups appears twice. The second row then meets an array
                                ' that already holds the first.
                                sqlComm4 = New OleDb.OleDbCommand(sql, sqlConn)

                                sqlReader4 = sqlComm4.ExecuteReader()

                                'richte Mailversand für die ermittelten Nutzer ein
                                If sqlReader4.HasRows Then

                                    Call WriteLog("Verschicke Email an alle Benutzer, die das Recht <Tickets bearbeiten> und die Einstellung <Erhält Email = Ja> haben ...")

                                    While sqlReader4.Read()

                                        ' This query does not filter sendEmail, so the flag is
                                        ' tested per row here.
                                        sendMail = CheckNullNumber(sqlReader4.Item("sendEmail"))

                                        If (sendMail = 1) Then

                                            Call WriteLog("Verschicke Email an: [" & CheckNullString(sqlReader4.Item("email")) & "]...")

                                            'wurde diese Adresse schon benachrichtigt? wenn nicht, dann  
                                            'schreibe Adresse ins Mail-Array (um spätere Doppeleinträge zu anderen
                                            'Benutzergruppen zu checken)
                                            If Not checkDoubleEntry(CheckNullString(sqlReader4.Item("email")), CheckNullString(sqlReader4.Item("name")), toMailAddress, False) Then

                                                Call mailClientModule.SendEmail(CheckNullString(sqlReader4.Item("email")), _
                                                                            CheckNullString(sqlReader4.Item("name")), mailSubject, mailBodyAllgemein, Nothing, Nothing)

                                                'Store Mailing to DB
                                                StoreSendingMailForEvent(ticketEventID1, CheckNullString(sqlReader4.Item("email")), CheckNullString(sqlReader4.Item("name")), "all")

                                                toMailAddress(counter1, 0) = CheckNullString(sqlReader4.Item("email"))
                                                toMailAddress(counter1, 1) = CheckNullString(sqlReader4.Item("name"))
                                                counter1 = counter1 + 1

                                            Else
                                                Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an:[" & CheckNullString(sqlReader4.Item("email")) & "] wurde schon verschickt!")
                                            End If

                                        Else
                                            Call WriteLog("(INFO,sendEmailForExistingTicket): Eine Email an den Supporter:[" & CheckNullString(sqlReader4.Item("email")) & "] wird nicht verschickt, da Email-Versand für ihn deaktiviert wurde.")
                                        End If


                                    End While

                                Else

                                    ' Nothing was mailed in any tier when this point is reached.
                                    Call WriteLog("(INFO,sendEmailForExistingTicket): Keine Benutzer, die das Recht <Tickets bearbeiten> haben, gefunden!")

                                End If

                                sqlReader4.Close()
                                sqlComm4.Dispose()

                            Else
                                Call WriteLog("(INFO,sendEmailForExistingTicket): Das Ticket ist kategorisiert. Keine Benachrichtigung von Supporter mit dem Recht <Tickets bearbeiten> wird durchgeführt!")
                            End If ' categoryIDFound

                        End If ' sqlReader3

                        ' Closes reader3 on both paths, including when the broadcast branch ran.
                        sqlReader3.Close()
                        sqlComm3.Dispose()

                    End If ' groupFound (categoryID1)

                End If ' SupporterID

            Else
                ' With no ticket row, nothing is sent and the call still reports success.
                Call WriteLog("(INFO,sendEmailForExistTicket): Email wird nicht verschickt, da kein Empfänger gefunden wurde!")
                sendEmailForExistTicket = True
            End If

            ' Reached by every path that raised no exception, so the result is True regardless of
            ' how many mails went out.
            sendEmailForExistTicket = True

        Catch e As Exception

            ' Readers never opened are still Nothing and are skipped. An open reader is closed so
            ' the shared connection can run further commands.
            WriteLog("Fehler in <sendEmailForExistTicket>: " & e.Message)
            If sqlReader1 IsNot Nothing Then sqlReader1.Close()
            If sqlReader2 IsNot Nothing Then sqlReader2.Close()
            If sqlReader3 IsNot Nothing Then sqlReader3.Close()
            If sqlReader4 IsNot Nothing Then sqlReader4.Close()

            sendEmailForExistTicket = False

        End Try

    End Function

    ''' <summary>
    ''' Writes one row to hm_MailToFromTicketEvent with the given Source and, for supporter-like
    ''' sources, a second row to hm_MailsSendTo. The result reflects the row count of the last
    ''' insert that executed.
    ''' </summary>
    Public Function StoreSendingMailForEvent(ByVal TicketEventID As Integer, ByVal eMailAddress As String, ByVal Name As String, ByVal Source As String) As Boolean
        Dim mySqlCommand As OleDb.OleDbCommand
        Dim mySqlInsert As String = ""
        Dim count As Integer

        Try
            'Check if Name is Nothing
            If (Name Is Nothing) Then Name = ""

            'Remove 'from Name and eMailAddress because of SQL
            Name = Name.Replace("'", "")
            ' Apostrophes are removed from the name and address before storing, although both are
            ' bound as parameters. For example, "O'Neil" is stored as "ONeil". A Nothing address
            ' throws here, which the Catch turns into a False result.
            eMailAddress = eMailAddress.Replace("'", "")

            ' OleDb binds "?" placeholders by position, so the AddWithValue calls must follow the
            ' column order. Service is always stored as 'M2T'.
            mySqlInsert = "INSERT INTO hm_MailToFromTicketEvent (TicketEventID, eMail, RealName, AddressSource, Service) " & _
            " VALUES (?, ?, ?, ?, 'M2T')"

            mySqlCommand = New OleDb.OleDbCommand(mySqlInsert, sqlConn)
            mySqlCommand.Parameters.AddWithValue("?", TicketEventID)
            mySqlCommand.Parameters.AddWithValue("?", eMailAddress)
            mySqlCommand.Parameters.AddWithValue("?", Name)
            mySqlCommand.Parameters.AddWithValue("?", Source.ToString)
            count = mySqlCommand.ExecuteNonQuery()
            mySqlCommand.Dispose()

            'Store Sending email for ticketevents(Supporters)
            '*************************************************
            If (Source = "all" Or Source = "Category") Then Source = "Supporter"
            ' By this test, "all" and "Category" have already become "Supporter". "Group" is not
            ' listed, so group recipients get only the first insert. For example, Source
            ' "Category" is stored as "Category" in the first table and as "Supporter" in SentTo.
            If (Source = "Supporter" Or Source = "Contact" Or Source = "SenderCC" Or Source = "SenderFrom" Or Source = "Interest") Then
                Dim DBNowCommand As String
                ' The current-date function is spliced into the SQL text rather than bound,
                ' because it must be evaluated by the database.
                If (DB_TYPE = "oci8") Then
                    ' Oracle
                    DBNowCommand = "SYSDATE"
                Else
                    ' MS SQL
                    DBNowCommand = "GETDATE()"
                End If
                mySqlInsert = "INSERT INTO hm_MailsSendTo (Recipient, Title, TicketEventID, SentTo, CreateDate) " & _
                " VALUES (?, 'Ein neues Ticketevent wurde erstellt', ?, ?, " & DBNowCommand & ")"

                mySqlCommand = New OleDb.OleDbCommand(mySqlInsert, sqlConn)
                mySqlCommand.Parameters.AddWithValue("?", eMailAddress)
                ' The event id is bound as a string here, whereas the first insert binds it as an
                ' Integer.
                mySqlCommand.Parameters.AddWithValue("?", TicketEventID.ToString)
                mySqlCommand.Parameters.AddWithValue("?", Source)
                count = mySqlCommand.ExecuteNonQuery()
                mySqlCommand.Dispose()
            End If


        Catch ex As Exception
            WriteLog("Fehler in <StoreSendingMailForEvent>: " & ex.Message)
            ' mySqlInsert holds whichever statement was assigned last, so this line shows the
            ' insert that was being prepared or run.
            WriteLog(" SQL-CMD:[" & mySqlInsert & "]")
        End Try

        ' count keeps the value of the last ExecuteNonQuery that completed. If the first insert
        ' succeeds and the second throws, the result is still True. If the first throws, count is
        ' still its default 0 and the result is False.
        If count <> 0 Then
            StoreSendingMailForEvent = True
        Else
            StoreSendingMailForEvent = False
        End If


    End Function

    ''' <summary>
    ''' Returns the username of the given user. It returns an empty string without querying when
    ''' userID is 0 or negative, and also when the value is NULL or any error occurs.
    ''' </summary>
    Public Function GetName4SupporterID(ByVal userID As Integer) As String
        Dim mySqlCommand As New OleDb.OleDbCommand
        Dim mySqlSelect As String
        Dim myRet As String = ""
        Dim myReader As OleDb.OleDbDataReader

        If userID > 0 Then
            Try
                mySqlSelect = "SELECT DISTINCT hm_Users.username FROM hm_Users WHERE hm_Users.user_id = " & userID.ToString
                mySqlCommand = New OleDb.OleDbCommand(mySqlSelect, sqlConn)
                myReader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow)
                ' The Read result is not checked. When no row matches, accessing Item throws, and
                ' the Catch leaves myRet empty.
                myReader.Read()
                If Not IsDBNull(myReader.Item("username")) Then
                    myRet = myReader.Item("username").ToString
                End If
                myReader.Close()

                mySqlCommand.Dispose()
            Catch ex As Exception
                WriteLog("Fehler in <GetName4SupporterID>: " & ex.Message)
                ' myReader is still Nothing when ExecuteReader itself threw.
                If myReader IsNot Nothing Then myReader.Close()
                mySqlCommand.Dispose()
            End Try
        End If
        GetName4SupporterID = myRet
    End Function

    ''' <summary>
    ''' Same pattern as GetName4SupporterID, but for language_type. It yields an empty string for
    ''' ids of 0 or less, missing rows, NULL and errors.
    ''' </summary>
    Public Function getUserLang(ByVal userID As Integer) As String
        Dim mySqlCommand As New OleDb.OleDbCommand
        Dim mySqlSelect As String
        Dim myRet As String = ""
        Dim myReader As OleDb.OleDbDataReader

        If userID > 0 Then
            Try
                mySqlSelect = "SELECT DISTINCT hm_Users.language_type FROM hm_Users WHERE hm_Users.user_id = " & userID.ToString
                mySqlCommand = New OleDb.OleDbCommand(mySqlSelect, sqlConn)
                myReader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow)
                myReader.Read()
                If Not IsDBNull(myReader.Item("language_type")) Then
                    myRet = myReader.Item("language_type").ToString
                End If
                myReader.Close()

                mySqlCommand.Dispose()
            Catch ex As Exception
                WriteLog("Fehler in <getUserLang>: " & ex.Message)
                If myReader IsNot Nothing Then myReader.Close()
                mySqlCommand.Dispose()
            End Try
        End If
        getUserLang = myRet
    End Function


    ''' <summary>
    ''' Builds a CostCenter in three steps: a category-based cost group, an optional default cost
    ''' group, and then the per-minute rate for the chosen group. On any exception inside the Try,
    ''' all three values are reset to 0.
    ''' </summary>
    Public Function fillCostCenter(ByVal Cat1ID As Integer, ByVal Cat2ID As Integer) As CostCenter
        Dim mySQLCommand As New OleDb.OleDbCommand
        Dim mySqlSelect As String
        Dim myReader As OleDb.OleDbDataReader
        Dim myDebug As Boolean = False
        If DEBUG_MODE Then WriteLog(" DEBUG - <fillCostCenter>: Erstelle CostCenter...", True)
        Dim myCostCenter As New CostCenter
        If DEBUG_MODE Then WriteLog(" DEBUG - <fillCostCenter>: ...erstellt!", True)
        Try
            'Find CostgroupID & CostRatePerMinute
            '*************************************
            '1. Search in hm_CostCategories

            If ((CATEGORYDEPENDS = 1 Or COSTRATESOURCE = "cat2") And Cat2ID > 0) Then
                ' The Cat2ID branch wins whenever CATEGORYDEPENDS = 1 or COSTRATESOURCE = "cat2",
                ' as long as Cat2ID > 0. Cat1IDForCostGroup then receives Cat2ID. For example,
                ' source "cat1" with CATEGORYDEPENDS = 1, Cat1ID = 3 and Cat2ID = 8 uses 8.
                myCostCenter.CostGroupID = getcostGroupIDFromCat(Cat2ID)
                myCostCenter.Cat1IDForCostGroup = Cat2ID
            ElseIf (COSTRATESOURCE = "cat1" And Cat1ID > 0) Then
                ' Cat1ID is used only when COSTRATESOURCE is exactly "cat1". For example, source
                ' "cat2" with Cat2ID = 0 takes neither branch.
                myCostCenter.CostGroupID = getcostGroupIDFromCat(Cat1ID)
                myCostCenter.Cat1IDForCostGroup = Cat1ID
            End If

            '2. SearchIn hm_CostDefault
            If COSTRATESOURCE = "default" Or (myCostCenter.CostGroupID = 0 And USEDEFAULTCOSTGROUP = 1) Then
                ' This step always runs for source "default", replacing any category result.
                ' Otherwise it runs only when no group was found and USEDEFAULTCOSTGROUP = 1. It
                ' picks the hm_CostDefault row with the latest StartDate not after now.
                If (DB_TYPE = "oci8") Then
                    mySqlSelect = "SELECT CostGroupID FROM hm_CostDefault " & _
                        "WHERE StartDate = (SELECT MAX(StartDate) FROM hm_CostDefault WHERE StartDate <= SYSDATE ) "
                Else
                    mySqlSelect = "SELECT CostGroupID FROM hm_CostDefault " & _
                        "WHERE StartDate = (SELECT MAX(StartDate) FROM hm_CostDefault WHERE StartDate <= GETDATE() ) "
                End If
                mySQLCommand = New OleDb.OleDbCommand(mySqlSelect, sqlConn)
                myReader = mySQLCommand.ExecuteReader(CommandBehavior.SingleRow)
                myReader.Read()
                ' An empty result leaves CostGroupID unchanged, so the rate lookup below then gets
                ' whatever the category step produced.
                If myReader.HasRows Then
                    If Not IsDBNull(myReader.Item("CostGroupID")) Then
                        myCostCenter.CostGroupID = CInt(myReader.Item("CostGroupID").ToString)
                    End If
                End If
                myReader.Close()
                mySQLCommand.Dispose()
            End If

            'Get CostRate of CosGroup
            myCostCenter.CostRatePerMinute = getCurrentCostGroupValues(myCostCenter.CostGroupID)

            If DEBUG_MODE And myDebug Then
                WriteLog(" DEBUG fillCostCenter CostGroupID: " & myCostCenter.CostGroupID.ToString)
                WriteLog(" DEBUG fillCostCenter Cat1IDForCostGroup: " & myCostCenter.Cat1IDForCostGroup.ToString)
                WriteLog(" DEBUG fillCostCenter CostRatePerMinute: " & myCostCenter.CostRatePerMinute.ToString)
            End If

        Catch ex As Exception
            WriteLog("Fehler in <fillCostCenter>: " & ex.Message)
            ' Zeroing all fields gives callers a defined empty cost center instead of partial
            ' values.
            myCostCenter.CostRatePerMinute = 0
            myCostCenter.Cat1IDForCostGroup = 0
            myCostCenter.CostGroupID = 0
        End Try
        fillCostCenter = myCostCenter
    End Function

    ''' <summary>
    ''' Returns the per-minute rate as a string with a dot decimal separator. It returns "0" for
    ''' group ids of 0 or less, when no row or a NULL value comes back, or on error.
    ''' </summary>
    Private Function getCurrentCostGroupValues(ByVal CostGroupID As Integer) As String
        Dim mySqlSelect, myDateCommand As String
        Dim myReader As OleDb.OleDbDataReader
        Dim myCommand As New OleDb.OleDbCommand
        ' The Integer 0 converts implicitly to the string "0", which is the fallback result.
        Dim myCostRate As String = 0
        Try
            'Get Command for current date
            '*******************************
            If (DB_TYPE = "oci8") Then
                myDateCommand = "SYSDATE"
            Else
                myDateCommand = "GETDATE()"
            End If

            If (CostGroupID > 0) Then
                ' Picks the hm_CostGroupRate row with the latest StartDate not after now and
                ' multiplies PerMinute by CostRate. For example, 2 × 1.5 gives 3. The inner joins
                ' drop the row when the rate, entity or currency entry is missing; Item then
                ' throws and the result stays "0".
                mySqlSelect = "SELECT (CE.PerMinute * CR.CostRate) CostRatePerMinute " & _
                   "FROM hm_CostGroup CG " & _
                   "INNER JOIN hm_CostGroupRate CGR " & _
                          "ON CG.CostGroupID = CGR.CostGroupID AND CGR.StartDate = " & _
                          "( SELECT MAX(StartDate) As StartDate FROM hm_CostGroupRate " & _
                          "WHERE hm_CostGroupRate.CostGroupID = CG.CostGroupID AND hm_CostGroupRate.StartDate <= " & myDateCommand & " ) " & _
                   "INNER JOIN hm_CostRate CR " & _
                          "ON CGR.CostRateID = CR.CostRateID " & _
                   "INNER JOIN hm_CostEntity CE " & _
                          "ON CR.CostEntityID = CE.CostEntityID " & _
                   "INNER JOIN hm_CostCurrency CC " & _
                          "ON CR.CostCurrencyID = CC.CostCurrencyID " & _
                           "WHERE(CG.CostGroupID = " & CostGroupID & ")"

                ' CreateSQLConnection is called before sqlConn is used for the command below.
                Call CreateSQLConnection()

                If DEBUG_MODE Then WriteLog(" DEBUG - <getCurrentCostGroupValues>: SQL:" & mySqlSelect, True)

                myCommand = New OleDb.OleDbCommand(mySqlSelect, sqlConn)
                myReader = myCommand.ExecuteReader(CommandBehavior.SingleRow)
                myReader.Read()
                If Not IsDBNull(myReader.Item("CostRatePerMinute")) Then
                    ' Commas become dots, so a value rendered as "1,5" under a comma-decimal
                    ' culture is returned as "1.5".
                    myCostRate = myReader.Item("CostRatePerMinute").ToString.Replace(",", ".")
                End If
                myReader.Close()
                myCommand.Dispose()
            End If
        Catch ex As Exception
            WriteLog("Fehler in <getCurrentCostGroupValues>: " & ex.Message)
        End Try
        getCurrentCostGroupValues = myCostRate
    End Function

    ''' <summary>
    ''' Maps a category to its cost group through the hm_CostCategories row with the latest
    ''' StartDate not after now. For example, with an older mapping to group 4 and a newer past
    ''' mapping to group 9, the result is 9; if the newer one lies in the future, the result is 4.
    ''' Returns 0 when nothing matches or on error.
    ''' </summary>
    Public Function getcostGroupIDFromCat(ByVal CatID As Integer) As Integer
        Dim myReader As OleDb.OleDbDataReader
        Dim mySqlStmt, mySysdateStr As String
        Dim myComm As New OleDb.OleDbCommand
        Dim myReturn As Integer = 0
        Try

            If (DB_TYPE = "oci8") Then
                mySysdateStr = "SYSDATE"
            Else
                mySysdateStr = "GETDATE()"
            End If

            ' The correlated subquery matches on the same CategoryID, so each category's latest
            ' valid mapping is taken independently of other categories.
            mySqlStmt = "SELECT CG.CostGroupID FROM hm_CostGroup CG " & _
                "INNER JOIN hm_CostCategories CCat " & _
                          "ON CG.CostGroupID = CCat.CostGroupID AND CCat.StartDate = " & _
                          "( SELECT MAX(StartDate) As StartDate FROM hm_CostCategories " & _
                          "WHERE hm_CostCategories.CategoryID = CCat.CategoryID AND hm_CostCategories.StartDate <= " & mySysdateStr & " ) " & _
                   "WHERE CCat.CategoryID = " & CatID.ToString

            ' CreateSQLConnection is called before sqlConn is used.
            Call CreateSQLConnection()

            If DEBUG_MODE Then WriteLog(" DEBUG - <getcostGroupIDFromCat>: SQL:" & mySqlStmt, True)

            myComm = New OleDb.OleDbCommand(mySqlStmt, sqlConn)
            myReader = myComm.ExecuteReader(CommandBehavior.SingleRow)
            myReader.Read()

            ' HasRows guards the empty case, so a category without a mapping returns 0 instead of
            ' throwing.
            If (myReader.HasRows) Then
                If Not IsDBNull(myReader.Item("CostGroupID")) Then
                    myReturn = CInt(myReader.Item("CostGroupID"))
                End If
            End If

            myReader.Close()
            myComm.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <getcostGroupIDFromCat>: " & ex.Message)
            myReturn = 0
        End Try
        getcostGroupIDFromCat = myReturn
    End Function


End Module
