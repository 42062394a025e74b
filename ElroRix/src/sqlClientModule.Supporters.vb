' Looks up users in the database over the shared module connection sqlConn and reports a blacklist
' match for a mail address. Users are picked by group IDs, by category, by an explicit ID list, or
' from a ticket's event history. Each function builds SQL, runs it on a new OleDbCommand bound to
' sqlConn, and copies each row into a fixed string array, a Hashtable of User objects keyed by
' user ID, or a single User. Each function closes its reader and disposes its command before
' returning, so the shared connection is free for the next call. Errors are written through
' WriteLog and never rethrown, so callers get whatever was collected before the failure.
Imports System.Data.OleDb

Partial Module sqlClientModule

    Function isAddressOnBlacklist(ByVal MailAddress As String) As Boolean
        Dim CMD As New OleDbCommand
        Dim isBlackListed As Boolean = False
        Dim SQLString As String = "SELECT count(Mailaddress) as cnt FROM hm_MailBlacklist WHERE UPPER(Mailaddress) = UPPER(?)"
        Try
            CMD = New OleDbCommand(SQLString, sqlConn)
            ' OleDb binds "?" placeholders by position, so the "@MailAddress" name is only a
            ' label. A Nothing address is sent as an empty string so that the parameter always has
            ' a value.
            CMD.Parameters.AddWithValue("@MailAddress", If(MailAddress, ""))
            Dim objReader As OleDbDataReader = CMD.ExecuteReader(CommandBehavior.SingleRow)
            ' The result of Read is ignored because a COUNT query yields one row. The HasRows and
            ' DBNull checks below still guard the access to "cnt".
            objReader.Read()
            If objReader.HasRows Then
                If Not IsDBNull(objReader("cnt")) Then
                    ' For example, cnt = 2 sets the result to True, while cnt = 0 leaves it False.
                    If objReader("cnt") > 0 Then
                        isBlackListed = True
                    End If
                End If
            End If
            objReader.Close()
        Catch ex As Exception
            ' On any exception the message and the SQL text are logged and the function returns
            ' False, so a failed lookup reports the address as not blacklisted.
            WriteLog("Fehler in <isAddressOnBlacklist>: " & ex.Message)
            WriteLog(" SQL-CMD:[" & SQLString & "]")
        End Try
        Return isBlackListed
    End Function


    ''' <summary>
    ''' Returns a two-dimensional array of name, email and language_type, one supporter per row in
    ''' read order. Rows that were never filled stay Nothing, and callers can only find the end of
    ''' the data by meeting a Nothing entry.
    ''' </summary>
    Public Function GetSupporterArray(ByVal groupID As String, ByVal CategoryID1 As Integer) As Array
        ' Because this flag is fixed at True, every supporter row read is logged even when
        ' DEBUG_MODE is off.
        Dim DEBUG_LOCAL As Boolean = True
        Dim mySQLCommand As OleDbCommand = New OleDbCommand
        Dim objSQLReader As OleDbDataReader
        ' VB array bounds are inclusive, so this holds MAX_SUPPORTER_NUMBER + 1 rows by 3 columns:
        ' 0 name, 1 email, 2 language. A result with more rows than that throws when writing past
        ' the end; the catch logs it and the rows already filled are returned.
        Dim myBackArr(MAX_SUPPORTER_NUMBER, 2) As String
        Dim myBackArrIdx As Integer = 0
        Try
            Dim SQLString As String = ""
            Dim groupIDs As New List(Of Integer)


            If Not String.IsNullOrWhiteSpace(groupID) Then
                ' Only trimmed, positive integers survive. For example, "3, x,-1 ,7" yields 3 and
                ' 7, so only digits and commas reach the IN clause built below.
                Dim groupParts = groupID.Split(","c)
                For Each part In groupParts
                    Dim tmpGroupID As Integer
                    If Integer.TryParse(part.Trim(), tmpGroupID) AndAlso tmpGroupID > 0 Then
                        groupIDs.Add(tmpGroupID)
                    End If
                Next
            End If

            If groupIDs.Count > 0 Then
                Dim idList As String = String.Join(",", groupIDs)
                ' Group mode selects unblocked users with sendEmail = 1 who belong to a listed
                ' group. Any group holding right 222 is dropped by the LEFT JOIN ... IS NULL test.
                ' DISTINCT lists a user in several listed groups only once.
                SQLString = "SELECT DISTINCT hm_Users.name, hm_Users.email, hm_Users.language_type " &
                            "FROM hm_UserGroups " &
                            "INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id " &
                            " LEFT JOIN hm_GroupRights ON hm_GroupRights.group_id = hm_UserGroups.group_id AND hm_GroupRights.right_id = 222 " &
                            "WHERE block = 0 AND sendEmail = 1 AND hm_GroupRights.group_id IS NULL AND hm_UserGroups.group_id IN (" & idList & ") " &
                            "ORDER BY name"
            Else

                ' Category mode is used when no valid group ID remains. It selects unblocked users
                ' with sendEmail = 1 whose group has right 26 and is linked to any category
                ' sharing CatA's root_id.
                SQLString = "SELECT DISTINCT U.email, U.name, U.language_type " &
                            "FROM hm_Categories CatA " &
                            "INNER JOIN hm_Categories CatB ON CatA.root_id = CatB.root_id " &
                            "INNER JOIN hm_GroupCategory GC ON GC.category_id = CatB.id " &
                            "INNER JOIN hm_GroupRights GR ON GR.group_id = GC.group_id " &
                            "INNER JOIN hm_UserGroups UG ON UG.group_id = GR.group_id " &
                            "INNER JOIN hm_Users U ON U.user_id = UG.user_id " &
                            "WHERE (U.sendEmail = 1) AND (U.block = 0) AND (GR.right_id = 26) "

                ' With CategoryID1 at zero or below no category filter is added, so every category
                ' root qualifies. The value is an Integer, so only digits are appended to the SQL.
                If CategoryID1 > 0 Then
                    SQLString &= " AND (CatA.id = " & CategoryID1 & ")"
                End If
            End If

            mySQLCommand = New OleDbCommand(SQLString, sqlConn)
            If DEBUG_MODE Then WriteLog("DEBUG - <GetSupporterArray>: SQL: " & SQLString)
            objSQLReader = mySQLCommand.ExecuteReader()
            If objSQLReader.HasRows Then
                While (objSQLReader.Read())
                    ' Rows with a null name are skipped without advancing the index, which keeps
                    ' the filled rows contiguous from index 0.
                    If Not (IsDBNull(objSQLReader("name"))) Then
                        myBackArr(myBackArrIdx, 0) = objSQLReader("name").ToString
                        myBackArr(myBackArrIdx, 1) = objSQLReader("email").ToString
                        myBackArr(myBackArrIdx, 2) = objSQLReader("language_type").ToString
                        If DEBUG_MODE Or DEBUG_LOCAL Then WriteLog("DEBUG - <GetSupporterArray>: " & myBackArrIdx.ToString & "ter Supporter: " & myBackArr(myBackArrIdx, 1) & "<" & myBackArr(myBackArrIdx, 0) & ">")
                        myBackArrIdx += 1
                    End If
                End While
            End If
            objSQLReader.Close()
            mySQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetSupporterArray>: " & ex.Message)
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            mySQLCommand.Dispose()
        End Try
        Return myBackArr
    End Function

    ''' <summary>
    ''' Builds a Hashtable from UserID to User for one group, excluding blocked users, deleted users
    ''' and groups holding right 222. Unlike GetSupporterArray, sendEmail is not filtered in SQL; it
    ''' is copied into each User instead.
    ''' </summary>
    Public Function GetSupporterForGroup(ByVal groupID As Integer, Optional ByVal sendMailToGroup As Boolean = True) As Hashtable
        Dim mySQLCommand As OleDbCommand, objSQLReader As OleDbDataReader, SQLString As String
        Dim SupporterHash As New Hashtable
        mySQLCommand = New OleDbCommand
        Try
            ' groupID is an Integer, so the concatenation inserts only digits.
            SQLString = "SELECT DISTINCT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.language_type, hm_Users.sendEmail, " &
                " hm_Users.PushMessageCreate,  hm_Users.PushMessageEdit, hm_Users.PushMessageAssign, hm_Users.PushMessageClose, hm_Users.PushMessageEscalation " &
                " FROM hm_UserGroups " &
                " INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id " &
                " LEFT JOIN hm_GroupRights ON hm_GroupRights.group_id = hm_UserGroups.group_id AND hm_GroupRights.right_id = 222 " &
                " WHERE block = 0 AND hm_Users.Deleted <> 1 AND hm_GroupRights.group_id IS NULL AND hm_UserGroups.group_id = " & groupID.ToString &
                " ORDER BY name"

            mySQLCommand = New OleDbCommand(SQLString, sqlConn)
            If DEBUG_MODE Then WriteLog("DEBUG - <GetSupporterForGroup>: SQL: " & SQLString)

            objSQLReader = mySQLCommand.ExecuteReader()
            If objSQLReader.HasRows Then
                While (objSQLReader.Read())
                    If Not (IsDBNull(objSQLReader("name"))) Then
                        Dim _user As New User
                        _user.Email = objSQLReader("email").ToString
                        _user.Name = objSQLReader("name").ToString
                        _user.language_type = objSQLReader("language_type").ToString
                        ' The key is whatever object the provider returns for user_id. ContainsKey
                        ' keeps the first User if the same ID appears again.
                        _user.UserID = objSQLReader("user_id")
                        ' CInt on a DBNull value throws. That ends the loop and leaves the
                        ' Hashtable with the users added before that row.
                        _user.PushMessageCreate = CInt(objSQLReader("PushMessageCreate"))
                        _user.PushMessageEdit = CInt(objSQLReader("PushMessageEdit"))
                        _user.PushMessageAssign = CInt(objSQLReader("PushMessageAssign"))
                        _user.PushMessageClose = CInt(objSQLReader("PushMessageClose"))
                        _user.PushMessageEscalation = CInt(objSQLReader("PushMessageEscalation"))

                        ' Passing sendMailToGroup = False sets sendmail to False for every member,
                        ' whatever their stored sendEmail value. Push-message flags are still
                        ' copied from the row.
                        If sendMailToGroup = False Then
                            _user.sendmail = False
                        Else
                            _user.sendmail = CInt(objSQLReader("sendEmail"))
                        End If

                        If Not SupporterHash.ContainsKey(_user.UserID) Then
                            SupporterHash.Add(_user.UserID, _user)
                        End If

                    End If
                End While
            End If
            objSQLReader.Close()
            mySQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetSupporterForGroup>: " & ex.Message)
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            mySQLCommand.Dispose()
        End Try
        Return SupporterHash
    End Function
    ''' <summary>
    ''' Collects users with right 26 in groups linked to any category sharing a root_id with either
    ''' CategoryID1 or CategoryID2. A user reached through both categories is stored once under
    ''' their UserID. Blocked and deleted users are left out, but sendEmail is only copied, not
    ''' filtered.
    ''' </summary>
    Public Function GetSupporterForCategories(ByVal CategoryID1 As Integer, ByVal CategoryID2 As Integer) As Hashtable
        Dim mySQLCommand As OleDbCommand, objSQLReader As OleDbDataReader, SQLString As String
        Dim SupporterHash As New Hashtable
        mySQLCommand = New OleDbCommand
        Try
            ' Both IDs are Integers, so only digits are concatenated into the OR condition.
            ' Passing the same ID twice gives the same result as passing it once.
            SQLString = "SELECT DISTINCT U.email, U.name , U.sendemail, U.user_id, U.language_type, " &
                " U.PushMessageCreate, U.PushMessageEdit, U.PushMessageAssign, U.PushMessageClose, U.PushMessageEscalation " &
                " FROM hm_Categories CatA" &
                " INNER JOIN hm_Categories CatB ON CatA.root_id = CatB.root_id" &
                " INNER JOIN hm_GroupCategory GC ON GC.category_id = CatB.id" &
                " INNER JOIN hm_GroupRights GR ON GR.group_id = GC.group_id" &
                " INNER JOIN hm_UserGroups UG ON UG.group_id = GR.group_id" &
                " INNER JOIN hm_Users U ON U.user_id = UG.user_id" &
                " WHERE (U.block = 0) AND (U.Deleted <> 1) AND (GR.right_id = 26)" &
                " AND (CatA.id = " & CategoryID1 & " OR CatA.id = " & CategoryID2 & ")"

            mySQLCommand = New OleDbCommand(SQLString, sqlConn)

            If DEBUG_MODE Then WriteLog("DEBUG - <GetSupporterForCategories>: SQL: " & SQLString)

            objSQLReader = mySQLCommand.ExecuteReader()
            If objSQLReader.HasRows Then
                While (objSQLReader.Read())
                    If Not (IsDBNull(objSQLReader("name"))) Then
                        Dim _user As New User
                        _user.Email = objSQLReader("email").ToString
                        _user.Name = objSQLReader("name").ToString
                        _user.language_type = objSQLReader("language_type").ToString
                        _user.UserID = objSQLReader("user_id")
                        _user.sendmail = CInt(objSQLReader("sendEmail"))
                        _user.PushMessageCreate = CInt(objSQLReader("PushMessageCreate"))
                        _user.PushMessageEdit = CInt(objSQLReader("PushMessageEdit"))
                        _user.PushMessageAssign = CInt(objSQLReader("PushMessageAssign"))
                        _user.PushMessageClose = CInt(objSQLReader("PushMessageClose"))
                        _user.PushMessageEscalation = CInt(objSQLReader("PushMessageEscalation"))
                        If Not SupporterHash.ContainsKey(_user.UserID) Then
                            SupporterHash.Add(_user.UserID, _user)
                        End If
                    End If
                End While
            End If
            objSQLReader.Close()
            mySQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetSupporterForCategories>: " & ex.Message)
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            mySQLCommand.Dispose()
        End Try
        Return SupporterHash
    End Function

    ''' <summary>
    ''' Loads the users whose IDs appear in a comma-separated string and keys them by UserID. Unlike
    ''' the group parsing in GetSupporterArray, zero and negative numbers are kept; only tokens that
    ''' do not parse as integers are dropped.
    ''' </summary>
    Public Function GetSupporterForUserIDs(ByVal UserIDs As String) As Hashtable
        Dim mySQLCommand As OleDbCommand, objSQLReader As OleDbDataReader, SQLString As String
        Dim SupporterHash As New Hashtable
        mySQLCommand = New OleDbCommand
        Try
            Dim userIDList As New List(Of Integer)
            If Not String.IsNullOrWhiteSpace(UserIDs) Then
                For Each part In UserIDs.Split(","c)
                    Dim tmpUserID As Integer
                    If Integer.TryParse(part.Trim(), tmpUserID) Then
                        userIDList.Add(tmpUserID)
                    End If
                Next
            End If
            ' The inner join to hm_UserGroups means a user without any group membership is not
            ' returned, and DISTINCT folds multiple memberships into one row. When no ID parses,
            ' the clause becomes "IN ( )", which is not valid SQL. The command then fails, the
            ' error is logged, and an empty Hashtable is returned.
            SQLString = "SELECT DISTINCT hm_Users.user_id, hm_Users.name, hm_Users.email, hm_Users.language_type, hm_Users.sendEmail, " &
                " hm_Users.PushMessageCreate, hm_Users.PushMessageEdit, hm_Users.PushMessageAssign, hm_Users.PushMessageClose, hm_Users.PushMessageEscalation " &
                " FROM hm_UserGroups " &
                " INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id " &
                " WHERE block = 0 " &
                " AND hm_Users.Deleted <> 1 AND hm_Users.user_id IN ( " & String.Join(",", userIDList) & ")" &
                " ORDER BY name"
            mySQLCommand = New OleDbCommand(SQLString, sqlConn)

            If DEBUG_MODE Then WriteLog("DEBUG - <GetSupporterForUserIDs>: SQL: " & SQLString)

            objSQLReader = mySQLCommand.ExecuteReader()
            If objSQLReader.HasRows Then
                While (objSQLReader.Read())
                    If Not (IsDBNull(objSQLReader("name"))) Then
                        Dim _user As New User
                        _user.Email = objSQLReader("email").ToString
                        _user.Name = objSQLReader("name").ToString
                        _user.language_type = objSQLReader("language_type").ToString
                        _user.UserID = objSQLReader("user_id")
                        _user.sendmail = CInt(objSQLReader("sendEmail"))
                        _user.PushMessageCreate = CInt(objSQLReader("PushMessageCreate"))
                        _user.PushMessageEdit = CInt(objSQLReader("PushMessageEdit"))
                        _user.PushMessageAssign = CInt(objSQLReader("PushMessageAssign"))
                        _user.PushMessageClose = CInt(objSQLReader("PushMessageClose"))
                        _user.PushMessageEscalation = CInt(objSQLReader("PushMessageEscalation"))

                        If Not SupporterHash.ContainsKey(_user.UserID) Then
                            SupporterHash.Add(_user.UserID, _user)
                        End If

                    End If
                End While
            End If
            objSQLReader.Close()
            mySQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetSupporterForGroup>: " & ex.Message)
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            mySQLCommand.Dispose()
        End Try
        Return SupporterHash
    End Function

    ''' <summary>
    ''' Returns the creator of the second-newest event of a ticket, ignoring events whose
    ''' TicketStatusID is 3, 4, 5 or 13. For example, remaining events at 10:00, 09:00 and 08:00
    ''' yield the creator of the 09:00 event. With fewer than two such events, a new User with
    ''' default fields is returned.
    ''' </summary>
    Public Function GetUserForPreLastTicketevent(ByVal TicketID As Integer) As User
        Dim mySQLCommand As OleDbCommand, objSQLReader As OleDbDataReader, SQLString As String
        Dim User As New User
        mySQLCommand = New OleDbCommand
        Try

            ' LEFT JOIN keeps events whose creator has no hm_Users row; their user columns are
            ' null. EventDate is part of the DISTINCT list, so two events by the same user at
            ' different times stay separate rows.
            SQLString = "SELECT DISTINCT U.user_id, U.name, U.email, U.language_type, U.sendEmail, TE.EventDate , " &
                "U.PushMessageCreate, U.PushMessageEdit, U.PushMessageAssign, U.PushMessageClose, U.PushMessageEscalation " &
                "FROM hm_TicketEvent TE LEFT JOIN hm_Users U ON U.user_id = TE.CreateUserID " &
                "WHERE TE.TicketStatusID NOT IN (3,4,5,13) " &
                "AND TE.TicketID = " & TicketID &
                " ORDER BY EventDate DESC "
            mySQLCommand = New OleDbCommand(SQLString, sqlConn)

            If DEBUG_MODE Then WriteLog("DEBUG - <GetUserForPreLastTicketevent>: SQL: " & SQLString)

            objSQLReader = mySQLCommand.ExecuteReader()
            If objSQLReader.HasRows Then
                Dim i As Integer = 0
                While (objSQLReader.Read())
                    ' Only the row at index 1 is copied; the loop still reads every remaining row
                    ' before closing. A null creator at that row makes CInt throw. The catch then
                    ' logs it and returns a User filled only up to that point.
                    If i = 1 Then
                        User.Email = objSQLReader("email").ToString
                        User.Name = objSQLReader("name").ToString
                        User.language_type = objSQLReader("language_type").ToString
                        User.UserID = objSQLReader("user_id")
                        User.sendmail = CInt(objSQLReader("sendEmail"))
                        User.PushMessageCreate = CInt(objSQLReader("PushMessageCreate"))
                        User.PushMessageEdit = CInt(objSQLReader("PushMessageEdit"))
                        User.PushMessageAssign = CInt(objSQLReader("PushMessageAssign"))
                        User.PushMessageClose = CInt(objSQLReader("PushMessageClose"))
                        User.PushMessageEscalation = CInt(objSQLReader("PushMessageEscalation"))
                    End If
                    i += 1
                End While
            End If
            objSQLReader.Close()
            mySQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetUserForPreLastTicketevent>: " & ex.Message)
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            mySQLCommand.Dispose()
        End Try
        Return User
    End Function


End Module
