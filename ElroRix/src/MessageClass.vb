''' <summary>
''' Gathers the recipients for one message, then stores the message and links it to each recipient.
''' toUser and forTicket add user IDs to UserIDs. forTicket takes them from the ticket's support
''' recipients, using either the new-ticket or the updated-ticket list. save must run after
''' recipients are added: it writes nothing while UserIDs is empty, and it sets MessageID from its
''' own insert.
''' </summary>
Public Class MessageClass

    Public Message As String
    Public MessageTypeID As Integer
    Public MessageID As Integer
    ''' <summary>
    ''' Each entry uses the user ID as both key and value, so one user appears only once.
    ''' </summary>
    Public UserIDs As New Hashtable

    ''' <summary>
    ''' Always returns True. Adding an ID already in the list changes nothing: calling toUser(5)
    ''' twice leaves one entry.
    ''' </summary>
    Public Function toUser(ByVal UserID As Integer) As Boolean
        Dim success As Boolean = False

        If Not UserIDs.ContainsKey(UserID) Then
            If DEBUG_MODE Then
                WriteLog(" DEBUG  <message.toUser> UserID [" & UserID.ToString & "] wurde in Empfaengerliste fuer HM-Nachricht eingetragen ")
            End If
            UserIDs(UserID) = UserID
            success = True
        Else
            success = True
        End If

        Return success
    End Function

    Public Function save() As Boolean
        Dim returnCode As Integer
        Dim sCmd As OleDb.OleDbCommand
        Dim reader As OleDb.OleDbDataReader
        Dim SQLString As String = ""

        Try

            ' A Nothing message is treated as empty. After the apostrophes are stripped, a message
            ' such as "'" also becomes empty, and then no insert runs.
            If Message Is Nothing Then Message = ""
            ' Sicherstellen, daß das Char(39) entfernt wird, weil sonst der Mist nimmer klappt 
            Message = Message.Replace(ChrW(39), "")

            If 0 < UserIDs.Count And "" <> Message Then
                SQLString = "INSERT INTO hm_Messages (Message, CreateDate, Active, MessageTypeID, CreateUserID) OUTPUT INSERTED.ID " & _
                            " VALUES (?, GETDATE() , 1, '" & MessageTypeID.ToString & "', '1')"
                sCmd = New OleDb.OleDbCommand(SQLString, sqlConn)
                sCmd.Parameters.AddWithValue("@Message", Message.ToString)
                reader = sCmd.ExecuteReader(CommandBehavior.SingleRow)
                ' returnCode is 1 only when the insert gave back a row holding the new ID.
                returnCode = If(reader.Read(), 1, 0)

                If 0 <> returnCode Then
                    ' The new message's ID is the one its own insert puts out. Each recipient row
                    ' is linked to that ID.
                    ' Nur dann fortsetzen, wenn ein Ergebnis vorliegt...
                    If Not IsDBNull(reader("ID")) Then
                        MessageID = reader("ID")
                        reader.Close()
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG  <message.save> Nachricht wurde gespeichert. ID [" & MessageID.ToString & "] ")
                        End If

                        ' returnCode is overwritten by each link insert, so the result reflects
                        ' the last recipient only.
                        For Each userMsg As DictionaryEntry In UserIDs
                            SQLString = "INSERT INTO hm_UserMessages (UserID, MessageID) VALUES (" & _
                                                        userMsg.Value.ToString & ", " & MessageID.ToString & ")"
                            sCmd = New OleDb.OleDbCommand(SQLString, sqlConn)
                            returnCode = sCmd.ExecuteNonQuery()
                            sCmd.Dispose()

                        Next
                    End If
                    reader.Close()
                    sCmd.Dispose()
                End If
            End If
        Catch ex As Exception
            WriteLog("Fehler in <Message.save>: " & ex.Message)
            WriteLog(" SQL-CMD:[" & SQLString & "]")
            ' Any exception makes save return False. Link rows already inserted are not removed
            ' here.
            returnCode = 0
        End Try

        ' True only if the last insert changed a row. If no insert ran or one failed, returnCode is 0.
        Return (0 <> returnCode)
    End Function

    ''' <summary>
    ''' Returns True once recipients are added. If an exception occurs, no Return runs, so the
    ''' function gives back the Boolean default, False.
    ''' </summary>
    Public Function forTicket(ByVal Ticket As newTicketClass, ByVal newTicket As Boolean) As Boolean
        Try
            If newTicket Then
                If DEBUG_MODE Then
                    WriteLog(" DEBUG  <message.forTicket> Zu benachrichtigende Supporter fuer neues Ticket [" & Ticket.ticketID.ToString & "] werden ermittelt...")
                End If
                For Each suppUser As DictionaryEntry In Ticket.getSupportRecipientsForNewTicket
                    ' The key of each support-recipient entry is passed on as the user ID.
                    Me.toUser(suppUser.Key)
                Next
            Else
                If DEBUG_MODE Then
                    WriteLog(" DEBUG  <message.forTicket> Zu benachrichtigende Supporter fuer bestehndes Ticket [" & Ticket.ticketID.ToString & "] werden ermittelt...")
                End If

                For Each suppUser As DictionaryEntry In Ticket.getSupportRecipientsForUpdatedTicket
                    Me.toUser(suppUser.Key)
                Next
            End If
            Return True

        Catch ex As Exception
            WriteLog("Fehler in <Message.forTicketID>: " & ex.Message)
        End Try

    End Function

End Class
