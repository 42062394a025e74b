' Reads ticket and service data from the database through the shared OleDb connection sqlConn and
' returns it as Hashtables, strings or a two-element array, plus one insert that records the
' service start. Each reading function first calls CreateSQLConnection, builds its SQL, logs it
' when DEBUG_MODE is set, walks an OleDbDataReader, then closes the reader and disposes the
' command. Exceptions are written with WriteLog and swallowed, so callers get whatever was
' collected before the failure or an empty result. User lookups key User objects by UserID so each
' user appears once, and group lookups fill each group entry through GetSupporterForGroup.
Option Explicit On

Imports System
Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports System.Collections
Imports LumiSoft.Net.IMAP.Client

Imports System.Data.OleDb

Partial Module sqlClientModule
  ''' <summary>
  ''' Funktion liest die SubjectFilter zur Kategoriezuweisung aus der DB 
  ''' </summary>
  Public Function getSubjectFiltersForCategory() As Hashtable
    ' Builds a Hashtable keyed by the MailAddress column, whose values are inner Hashtables
    ' mapping CategoryID, GroupID, SupporterID, TicketTypeID, DesiredDate and TicketPrioID to
    ' their column values. If the connection cannot be created, or the query fails, it returns the
    ' empty table or the entries gathered so far.
    Dim sql As String
    Dim command As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader
    Dim SubjectFilters As Hashtable = New Hashtable()

    Try
      If DEBUG_MODE Then
        WriteLog("DEBUG - <getSubjectFiltersForCategory>: Ermittle SubjectFilters zum prüfen")
      End If

      If CreateSQLConnection() Then
        ' AddressOrSubject = 2 limits the rows to subject-based filters, so here MailAddress holds
        ' subject text rather than a sender address.
        sql = "SELECT MailAddress, CategoryID, GroupID, SupporterID, TicketTypeID, DesiredDate, TicketPrioID FROM hm_CategoryMailSender WHERE AddressOrSubject = 2"

        If DEBUG_MODE Then
          WriteLog("DEBUG - <getSubjectFiltersForCategory>: SQL: " & sql)
        End If

        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        sqlReader = command.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            ' Rows without a MailAddress value are skipped entirely, because they cannot be used
            ' as a key.
            If Not IsDBNull(sqlReader.Item("Mailaddress")) Then
              Dim SubjectFilter As Hashtable
              ' Several rows may share the same MailAddress, so an existing inner table is reused
              ' and merged rather than replaced.
              If SubjectFilters.ContainsKey(sqlReader.Item("Mailaddress")) Then
                SubjectFilter = CType(SubjectFilters.Item(sqlReader.Item("Mailaddress")), Hashtable)
              Else
                SubjectFilter = New Hashtable()
              End If
              ' Each key is set only once per MailAddress, so the first row with a positive value
              ' wins and later rows only fill in keys that are still missing. For example, rows
              ' (CategoryID 3, GroupID null) and (CategoryID 7, GroupID 2) merge to CategoryID 3,
              ' GroupID 2. Null, zero and negative values never create a key.
              If SubjectFilter.ContainsKey("CategoryID") = False Then
                If Not IsDBNull(sqlReader.Item("CategoryID")) Then
                  If CType(sqlReader.Item("CategoryID"), Integer) > 0 Then
                    SubjectFilter.Add("CategoryID", sqlReader.Item("CategoryID"))
                  End If
                End If
              End If
              If SubjectFilter.ContainsKey("GroupID") = False Then
                If Not IsDBNull(sqlReader.Item("GroupID")) Then
                  If CType(sqlReader.Item("GroupID"), Integer) > 0 Then
                    SubjectFilter.Add("GroupID", sqlReader.Item("GroupID"))
                  End If
                End If
              End If
              If SubjectFilter.ContainsKey("TicketTypeID") = False Then
                If Not IsDBNull(sqlReader.Item("TicketTypeID")) Then
                  If CType(sqlReader.Item("TicketTypeID"), Integer) > 0 Then
                    SubjectFilter.Add("TicketTypeID", sqlReader.Item("TicketTypeID"))
                  End If
                End If
              End If
              If SubjectFilter.ContainsKey("SupporterID") = False Then
                If Not IsDBNull(sqlReader.Item("SupporterID")) Then
                  If CType(sqlReader.Item("SupporterID"), Integer) > 0 Then
                    SubjectFilter.Add("SupporterID", sqlReader.Item("SupporterID"))
                  End If
                End If
              End If
              If SubjectFilter.ContainsKey("TicketPrioID") = False Then
                If Not IsDBNull(sqlReader.Item("TicketPrioID")) Then
                  If CType(sqlReader.Item("TicketPrioID"), Integer) > 0 Then
                    SubjectFilter.Add("TicketPrioID", sqlReader.Item("TicketPrioID"))
                  End If
                End If
              End If
              ' DesiredDate is treated as an integer here and is only stored when it is greater
              ' than zero, just like the ID columns.
              If SubjectFilter.ContainsKey("DesiredDate") = False Then
                If Not IsDBNull(sqlReader.Item("DesiredDate")) Then
                  If CType(sqlReader.Item("DesiredDate"), Integer) > 0 Then
                    SubjectFilter.Add("DesiredDate", sqlReader.Item("DesiredDate"))
                  End If
                End If
              End If

              ' Removing before adding is needed because Hashtable.Add throws on an existing key;
              ' the merged inner table is then stored again under the string form of the address.
              If SubjectFilters.ContainsKey(sqlReader.Item("Mailaddress")) Then
                SubjectFilters.Remove(sqlReader.Item("Mailaddress"))
              End If
              SubjectFilters.Add(sqlReader.Item("Mailaddress").ToString(), SubjectFilter)
            End If
          End While
        End If
        sqlReader.Close()
        command.Dispose()
      End If

    Catch ex As Exception
      ' The exception is logged and swallowed, so the caller cannot tell a failed read from a
      ' database that has no subject filters.
      WriteLog("Fehler in <getSubjectFiltersForCategory>: " & ex.Message)
      command.Dispose()
    End Try

    Return SubjectFilters

  End Function

  ''' <summary>
  ''' Funktion die bei Servicestart die Info in der DB speichert
  ''' </summary>
  Public Function saveServiceInfoInDB(ByVal ServiceActive As String) As Boolean

    ' Records one row per service start in hm_ServicesData. It uses sqlConn directly without
    ' calling CreateSQLConnection, so the connection must already be open. It returns True on
    ' success and the default False when an exception is caught.
    Dim sql As String = ""

    ' Any value other than "1" is normalised to "0", so the ServiceActive column only ever
    ' receives "0" or "1".
    If ("1" <> ServiceActive Or "1" <> ServiceActive) Then

      ServiceActive = "0"

    End If

    Try

      ' Only the date function differs by database type: SYSDATE for the "oci8" setting and
      ' GETDATE() otherwise. The version text is a literal inside the statement.
      If DB_TYPE = "oci8" Then
        sql = "INSERT INTO hm_ServicesData (ServiceType, StartDate, Version, PathToService, ServiceActive) VALUES ('HMService', SYSDATE, 'v6.54', ?, ? ) "

      Else
        sql = "INSERT INTO hm_ServicesData (ServiceType, StartDate, Version, PathToService, ServiceActive) VALUES ('HMService', GETDATE(), 'v6.54', ?, ? ) "

      End If

      If DEBUG_MODE Then
        WriteLog("DEBUG  <saveServiceInfoInDB> SQL:  " & sql)
      End If

      Dim command As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
      ' OleDb binds "?" placeholders by position, not by name, so these two parameters must stay
      ' in the same order as PathToService and ServiceActive in the column list. The path is the
      ' application base directory.
      command.Parameters.AddWithValue("@PathToService", System.AppDomain.CurrentDomain.BaseDirectory.ToString())
      command.Parameters.AddWithValue("@ServiceActive", ServiceActive.ToString())

      command.ExecuteNonQuery()
      command.Dispose()
      saveServiceInfoInDB = True

    Catch ex As Exception
      WriteLog("Fehler in <saveServiceInfoInDB>: " & ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Funktion liest den Betreff und Inhalt für eine Antwortemail zur Kategorie oder Ticket aus
  ''' </summary>
  Public Function getReplyContent(ByVal MailType As String, ByVal MandantenID As Integer) As Array
    ' Returns a two-element string array: index 0 is the subject and index 1 is the body. Both
    ' stay empty strings when no template is found or an error occurs.
    Dim Message(1) As String
    Dim sql As String
    Dim command As New System.Data.OleDb.OleDbCommand()
    Dim useMailTypeParam As Boolean = False
    Try
      Message(0) = ""
      Message(1) = ""
      If DEBUG_MODE Then
        WriteLog("DEBUG - <getReplyContent>: Ermittle Mailinhalte zum prüfen")
      End If

      If CreateSQLConnection() Then

        ' A configured fixed template ID takes precedence for the two reply mail types. Only when
        ' that setting is not positive, or the type is something else, is the template looked up
        ' by MailType and mandant.
        If ((M2T_REPLYTPL4TICKETEDITONLY > 0) And (MailType = "MailReply4TicketEditOnly")) Then
          sql = "SELECT Subject, Content FROM hm_MailTemplates WHERE TemplateID = " & M2T_REPLYTPL4TICKETEDITONLY

        ElseIf ((M2T_REPLYMAILTEMPLATEID > 0) And (MailType = "MailReply")) Then
          sql = "SELECT Subject, Content FROM hm_MailTemplates WHERE TemplateID = " & M2T_REPLYMAILTEMPLATEID

        Else
          ' Rows for the given mandant and the generic mandant 0 are both fetched in ascending
          ' MandantID order. Because the read loop keeps overwriting Message, the last row wins.
          ' For example, with MandantenID 5 and templates for mandants 0 and 5, the mandant-5
          ' template is returned and the mandant-0 one serves as a fallback.
          sql = "SELECT MandantID, Subject, Content FROM  hm_MailTemplates  WHERE Active = 1 AND MailType = ? AND (MandantID = " & MandantenID & " OR MandantID = 0) ORDER BY MandantID ASC"
          useMailTypeParam = True

        End If


        If DEBUG_MODE Then
          WriteLog("DEBUG - <getReplyContent>: SQL: " & sql)
        End If

        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        If useMailTypeParam Then
          ' The mail type is passed as a positional parameter, and a Nothing MailType is sent as
          ' an empty string so the parameter always has a value.
          command.Parameters.AddWithValue("@MailType", If(MailType, ""))
        End If
        Dim result As System.Data.OleDb.OleDbDataReader = command.ExecuteReader()

        If result.HasRows = True Then
          While result.Read()
            ' Rows with a null subject are ignored, so they neither set nor clear an earlier
            ' template.
            If Not IsDBNull(result.Item("Subject")) Then
              Dim Betreff As String = Trim(result.Item("Subject").ToString())
              Dim Inhalt As String = Trim(result.Item("Content").ToString())

              Message(0) = Betreff
              Message(1) = Inhalt
            End If
          End While

        End If
        result.Close()

        command.Dispose()

      End If


    Catch ex As Exception
      WriteLog("Fehler in <getReplyContent>: " & ex.Message)
      command.Dispose()
    End Try
    Return Message
  End Function

  ''' <summary>
  ''' Funktion liefert alle Supporter des Tickets
  ''' </summary>
  Public Function getTicketSupporter(ByVal TicketID As Integer) As Hashtable
    ' Returns the ticket's current supporters as a Hashtable mapping UserID to a User object with
    ' SentToType "Supporter". Only assignments with removeDate = 0 are joined to hm_Users.
    Dim sql As String
    Dim command As New System.Data.OleDb.OleDbCommand()
    Dim command2 As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader
    Dim TicketSupporter As New Hashtable

    Try
      If CreateSQLConnection() Then
        sql = "SELECT user_id, sendEmail, name, email, language_type, PushMessageCreate, PushMessageEdit, " _
            & " PushMessageAssign, PushMessageClose, PushMessageEscalation  FROM hm_TicketSupporter TS " _
            & " INNER JOIN hm_Users U ON TS.UserID = U.user_id " _
            & " WHERE  TS.removeDate = 0 AND TS.TicketID = " & TicketID
        If DEBUG_MODE Then
          WriteLog("DEBUG - <getTicketSupporter>: SQL: " & sql)
        End If
        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        sqlReader = command.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            ' Rows with a null name are skipped. Any null in the integer flag columns makes the
            ' CType conversion throw, which ends the loop through the Catch block with only the
            ' users read so far.
            If Not IsDBNull(sqlReader.Item("name")) Then
              Dim TempUser As New User

              TempUser.Email = sqlReader.Item("email").ToString
              TempUser.Name = sqlReader.Item("name").ToString
              TempUser.language_type = sqlReader.Item("language_type").ToString
              TempUser.UserID = CType(sqlReader.Item("user_id"), Integer)
              ' Integer flag columns are turned into Booleans by comparing with 0, so any non-zero
              ' value, not only 1, counts as enabled.
              TempUser.sendmail = (CType(sqlReader.Item("sendEmail"), Integer) <> 0)
              TempUser.PushMessageCreate = (CType(sqlReader.Item("PushMessageCreate"), Integer)) <> 0
              TempUser.PushMessageEdit = (CType(sqlReader.Item("PushMessageEdit"), Integer)) <> 0
              TempUser.PushMessageAssign = (CType(sqlReader.Item("PushMessageAssign"), Integer)) <> 0
              TempUser.PushMessageClose = (CType(sqlReader.Item("PushMessageClose"), Integer)) <> 0
              TempUser.PushMessageEscalation = (CType(sqlReader.Item("PushMessageEscalation"), Integer)) <> 0
              TempUser.SentToType = "Supporter"

              ' A user listed more than once for the ticket is kept only once, and the first row
              ' read is the one kept.
              If Not TicketSupporter.ContainsKey(TempUser.UserID) Then
                TicketSupporter.Add(TempUser.UserID, TempUser)
                If DEBUG_MODE Then
                  WriteLog("DEBUG - <getTicketSupporter>: Supporter [" & TempUser.Name _
                         & " <" & TempUser.Email _
                         & "> ] ,  (ID [" & TempUser.UserID _
                         & "], Mailempfang [" & TempUser.sendmail _
                         & "])" _
                         & " für Ticket #" & TicketID _
                         & " ermittelt")

                End If
              End If
            End If
          End While
        Else
          If DEBUG_MODE Then
            WriteLog("DEBUG - <getTicketSupporter>: Keine Supporter für Ticket #" & TicketID & " ermittelt")
          End If
        End If

        sqlReader.Close()
        command.Dispose()
      End If


    Catch ex As Exception
      WriteLog("Fehler in <getTicketSupporter>: " & ex.Message)
      WriteLog("Fehler in <getTicketSupporter>: SQL " & ex.Message)
      ' sqlReader is only assigned after ExecuteReader succeeds, so it is checked before being
      ' closed.
      If Not sqlReader Is Nothing Then sqlReader.Close()
      command.Dispose()
    End Try
    Return TicketSupporter
  End Function

  ''' <summary>
  ''' Funktion liefert alle InterestUsers,  zum ticket und über ggf. interssierte Gruppen
  ''' </summary>
  Public Function getTicketInterestUser(ByVal TicketID As Integer) As Hashtable
    Dim command2 As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()

    Dim sql As String
    Dim command1 As OleDbCommand = New OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader = Nothing
    ' Returns users interested in the ticket, keyed by UserID with SentToType "Interest". The
    ' result merges users linked directly through hm_Interest and members of groups linked through
    ' hm_InterestGroup.
    Dim Interestusers As New Hashtable

    Try
      ' The result of CreateSQLConnection is not checked here, unlike in the other functions, so a
      ' failed connection surfaces as an exception in the Catch block.
      CreateSQLConnection()
      ' When NOTIFYINTERESTUSERS is off, no query runs and an empty Hashtable is returned.
      If NOTIFYINTERESTUSERS Then

        ' The first query returns users registered directly on the ticket, with no sendEmail
        ' filter, so users who do not receive mail are included too.
        sql = " SELECT hm_Users.user_id id, hm_Users.name Name, email, sendEmail, language_type," _
            & " PushMessageCreate, PushMessageEdit, PushMessageAssign, PushMessageClose, " _
            & " PushMessageEscalation  FROM hm_Interest " _
            & " INNER JOIN hm_Users ON hm_Interest.user_id = hm_Users.user_id " _
            & " WHERE hm_Interest.ticket_id = " & TicketID

        If DEBUG_MODE Then
          WriteLog("DEBUG - <getTicketInterestUser>: SQL: " & sql)
        End If

        command1 = New OleDbCommand(sql, sqlConn)
        sqlReader = command1.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            If Not IsDBNull(sqlReader.Item("Name")) Then
              Dim TempUser As New User

              TempUser.Name = sqlReader.Item("Name").ToString
              TempUser.UserID = CType(sqlReader.Item("id"), Integer)
              TempUser.language_type = sqlReader.Item("language_type").ToString
              TempUser.sendmail = (CType(sqlReader.Item("sendEmail"), Integer) <> 0)
              TempUser.PushMessageCreate = (CType(sqlReader.Item("PushMessageCreate"), Integer)) <> 0
              TempUser.PushMessageEdit = (CType(sqlReader.Item("PushMessageEdit"), Integer)) <> 0
              TempUser.PushMessageAssign = (CType(sqlReader.Item("PushMessageAssign"), Integer)) <> 0
              TempUser.PushMessageClose = (CType(sqlReader.Item("PushMessageClose"), Integer)) <> 0
              TempUser.PushMessageEscalation = (CType(sqlReader.Item("PushMessageEscalation"), Integer)) <> 0
              TempUser.Email = sqlReader.Item("email").ToString
              TempUser.SentToType = "Interest"

              If Not Interestusers.ContainsKey(TempUser.UserID) Then
                Interestusers.Add(TempUser.UserID, TempUser)
                If DEBUG_MODE Then
                  WriteLog("DEBUG - <getInterestUser>: Supporter [" & TempUser.Name _
                          & " <" & TempUser.Email _
                          & "> ] ,  (ID [" & TempUser.UserID _
                          & "], Mailempfang [" & TempUser.sendmail _
                          & "])" _
                          & " für Ticket #" & TicketID _
                          & " ermittelt")

                End If
              End If
            End If
          End While
        Else
          If DEBUG_MODE Then
            WriteLog("DEBUG - <InterestUser>: Keinen InterestUser für Ticket #" & TicketID & " ermittelt")
          End If
        End If

        ' The second query finds the members of every group registered as interested in the
        ' ticket, and unlike the direct query it keeps only users with sendEmail = 1.
        sql = " SELECT hm_Users.user_id id, hm_Users.name Name, hm_Users.email, hm_Users.sendEmail, hm_Users.language_type," _
            & " hm_Users.PushMessageCreate, hm_Users.PushMessageEdit, hm_Users.PushMessageAssign, hm_Users.PushMessageClose," _
            & " hm_Users.PushMessageEscalation  FROM hm_Users " _
            & " INNER JOIN hm_UserGroups ON hm_users.user_id = hm_UserGroups.user_id " _
            & " INNER JOIN hm_InterestGroup ON hm_InterestGroup.GroupID = hm_UserGroups.group_id " _
            & " WHERE hm_InterestGroup.TicketID = " & TicketID & " AND hm_users.sendEmail = 1"

        If DEBUG_MODE Then
          WriteLog("DEBUG - <getTicketInterestUserFromGroup>: SQL: " & sql)
        End If

        ' The first reader must be closed before the next command runs on the same shared
        ' connection.
        sqlReader.Close()
        command1 = New OleDbCommand(sql, sqlConn)
        sqlReader = command1.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            If Not IsDBNull(sqlReader.Item("Name")) Then
              Dim TempUser As New User

              TempUser.Name = sqlReader.Item("Name").ToString
              TempUser.UserID = CType(sqlReader.Item("id"), Integer)
              TempUser.language_type = sqlReader.Item("language_type").ToString
              TempUser.sendmail = (CType(sqlReader.Item("sendEmail"), Integer) <> 0)
              TempUser.PushMessageCreate = (CType(sqlReader.Item("PushMessageCreate"), Integer)) <> 0
              TempUser.PushMessageEdit = (CType(sqlReader.Item("PushMessageEdit"), Integer)) <> 0
              TempUser.PushMessageAssign = (CType(sqlReader.Item("PushMessageAssign"), Integer)) <> 0
              TempUser.PushMessageClose = (CType(sqlReader.Item("PushMessageClose"), Integer)) <> 0
              TempUser.PushMessageEscalation = (CType(sqlReader.Item("PushMessageEscalation"), Integer)) <> 0
              TempUser.Email = sqlReader.Item("email").ToString
              TempUser.SentToType = "Interest"

              ' Users already added by the direct query are not replaced, so a user found both
              ' ways keeps the entry from the first query.
              If Not Interestusers.ContainsKey(TempUser.UserID) Then
                Interestusers.Add(TempUser.UserID, TempUser)
                If DEBUG_MODE Then
                  WriteLog("DEBUG - <getInterestUserByGroup>: Supporter [" & TempUser.Name _
                          & " <" & TempUser.Email _
                          & "> ] ,  (ID [" & TempUser.UserID _
                          & "], Mailempfang [" & TempUser.sendmail _
                          & "])" _
                          & " für Ticket #" & TicketID _
                          & " ermittelt")

                End If
              End If
            End If
          End While
        Else
          If DEBUG_MODE Then
            WriteLog("DEBUG - <InterestUser>: Keine Interessirten Benutzer über Gruppe für Ticket #" & TicketID & " ermittelt")
          End If
        End If

      End If

      ' The reader is Nothing here when NOTIFYINTERESTUSERS is off, hence the check before
      ' closing.
      If Not sqlReader Is Nothing Then
        sqlReader.Close()
      End If

      command1.Dispose()
    Catch ex As Exception
      WriteLog("Fehler in <getTicketSupporter>: " & ex.Message)
      WriteLog("Fehler in <getTicketSupporter>: SQL " & ex.Message)
      If Not sqlReader Is Nothing Then sqlReader.Close()
      command1.Dispose()
    End Try
    Return Interestusers
  End Function


  ''' <summary>
  ''' Funktion liefert alle Gruppen die dem Ticket zugewiesen wurden
  ''' </summary>
  Public Function getTicketGroups(ByVal TicketID As Integer) As Hashtable
    ' Returns the ticket's active groups (removeDate = 0), keyed by GroupID. Each value is
    ' whatever GetSupporterForGroup returns for that group when called with True.
    Dim sql As String
    Dim command As New System.Data.OleDb.OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader
    Dim Groups As New Hashtable

    Try
      If CreateSQLConnection() Then
        sql = "SELECT GroupID FROM hm_TicketGroup WHERE removeDate = 0 AND TicketID = " & TicketID
        If DEBUG_MODE Then
          WriteLog("DEBUG - <getTicketGroups>: SQL: " & sql)
        End If
        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        sqlReader = command.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            If Not IsDBNull(sqlReader.Item("GroupID")) Then
              ' Only positive group IDs are used, and a GroupID that appears on several rows
              ' triggers just one GetSupporterForGroup call.
              If sqlReader.Item("GroupID") > 0 Then
                If Not Groups.ContainsKey(sqlReader.Item("GroupID")) Then
                  Groups.Add(sqlReader.Item("GroupID"), GetSupporterForGroup(CType(sqlReader.Item("GroupID"), Integer), True))
                  If DEBUG_MODE Then
                    WriteLog("DEBUG - <getTicketGroups>: Gruppe [" & sqlReader.Item("GroupID") & "] für Ticket #" & TicketID & " ermittelt")
                  End If

                End If
              End If
            End If
          End While
        Else
          If DEBUG_MODE Then
            WriteLog("DEBUG - <getTicketGroups>: Keine Gruppe für Ticket #" & TicketID & " ermittelt")
          End If
        End If
        sqlReader.Close()
        command.Dispose()
      End If
    Catch ex As Exception
      WriteLog("Fehler in <getTicketGroups>: " & ex.Message)
      command.Dispose()
    End Try
    Return Groups
  End Function


  ''' <summary>
  ''' Works like getTicketGroups, but for a service and escalation level: it returns escalation
  ''' groups keyed by GroupID, each filled by GetSupporterForGroup.
  ''' </summary>
  Public Function getServiceEscalationGroups(ByVal ServiceID As Integer, ByVal EscalationLevel As Integer) As Hashtable
    Dim sql As String
    Dim command As New System.Data.OleDb.OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader
    Dim Groups As New Hashtable

    Try
      If CreateSQLConnection() Then
        sql = "SELECT GroupID, sendMail FROM hm_ServiceEscalationGroup WHERE ServiceID = " & ServiceID & " AND EscalationLvl = " & EscalationLevel
        If DEBUG_MODE Then
          WriteLog("DEBUG - <getServiceEscalationGroups>: SQL: " & sql)
        End If
        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        sqlReader = command.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            If Not IsDBNull(sqlReader.Item("GroupID")) Then
              If sqlReader.Item("GroupID") > 0 Then
                If Not Groups.ContainsKey(sqlReader.Item("GroupID")) Then
                  ' The row's sendMail column is passed on to GetSupporterForGroup as its second
                  ' argument instead of a fixed True.
                  Groups.Add(sqlReader.Item("GroupID"), GetSupporterForGroup(CType(sqlReader.Item("GroupID"), Integer), CBool(sqlReader.Item("sendMail"))))
                  If DEBUG_MODE Then
                    WriteLog("DEBUG - <getServiceEscalationGroups>: Gruppe [" & sqlReader.Item("GroupID") & "] für Service #" & CStr(ServiceID) & " mit Escalationlevel " & CStr(EscalationLevel) & "  ermittelt")
                  End If

                End If
              End If
            End If
          End While
        Else
          If DEBUG_MODE Then
            WriteLog("DEBUG - <getServiceEscalationGroups>: Keine Gruppe für Ticket #" & ServiceID & " ermittelt")
          End If
        End If
        sqlReader.Close()
        command.Dispose()
      End If
    Catch ex As Exception
      WriteLog("Fehler in <getServiceEscalationGroups>: " & ex.Message)
      command.Dispose()
    End Try
    Return Groups
  End Function


  ''' <summary>
  ''' Returns the names of the ticket's active supporters as one comma-separated string, in the
  ''' order the query yields them.
  ''' </summary>
  Public Function getTicketSupporterNames(ByVal TicketID As Integer) As String
    Dim sql As String
    Dim command As New System.Data.OleDb.OleDbCommand()
    Dim sqlReader As System.Data.OleDb.OleDbDataReader
    Dim TicketSupporter As String = ""

    Try
      If CreateSQLConnection() Then
        sql = "SELECT name FROM hm_TicketSupporter TS " _
            & "INNER JOIN hm_Users U ON TS.UserID = U.user_id " _
            & "WHERE TS.removeDate = 0 AND TS.TicketID = " & TicketID
        If DEBUG_MODE Then
          WriteLog("DEBUG - <getTicketSupporterNames>: SQL: " & sql)
        End If
        command = New System.Data.OleDb.OleDbCommand(sql, sqlConn)
        sqlReader = command.ExecuteReader()
        If sqlReader.HasRows = True Then
          While sqlReader.Read()
            If Not IsDBNull(sqlReader.Item("name")) Then
              ' The first name is taken as it is and later names are appended after ", ". For
              ' example, names X and Y give "X, Y". With no supporters, or after an error, an
              ' empty string is returned.
              If TicketSupporter = "" Then
                TicketSupporter = sqlReader.Item("name")
              Else
                TicketSupporter = TicketSupporter + ", " + sqlReader.Item("name")
              End If
            End If
          End While
        End If
        sqlReader.Close()
        command.Dispose()

      End If
    Catch ex As Exception
      WriteLog("Fehler in <getTicketSupporterNames>: " & ex.Message)
      command.Dispose()
    End Try
    Return TicketSupporter
  End Function


End Module
