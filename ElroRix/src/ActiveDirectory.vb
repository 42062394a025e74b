Imports System.Data.OleDb
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices
Imports System.Text

Module ActiveDirectory
    ''' <summary>
    ''' Holds one person's data from either the directory search or the employee query, and writes
    ''' it into hm_Users, hm_Contacts and hm_Company. The list builders below fill the public
    ''' fields; UpdateUserData then calls createUser, UpdateUser, createContact and UpdateContact on
    ''' each instance. Every database method goes through the module-wide sqlConn and
    ''' CreateParamCommand.
    ''' </summary>
    Public Class UserData
        ''' <summary>
        ''' SQL date expression that is spliced as text into INSERT and UPDATE statements rather
        ''' than bound as a parameter, so it must stay a server-side expression; checkDBDate sets it
        ''' from DB_TYPE.
        ''' </summary>
        Private DBDate As String = "GETDATE()"
        Public ContactID As String
        Public UserID As String
        Public EmployeeID As String
        Public Name As String
        Public Givenname As String
        Public Username As String
        Public eMail As String
        Public Telefon As String
        Public Fax As String
        Public Handy As String
        Public PersonalNo As String
        Public Company As String
        Public Building As String
        Public Room As String
        Public Floor As String
        Public CostCenter As String
        Public Department As String
        ''' <summary>
        ''' Empty-string defaults keep string concatenation and parameter lists free of Nothing for
        ''' fields that a list builder may not set.
        ''' </summary>
        Public Description As String = ""
        ''' <summary>
        ''' String form of the directory object GUID. Empty means no GUID is known, and the lookups
        ''' then fall back to name and username matching.
        ''' </summary>
        Public ADGuid As String
        Public processed As Boolean = False
        ''' <summary>
        ''' 1 means active and 0 means inactive. A 0 soft-deletes the user in UpdateUser, stops
        ''' createContact from inserting, and is written to hm_Contacts.published by UpdateContact
        ''' only when ADGuid is not empty.
        ''' </summary>
        Public published As Integer = 1
        Public Surname As String = ""
        Public Prename As String = ""
        Public Salutation As String = ""
        Public Street As String = ""
        Public Plz As String = ""
        Public City As String = ""
        Public State As String = ""
        Public Country As String = ""
        Public LDAPGroups As Array
        Public ContactExist As Boolean
        Public makeUpdate As Boolean
        Public isError As Boolean
        ''' <summary>
        ''' Picks the date expression when the object is built, so DB_TYPE must already hold its
        ''' final value before any UserData is created.
        ''' </summary>
        Public Sub New()
            checkDBDate()
        End Sub
        Public Function checkDBDate() As Boolean
            ' "oci8" selects SYSDATE; any other value, including an empty DB_TYPE, selects
            ' GETDATE().
            If DB_TYPE = "oci8" Then
                DBDate = "SYSDATE"
            Else
                DBDate = "GETDATE()"
            End If
        End Function
        ''' <summary>
        ''' Produces the mail address followed by the display name in angle brackets, for example
        ''' "mail&lt;Surname, Givenname&gt;".
        ''' </summary>
        Public Overrides Function toString() As String
            Return eMail + "<" + Name + ">"
        End Function
        ''' <summary>
        ''' Finds a user_id in hm_Users by Username. It matches the exact value, or that value
        ''' followed by "@" and anything else. With Username "jdoe", both "jdoe" and "jdoe@domain"
        ''' match. Only the first returned row is read, and there is no ORDER BY. The result is 0
        ''' when no row matches or a query fails.
        ''' </summary>
        Private Function checkUsername(isDeleted As Boolean) As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpUserID As Integer = 0

            Dim sqlDel As String
            ' isDeleted switches between soft-deleted rows (Deleted = 1) and all other rows. Under
            ' SQL comparison rules, "Deleted <> 1" does not match rows whose Deleted is NULL.
            If isDeleted Then
                sqlDel = " Deleted = 1 "
            Else
                sqlDel = " Deleted <> 1 "
            End If
            Try
                ' The ? + '@%' expression builds the LIKE pattern on the server from the bound
                ' value, so the Username text never enters the SQL string itself.
                strSQL = "SELECT user_id FROM hm_Users WHERE " + sqlDel + " AND (username = ? OR username LIKE ? + '@%')"
                CreateSQLConnection()
                If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - checkUsername>: SQL:" + strSQL, True)
                ' OLE DB binds ? markers by position, so Username is passed twice: once for the
                ' equality test and once for the LIKE pattern.
                sqlCmd = CreateParamCommand(strSQL, Me.Username, Me.Username)
                sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                ' Read is called before HasRows is checked; with SingleRow behaviour at most the
                ' first row is ever examined.
                sqlrd.Read()
                If sqlrd.HasRows Then
                    If sqlrd("user_id") > 0 Then
                        tmpUserID = sqlrd("user_id")
                        If DEBUG_MODE Then WriteLog(" INFO - <ActiveDirectory - checkUsername>: Für den Benutzer [" + Me.Username + "] wurde die UserID [" + tmpUserID.ToString() + "] anhand des Benutzernamens ermittelt ", True)
                    Else
                        If DEBUG_MODE Then WriteLog(" INFO - <ActiveDirectory - checkUsername>: Für den Benutzer [" + Me.Username + "] konnte keine UserID ermittelt werden. ", True)
                    End If
                End If
                sqlrd.Close()
                sqlCmd.Dispose()
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - checkUsername>: " + ex.Message)
                sqlCmd.Dispose()
                checkUsername = 0
            End Try
            Return tmpUserID
        End Function
        ''' <summary>
        ''' Matches hm_Users.name against Me.Name. The list builders store Name in the form
        ''' "Surname, Givenname", so a stored name must use the same format to be found.
        ''' </summary>
        Private Function getUserIDByName(isDeleted As Boolean) As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpUserID As Integer = 0

            Dim sqlDel As String
            If isDeleted Then
                sqlDel = " Deleted = 1 "
            Else
                sqlDel = " Deleted <> 1 "
            End If
            Try
                strSQL = "SELECT user_id FROM hm_Users WHERE " + sqlDel + " AND name = ?"
                CreateSQLConnection()
                If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getUserIDByName>: SQL:" + strSQL, True)
                sqlCmd = CreateParamCommand(strSQL, Me.Name)
                sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                sqlrd.Read()
                If sqlrd.HasRows Then
                    If sqlrd("user_id") > 0 Then
                        tmpUserID = sqlrd("user_id")
                        If DEBUG_MODE Then WriteLog(" INFO - <ActiveDirectory - getUserIDByName>: Für den Benutzer [" + Me.Name + "] wurde die UserID [" + tmpUserID.ToString() + "] anhand des Namens ermittelt ", True)
                    Else
                        If DEBUG_MODE Then WriteLog(" INFO - <ActiveDirectory - getUserIDByName>: Für den Benutzer [" + Me.Name + "] konnte keine UserID ermittelt werden. ", True)
                    End If
                End If
                sqlrd.Close()
                sqlCmd.Dispose()
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - getUserIDByName>: " + ex.Message)
                sqlCmd.Dispose()
                getUserIDByName = 0
            End Try
            Return tmpUserID
        End Function
        ''' <summary>
        ''' Resolves the user in three stages, each run only while the result is still 0: by ADGuid,
        ''' then by display name (getUserIDByName), then by username (checkUsername). The same
        ''' isDeleted filter applies to all three, and the first non-zero user_id wins.
        ''' </summary>
        Private Function getUserIDByGuid(isDeleted As Boolean) As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpUserID As Integer = 0

            Dim sqlDel As String
            If isDeleted Then
                sqlDel = " Deleted = 1 "
            Else
                sqlDel = " Deleted <> 1 "
            End If
            Try
                ' An empty ADGuid only skips the GUID query; the name and username fallbacks below
                ' still run.
                If Me.ADGuid <> "" Then
                    strSQL = "SELECT user_id FROM hm_Users WHERE " + sqlDel + " AND ADGuid = ?"
                    CreateSQLConnection()
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getUserIDByGuid>: SQL:" + strSQL, True)
                    sqlCmd = CreateParamCommand(strSQL, Me.ADGuid)
                    sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                    sqlrd.Read()
                    If sqlrd.HasRows Then
                        If sqlrd("user_id") > 0 Then
                            tmpUserID = sqlrd("user_id")
                            If DEBUG_MODE Then WriteLog(" INFO - <ActiveDirectory - getUserIDByGuid>: Es wurde die UserID [" + tmpUserID.ToString() + "] anhand der GUID [" + Me.ADGuid + "] ermittelt", True)
                        End If
                    End If
                    sqlrd.Close()
                    sqlCmd.Dispose()
                Else
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getUserIDByGuid>: Keine ADGuid für User ermittelt... ", True)
                End If
                ' Reached when the GUID stage found nothing or was skipped.
                If tmpUserID = 0 Then
                    tmpUserID = getUserIDByName(isDeleted)
                    If DEBUG_MODE AndAlso tmpUserID > 0 Then
                        WriteLog(" DEBUG - <ActiveDirectory - getUserIDByGuid>: UserID [" + CStr(tmpUserID) + "] anhand des Benutzernamens [" + Me.Name + "] ermittelt. ", True)
                    End If
                End If
                If tmpUserID = 0 Then
                    tmpUserID = checkUsername(isDeleted)
                    If DEBUG_MODE AndAlso tmpUserID > 0 Then
                        WriteLog(" DEBUG - <ActiveDirectory - getUserIDByGuid>: UserID [" + CStr(tmpUserID) + "] anhand des Usernames ermittelt. ", True)
                    End If
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - getUserIDByGuid>: " + ex.Message)
                sqlCmd.Dispose()
                getUserIDByGuid = 0
            End Try
            Return tmpUserID
        End Function
        ''' <summary>
        ''' Looks up a published contact. When eMail is set and checkWitheMail is true, it matches
        ''' name and email; otherwise it matches name only. If that finds nothing, eMail is set and
        ''' notAgain is false, it calls itself once with (False, True), which is a name-only search
        ''' that cannot recurse again. So recursion never goes deeper than one level.
        ''' </summary>
        Private Function checkContactName(checkWitheMail As Boolean, notAgain As Boolean) As Integer
            Dim strSQL As String
            Dim sqlParams() As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            ' Declared as String holding "0"; comparisons with 0 and the Integer return value
            ' convert it numerically.
            Dim tmpContactID As String = 0
            Try
                If Me.eMail <> "" And checkWitheMail Then
                    ' Both values are bound positionally, in the same order as the two ? markers.
                    strSQL = "SELECT contact_id FROM hm_Contacts WHERE name = ? AND email = ? AND published = 1"
                    sqlParams = {Me.Name, Me.eMail}
                Else
                    strSQL = "SELECT contact_id FROM hm_Contacts WHERE published = 1 AND name = ?"
                    sqlParams = {Me.Name}
                End If
                CreateSQLConnection()
                If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - checkContactName>: SQL:" + strSQL, True)
                ' The String array is passed straight into CreateParamCommand's ParamArray, so one
                ' call serves both the one-parameter and the two-parameter query.
                sqlCmd = CreateParamCommand(strSQL, sqlParams)
                sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                sqlrd.Read()
                If sqlrd.HasRows Then
                    If sqlrd("contact_id") > 0 Then
                        tmpContactID = sqlrd("contact_id")
                        If DEBUG_MODE Then
                            If Me.eMail <> "" And checkWitheMail Then
                                WriteLog(" INFO - <ActiveDirectory - checkContactName>:  ContactID [" + tmpContactID.ToString() + "] anhand des Namens [" + Me.Name + "] und der Mailadresse [" + Me.eMail + "] ermittelt ", True)
                            Else
                                WriteLog(" INFO - <ActiveDirectory - checkContactName>:  ContactID [" + tmpContactID.ToString() + "] anhand des Namens [" + Me.Name + "] ermittelt", True)
                            End If
                        End If
                    End If
                End If
                sqlrd.Close()
                sqlCmd.Dispose()
                ' The inner call returns here, which keeps the fallback to a single extra query.
                If notAgain Then Return tmpContactID
                ' Example: for a contact whose email was changed, the name+email query returns
                ' nothing, and the name-only retry still finds the published row with the same
                ' name.
                If tmpContactID = 0 And Me.eMail <> "" Then
                    tmpContactID = checkContactName(False, True)
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - checkContactName>: " + ex.Message)
                sqlCmd.Dispose()
                checkContactName = 0
            End Try
            Return tmpContactID
        End Function

        ''' <summary>
        ''' Resolves the contact for this person: first by ADGuid in hm_Contacts, and if that yields
        ''' nothing, by checkContactName(True, False), which tries name+email and then name only.
        ''' The result is 0 when all attempts fail.
        ''' </summary>
        Private Function getContactIDbyGuid() As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpContactID As String = 0
            Try
                If Me.ADGuid <> "" Then
                    ' Unlike the name lookups, this query has no published filter, so a contact
                    ' that was unpublished earlier is still found by its GUID and can be updated.
                    strSQL = "SELECT contact_id FROM hm_Contacts WHERE ADGuid = ?"
                    CreateSQLConnection()
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getContactIDbyGuid>: SQL:" + strSQL, True)
                    sqlCmd = CreateParamCommand(strSQL, Me.ADGuid)
                    sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                    sqlrd.Read()
                    If sqlrd.HasRows Then
                        If sqlrd("contact_id") > 0 Then
                            tmpContactID = sqlrd("contact_id")
                            If DEBUG_MODE Then
                                WriteLog(" INFO - <ActiveDirectory - getContactIDbyGuid>: contact_id [" + tmpContactID.ToString() + "] ", True)
                            End If
                        End If
                    End If
                    sqlrd.Close()
                    sqlCmd.Dispose()
                Else
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getContactIDbyGuid>: Keine ADGuid für User ermittelt... ", True)
                End If
                If tmpContactID = 0 Then
                    tmpContactID = checkContactName(True, False)
                    ' tmpContactID is a String here; the AndAlso converts it to Boolean, so any
                    ' non-zero ID counts as found.
                    If DEBUG_MODE AndAlso tmpContactID Then
                        WriteLog(" DEBUG - <ActiveDirectory - getContactIDbyGuid>: ContactID [" + tmpContactID.ToString() + "] anhand des Namens und / oder Mailadresse ermittelt ", True)
                    End If
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - getContactIDbyGuid>: " + ex.Message)
                sqlCmd.Dispose()
                getContactIDbyGuid = 0
            End Try
            Return tmpContactID
        End Function
        ''' <summary>
        ''' Finds or creates the hm_Company row named by Company and returns its CompanyID. An empty
        ''' Company returns 0 without touching the table. After an insert, the same SELECT is run
        ''' again to obtain the generated ID, rather than reading an identity value through the
        ''' driver.
        ''' </summary>
        Private Function storeCompany() As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpCompanyID As String = 0
            Dim tmpStatus As Integer
            Try
                If Me.Company <> "" Then
                    ' Rows with Deleted NULL or 0 count as live; a company marked deleted is
                    ' therefore not reused and a new row is inserted instead.
                    strSQL = "SELECT CompanyID FROM hm_Company WHERE (Deleted IS NULL OR Deleted = 0 ) AND Company = ?"
                    CreateSQLConnection()
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - storeCompany>: SQL:" + strSQL, True)
                    sqlCmd = CreateParamCommand(strSQL, Me.Company)
                    sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                    sqlrd.Read()
                    If sqlrd.HasRows Then
                        If sqlrd("CompanyID") > 0 Then
                            tmpCompanyID = sqlrd("CompanyID")
                            If DEBUG_MODE Then
                                WriteLog(" INFO - <ActiveDirectory - storeCompany>: CompanyID [" + tmpCompanyID.ToString() + "] ", True)
                            End If
                        End If
                    End If
                    sqlrd.Close()
                    sqlCmd.Dispose()
                    ' Reached only when no live row exists. The inserted row leaves Deleted unset,
                    ' so the re-select finds it only if that column defaults to NULL or 0.
                    If tmpCompanyID = 0 Then
                        strSQL = "INSERT INTO hm_Company (Company) VALUES (?)"
                        If DEBUG_MODE Then WriteLog("DEBUG  <ActiveDirectory - storeCompany> SQL:  " + strSQL)
                        sqlCmd = CreateParamCommand(strSQL, Me.Company)
                        tmpStatus = sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        ' ExecuteNonQuery returns the affected row count; any non-zero count
                        ' triggers the re-read of the new ID.
                        If tmpStatus Then
                            strSQL = "SELECT CompanyID FROM hm_Company WHERE (Deleted IS NULL OR Deleted = 0 ) AND Company = ?"
                            CreateSQLConnection()
                            If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - storeCompany>: SQL:" + strSQL, True)
                            sqlCmd = CreateParamCommand(strSQL, Me.Company)
                            sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                            sqlrd.Read()
                            If sqlrd.HasRows Then
                                If sqlrd("CompanyID") > 0 Then
                                    tmpCompanyID = sqlrd("CompanyID")
                                    If DEBUG_MODE Then
                                        WriteLog(" INFO - <ActiveDirectory - storeCompany>: CompanyID [" + tmpCompanyID.ToString() + "] ", True)
                                    End If
                                End If
                            End If
                            sqlrd.Close()
                            sqlCmd.Dispose()
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteLog("Fehler in <storeCompany>: " + ex.Message)
                sqlCmd.Dispose()
                storeCompany = 0
            End Try
            Return tmpCompanyID
        End Function
        ''' <summary>
        ''' Updates an existing, non-deleted hm_Users row found through the GUID, name and username
        ''' cascade; it never inserts. A user who is no longer active gets Deleted = 1, after which
        ''' this method no longer finds them, and only createUser's reactivation path brings them
        ''' back.
        ''' </summary>
        Public Function UpdateUser() As Boolean
            Dim strSQL As String
            Dim sqlParams As New List(Of String)
            Dim sqlCmd As New OleDbCommand
            Try
                If DEBUG_MODE Then WriteLog("DEBUG  Beginne Benutzerupdate von [" + Me.Name + "] ")
                Dim tmpUserID As Integer = getUserIDByGuid(False)
                CreateSQLConnection()
                If tmpUserID > 0 Then
                    ' Without a GUID only name and email are written, so username and ADGuid stay
                    ' as stored. With a GUID, the row is also rebound to that GUID and to the
                    ' current Username.
                    If Me.ADGuid = "" Then
                        strSQL = "UPDATE hm_Users SET name = ?, email = ?"
                        sqlParams.AddRange({Me.Name, Me.eMail})
                    Else
                        strSQL = "UPDATE hm_Users SET name = ?, email = ?, ADGuid = ?, username = ?"
                        sqlParams.AddRange({Me.Name, Me.eMail, Me.ADGuid, Me.Username})
                    End If
                    ' Soft-deletes the user by extending the SET list; the parameter list is
                    ' unchanged because this part has no ? marker.
                    If Me.published = 0 Then
                        strSQL = strSQL + ", Deleted = 1  "
                        WriteLog("Benutzer  " + Me.Name + " (Username [" + Me.Username + "], UserID [" + CStr(tmpUserID) + "] ) wurde deaktiviert weil er im LDAP oder Asset.Desk als nicht-Aktiv markiert ist.")
                    End If
                    ' tmpUserID is an Integer, so the spliced WHERE value can only be a number.
                    strSQL = strSQL + " WHERE user_id =  " + CStr(tmpUserID)
                    If DEBUG_MODE Then WriteLog("DEBUG  <ActiveDirectory - UpdateUser> SQL:  " + strSQL)
                    ' The parameter order name, email[, ADGuid, username] must match the order of
                    ' the ? markers in strSQL.
                    sqlCmd = CreateParamCommand(strSQL, sqlParams.ToArray())
                    Dim tmpStatus As Integer = sqlCmd.ExecuteNonQuery()
                    sqlCmd.Dispose()
                    If tmpStatus Then
                        WriteLog("Benutzer  " + Me.Name + " (Username [" + Me.Username + "], UserID [" + CStr(tmpUserID) + "] ) wurde aktualisiert.")
                    Else
                        WriteLog("Benutzer  " + Me.Name + " (Username [" + Me.Username + "],  UserID [" + CStr(tmpUserID) + "]) konnte nicht aktualisiert werden.")
                    End If
                Else
                    WriteLog("Benutzer  " + Me.Name + " ((Username [" + Me.Username + "]) wurde nicht gefunden.")
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - UpdateUser>: " + ex.Message)
                sqlCmd.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Updates the hm_Contacts row found by getContactIDbyGuid; it never inserts. The fixed
        ''' columns are always written. Further columns are added only when UPDATEFIELDS names them.
        ''' When ASSETDESK is set and the update touched a row, the contact is also linked to its
        ''' employee record.
        ''' </summary>
        Public Function UpdateContact() As Boolean
            Dim strSQL As String
            Dim sqlParams As New List(Of String)
            Dim sqlCmd As New OleDbCommand
            Try
                If DEBUG_MODE Then WriteLog("DEBUG  Beginne Kontaktupdate von [" + Me.Name + "] ")
                ' Runs before the connection call, because getContactIDbyGuid and the helpers it
                ' calls open the connection themselves.
                Dim tmpContactID As Integer = getContactIDbyGuid()
                CreateSQLConnection()
                If tmpContactID > 0 Then
                    ' Called even when "companyid" is absent from UPDATEFIELDS, so a missing
                    ' company row is still created as a side effect.
                    Dim tmpCompany As Integer = storeCompany()
                    ' Updated takes the spliced date expression; every other value in this fixed
                    ' part is bound positionally through sqlParams.
                    strSQL = "UPDATE hm_Contacts SET name = ?, email = ?, Surname = ?, Prename = ?, Salutation = ?, Updated = " + Me.DBDate
                    sqlParams.AddRange({Me.Name, Me.eMail, Me.Surname, Me.Prename, Me.Salutation})
                    ' ADGuid and published are written only for records that carry a GUID. Records
                    ' from the employee query have ADGuid cleared, so their contact's published
                    ' flag is left unchanged here.
                    If Me.ADGuid <> "" Then
                        strSQL = strSQL + ", ADGuid = ?, published = " + CStr(Me.published)
                        sqlParams.Add(Me.ADGuid)
                        If Me.published = 0 Then
                            WriteLog("Kontakt  " + Me.Name + " (" + CStr(tmpContactID) + ") wird deaktiviert, da der UserAcount im AD oder Asset.Desk deaktiviert ist.")
                        End If
                    End If
                    ' InStr is a substring test on the configuration string. Example: with
                    ' UPDATEFIELDS "phone,fax,address" this adds phone, fax, street, plz, city,
                    ' state and country, which makes 5 fixed parameters plus 7 = 12, or 13 with a
                    ' GUID.
                    If InStr(UPDATEFIELDS, "phone") > 0 Then
                        strSQL = strSQL + ", phone = ?"
                        sqlParams.Add(Me.Telefon)
                    End If
                    ' Being a substring test, "mobile" in UPDATEFIELDS also satisfies the "mobil"
                    ' check.
                    If InStr(UPDATEFIELDS, "mobil") > 0 Then
                        strSQL = strSQL + ", mobil = ?"
                        sqlParams.Add(Me.Handy)
                    End If
                    If InStr(UPDATEFIELDS, "fax") > 0 Then
                        strSQL = strSQL + ", fax = ?"
                        sqlParams.Add(Me.Fax)
                    End If
                    ' companyID is spliced as a number from storeCompany; an empty Company
                    ' therefore writes 0.
                    If InStr(UPDATEFIELDS, "companyid") > 0 Then strSQL = strSQL + ", companyID = " + CStr(tmpCompany)
                    If InStr(UPDATEFIELDS, "room") > 0 Then
                        strSQL = strSQL + ", room = ?"
                        sqlParams.Add(Me.Room)
                    End If
                    If InStr(UPDATEFIELDS, "department") > 0 Then
                        strSQL = strSQL + ", department = ?"
                        sqlParams.Add(Me.Department)
                    End If
                    If InStr(UPDATEFIELDS, "address") > 0 Then
                        strSQL = strSQL + ", street = ?"
                        sqlParams.Add(Me.Street)
                        strSQL = strSQL + ", plz = ?"
                        sqlParams.Add(Me.Plz)
                        strSQL = strSQL + ", city = ?"
                        sqlParams.Add(Me.City)
                        strSQL = strSQL + ", state = ?"
                        sqlParams.Add(Me.State)
                        strSQL = strSQL + ", country = ?"
                        sqlParams.Add(Me.Country)
                    End If
                    If InStr(UPDATEFIELDS, "costcenter") > 0 Then
                        strSQL = strSQL + ", CostCenter = ?"
                        sqlParams.Add(Me.CostCenter)
                    End If
                    If InStr(UPDATEFIELDS, "description") > 0 Then
                        strSQL = strSQL + ", misc = ?"
                        sqlParams.Add(Me.Description)
                    End If
                    ' Each sqlParams.Add above sits next to the fragment that adds its ? marker,
                    ' so the two lists stay in the same order; keep that pairing when adding
                    ' columns.
                    strSQL = strSQL + " WHERE contact_id = " + CStr(tmpContactID)
                    If DEBUG_MODE Then WriteLog("DEBUG  <ActiveDirectory - UpdateContact> SQL:  " + strSQL)
                    sqlCmd = CreateParamCommand(strSQL, sqlParams.ToArray())
                    Dim tmpStatus As Integer = sqlCmd.ExecuteNonQuery()
                    sqlCmd.Dispose()
                    If tmpStatus Then
                        WriteLog("Kontakt  " + Me.Name + " (" + CStr(tmpContactID) + ") wurde aktualisiert.")
                        If ASSETDESK Then
                            ' An EmployeeID that converts to zero is resolved from the contact's
                            ' GUID or its name and mail address, and the resolved value is stored
                            ' back in the object.
                            If Me.EmployeeID = "" Or CInt(Me.EmployeeID) = 0 Then
                                Me.EmployeeID = ElroRix.ActiveDirectory.getEmployeeIDForContact(tmpContactID)
                            End If
                            ' EmployeeID is a String; the comparison with 0 converts it
                            ' numerically.
                            If Me.EmployeeID > 0 Then
                                ElroRix.ActiveDirectory.connectContatctToEmployee(tmpContactID, Me.EmployeeID)
                            End If
                        End If
                    Else
                        WriteLog("Kontakt  " + Me.Name + " (" + CStr(tmpContactID) + ") konnte nicht aktualisiert werden.")
                    End If
                Else
                    WriteLog("Kontakt  " + Me.Name + " wurde nicht gefunden.")
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - UpdateContact>: " + ex.Message)
                sqlCmd.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Makes sure an active hm_Users row exists for Username and returns its user_id, or 0.
        ''' Order of checks: an active user is reused as-is; a soft-deleted one is reactivated with
        ''' the current email and GUID; otherwise a new row is inserted. New and reactivated users
        ''' get the default group, and in every successful case the first published, unlinked
        ''' contact with the same name is attached.
        ''' </summary>
        Public Function createUser() As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim sqlrd As OleDbDataReader
            Dim tmpUserID As Integer
            Dim tmpContactID As Integer = 0
            Dim userIsNew As Boolean = False
            Try
                If DEBUG_MODE Then WriteLog("DEBUG  Beginne Benutzeranlage von [" + Me.Name + "] ")
                ' Only active rows are considered here; soft-deleted ones are handled in the
                ' branch below.
                tmpUserID = checkUsername(False)
                CreateSQLConnection()
                If tmpUserID = 0 Then
                    If DEBUG_MODE Then WriteLog("DEBUG  <ActiveDirectory - createUser> Import von Benutzer " + Me.Name + " wird gestartet...", True)
                    ' Looks among soft-deleted rows, so a returning person gets their old user_id
                    ' back instead of a duplicate account.
                    tmpUserID = checkUsername(True)
                    If tmpUserID > 0 Then
                        strSQL = "UPDATE hm_Users SET Deleted = 0, email = ?, ADGuid = ? WHERE user_id = " + CStr(tmpUserID)
                        sqlCmd = CreateParamCommand(strSQL, Me.eMail, Me.ADGuid)
                        Dim tmpStatus As Integer = sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        If tmpStatus Then
                            WriteLog("Benutzer " + Me.Name + " (" + Me.Username + ", [" + CStr(tmpUserID) + "] ) wurde reaktiviert...")
                        Else
                            WriteLog("FEHLER - Benutzer " + Me.Name + " (" + Me.Username + ", [" + CStr(tmpUserID) + "] ) konnte nicht reaktiviert werden...")
                        End If
                    Else
                        ' The new user gets language 'de', is not blocked, has sendEmail and
                        ' changePW set, and registerDate comes from the spliced date expression.
                        ' The five ? markers take name, username, password, email and ADGuid in
                        ' that order.
                        strSQL = "INSERT INTO hm_Users (name, username, password, email, language_type, registerDate, block, sendEmail, Deleted, changePW, ADGuid ) VALUES (?, ? ,? ,? ,'de', " + Me.DBDate + " , 0,  1 , 0, 1, ?)"
                        If DEBUG_MODE Then WriteLog("DEBUG  <createUser> Benutzer anlegen: SQL:  " + strSQL)
                        ' The password is MD5StringHash of a freshly generated GUID, so the
                        ' initial password is a random value that nobody is given; changePW = 1 is
                        ' stored with it.
                        sqlCmd = CreateParamCommand(strSQL, Me.Name, Me.Username, MD5StringHash(Guid.NewGuid().ToString()), Me.eMail, Me.ADGuid)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        ' The ID of the new row is read back by username instead of checking the
                        ' affected row count.
                        tmpUserID = checkUsername(False)
                        If tmpUserID Then
                            WriteLog("Neuer Benutzer " + Me.Name + " (" + Me.Username + ", [" + CStr(tmpUserID) + "] ) wurde angelegt.")
                        Else
                            WriteLog("Neuer Benutzer " + Me.Name + " (" + Me.Username + ") konnte nicht angelegt werden.")
                        End If
                    End If
                    ' Set for both reactivated and newly inserted users, so both receive the
                    ' DEFAULTUSERGROUP membership below.
                    userIsNew = True
                End If
                If tmpUserID > 0 Then
                    If userIsNew Then
                        ' Both values are numbers spliced directly, so no parameters are needed.
                        strSQL = "INSERT INTO hm_UserGroups (user_id, group_id) VALUES (" + CStr(tmpUserID) + ", " + CStr(DEFAULTUSERGROUP) + ")"
                        If DEBUG_MODE Then WriteLog("DEBUG  <ActiveDirectory - createUser> Benutzer anlegen: SQL:  " + strSQL)
                        sqlCmd = New OleDbCommand(strSQL, sqlConn)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                    End If
                    ' Only contacts with no user link (user_id NULL or 0) are candidates, so a
                    ' contact already bound to another user is not taken over here.
                    strSQL = "SELECT contact_id FROM hm_Contacts WHERE name = ? AND published = 1 AND (user_id IS NULL OR user_id = 0)"
                    CreateSQLConnection()
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - createUser>: SQL:" + strSQL, True)
                    sqlCmd = CreateParamCommand(strSQL, Me.Name)
                    sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                    sqlrd.Read()
                    If sqlrd.HasRows Then
                        If sqlrd("contact_id") > 0 Then
                            tmpContactID = sqlrd("contact_id")
                        End If
                    End If
                    sqlrd.Close()
                    sqlCmd.Dispose()
                    ' tmpContactID is 0 when no candidate exists; any non-zero value converts to
                    ' True.
                    If tmpContactID Then
                        strSQL = "UPDATE hm_contacts SET user_id = " + CStr(tmpUserID) + " WHERE contact_id = " + CStr(tmpContactID)
                        sqlCmd = New OleDbCommand(strSQL, sqlConn)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        If DEBUG_MODE Then WriteLog(" DEBUG - <createUser>: Verknüpfung mit Kontakt [" + tmpContactID.ToString() + "] ")
                    Else
                        If DEBUG_MODE Then WriteLog(" DEBUG - <createUser>: Kein Kontakt für Benutzer [" + Me.Name + "] gefunden ", True)
                    End If
                End If
            Catch ex As Exception
                WriteLog("Fehler in <createUser>: " + ex.Message)
                sqlCmd.Dispose()
            End Try
            createUser = tmpUserID
        End Function
        ''' <summary>
        ''' Makes sure a published hm_Contacts row exists for this person and returns its
        ''' contact_id, or 0. It resolves the user and contact first, creates the company row,
        ''' inserts the contact only if none exists and the person is active, and then binds the
        ''' contact to the user so that this user is linked to no other contact.
        ''' </summary>
        Public Function createContact() As Integer
            Dim strSQL As String
            Dim sqlCmd As New OleDbCommand
            Dim tmpUserID As Integer
            Dim tmpContactID As Integer = 0
            Try
                If DEBUG_MODE Then WriteLog("DEBUG  Beginne Kontaktanlage von [" + Me.Name + "] ")
                'Auf vorhandene UserID prüfen:
                tmpUserID = getUserIDByGuid(False)
                ' Runs the contact lookup before any insert, so a contact found by GUID,
                ' name+email or name alone is reused rather than duplicated.
                tmpContactID = getContactIDbyGuid()
                Dim tmpCompany As Integer = storeCompany()
                CreateSQLConnection()
                If tmpContactID <= 0 Then
                    ' Inactive people are not inserted, but an existing contact found above still
                    ' goes through the user link below.
                    If Me.published = 0 Then
                        WriteLog("Neuer Kontakt " + Me.Name + " (<" + Me.eMail + ">, [" + CStr(tmpContactID) + "] ) wurde nicht angelegt, da AD-Account deaktiviert ist.")
                    Else
                        ' The 17 ? markers are bound in order to Name, Fax, Telefon, eMail, Handy,
                        ' PersonalNo, Company, Building, Room, Floor, CostCenter, Description,
                        ' Department, ADGuid, Surname, Prename and Salutation. user_id, the two
                        ' dates and companyid are spliced as numbers or expressions. When no user
                        ' exists, user_id is stored as 0.
                        strSQL = "INSERT INTO hm_Contacts (name, fax, phone, " +
                                " email, mobil, user_id, published, created, updated, " +
                                " important, personalno, company, building, " +
                                " room, floor, costcenter, misc, " +
                                " department, companyid, ADGuid, Surname, Prename, Salutation) " +
                                " VALUES (?, ?, ?, " +
                                " ?, ?, " + CStr(tmpUserID) + ", 1, " + Me.DBDate + "," + Me.DBDate + ", " +
                                " 0, ?, ?, ?, " +
                                " ?, ?, ?, ?, " +
                                "?, " + CStr(tmpCompany) + ", ?, ?, ?, ?)"
                        If DEBUG_MODE Then WriteLog("Kontakt anlegen: SQL:  " + strSQL)
                        sqlCmd = CreateParamCommand(strSQL, Me.Name, Me.Fax, Me.Telefon, Me.eMail, Me.Handy, Me.PersonalNo, Me.Company, Me.Building, Me.Room, Me.Floor, Me.CostCenter, Me.Description, Me.Department, Me.ADGuid, Me.Surname, Me.Prename, Me.Salutation)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        ' The new contact_id is read back with the same name+email, then
                        ' name-only, lookup used elsewhere.
                        tmpContactID = checkContactName(True, False)
                        WriteLog("Neuer Kontakt " + Me.Name + " (<" + Me.eMail + ">, [" + CStr(tmpContactID) + "] ) wurde angelegt.")
                    End If
                End If
                ' Linking happens only when both a contact and a user are known.
                If tmpContactID > 0 And tmpUserID > 0 Then
                    If ASSETDESK Then
                        If Me.EmployeeID = "" Or CInt(Me.EmployeeID) = 0 Then
                            Me.EmployeeID = getEmployeeIDForContact(tmpContactID)
                        End If
                        If Me.EmployeeID > 0 Then
                            connectContatctToEmployee(tmpContactID, Me.EmployeeID)
                        End If
                    End If
                    ' First clears this user_id from every other contact, then sets it on this
                    ' one, so afterwards exactly this contact points to the user. Reversing the
                    ' two statements would detach the contact just linked.
                    strSQL = "UPDATE hm_Contacts SET user_id = 0 WHERE user_id = " + CStr(tmpUserID) + " AND contact_id <> " + CStr(tmpContactID)
                    sqlCmd = New OleDbCommand(strSQL, sqlConn)
                    sqlCmd.ExecuteNonQuery()
                    sqlCmd.Dispose()
                    strSQL = "UPDATE hm_Contacts SET user_id = " + CStr(tmpUserID) + " WHERE contact_id = " + CStr(tmpContactID)
                    sqlCmd = New OleDbCommand(strSQL, sqlConn)
                    sqlCmd.ExecuteNonQuery()
                    sqlCmd.Dispose()
                    If DEBUG_MODE Then WriteLog("<ActiveDirectory - createUser>: Kontakt  " + Me.Name + " [" + CStr(tmpContactID) + "] wurde mit Benutzer [" + CStr(tmpUserID) + "] verknüpft ", True)
                End If
            Catch ex As Exception
                WriteLog("Fehler in <ActiveDirectory - createContact>: " + ex.Message)
                sqlCmd.Dispose()
            End Try
            Return tmpContactID
        End Function
    End Class
    ''' <summary>
    ''' Returns the EmployeeID for a contact, or 0. It first joins the contact's NativeGUID to
    ''' Employee.ADguid. If that finds nothing, it requires both an equal email and "Name, Prename"
    ''' equal to the contact name. Errors also yield 0.
    ''' </summary>
    Public Function getEmployeeIDForContact(ContactID As Integer) As Integer
        Dim strSQL As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlrd As OleDbDataReader
        Dim tmpEmployeeID As Integer = 0
        Try
            ' ContactID is an Integer, quoted as a string literal and left for the server to
            ' compare with contact_id.
            strSQL = "SELECT E.EmployeeID FROM hm_Contacts C LEFT JOIN Employee E ON C.NativeGUID = E.ADguid WHERE E.EmployeeID IS NOT NULL AND E.ADguid IS NOT NULL AND C.contact_id = '" + CStr(ContactID) + "'"
            CreateSQLConnection()
            If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - storeCompany>: SQL:" + strSQL, True)
            sqlCmd = New OleDbCommand(strSQL, sqlConn)
            sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            sqlrd.Read()
            If sqlrd.HasRows Then
                If sqlrd("EmployeeID") > 0 Then
                    tmpEmployeeID = sqlrd("EmployeeID")
                    If DEBUG_MODE Then
                        WriteLog(" INFO - <ActiveDirectory - getEmployeeIDForContact>: EmployeeID Anhand GUID [" + tmpEmployeeID.ToString() + "] ", True)
                    End If
                End If
            End If
            ' The first reader is closed before the second query runs on the same shared
            ' connection.
            If tmpEmployeeID = 0 Then
                sqlrd.Close()
                ' Example: an Employee row with Name "Doe", Prename "Jane" and the same email
                ' matches a contact named "Doe, Jane", which is the name format the list builders
                ' produce.
                strSQL = "SELECT E.EmployeeID FROM Employee E INNER JOIN hm_Contacts C ON E.Email = c.email AND E.Name + ', ' + E.Prename = C.name WHERE  C.contact_id = '" + CStr(ContactID) + "'"
                CreateSQLConnection()
                If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getEmployeeIDForContact>: SQL:" + strSQL, True)
                sqlCmd = New OleDbCommand(strSQL, sqlConn)
                sqlrd = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                sqlrd.Read()
                If sqlrd.HasRows Then
                    If sqlrd("EmployeeID") > 0 Then
                        tmpEmployeeID = sqlrd("EmployeeID")
                        If DEBUG_MODE Then
                            WriteLog(" INFO - <ActiveDirectory - getEmployeeIDForContact>: EmployeeID anhand Name, Vorname und Mailadresse [" + tmpEmployeeID.ToString() + "] ", True)
                        End If
                    End If
                End If
            End If
            sqlrd.Close()
            sqlCmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - getEmployeeIDForContact>: " + ex.Message)
            tmpEmployeeID = 0
        End Try
        Return tmpEmployeeID
    End Function
    ''' <summary>
    ''' Links a contact to an employee in hm_ContactToEmployee by deleting any matching pair and
    ''' inserting it again with Published = 1, so repeated calls leave one row per pair. It uses
    ''' sqlConn without opening it, so a caller must have opened the connection first. The result is
    ''' the insert's row count converted to Boolean; when either ID is not positive, nothing runs
    ''' and the result is False.
    ''' </summary>
    Public Function connectContatctToEmployee(ContactID As Integer, EmployeeID As Integer) As Boolean
        Dim strSQL As String
        Dim sqlCmd As New OleDbCommand
        Dim tmpStatus As Integer = 0
        Try
            If ContactID > 0 And EmployeeID > 0 Then
                strSQL = "DELETE FROM hm_ContactToEmployee WHERE ContactID = " + CStr(ContactID) + " AND EmployeeID = " + CStr(EmployeeID)
                sqlCmd = New OleDbCommand(strSQL, sqlConn)
                tmpStatus = sqlCmd.ExecuteNonQuery()
                sqlCmd.Dispose()
                strSQL = "INSERT INTO hm_ContactToEmployee (ContactID, EmployeeID, Published) VALUES (" + CStr(ContactID) + "," + CStr(EmployeeID) + ", 1)"
                sqlCmd = New OleDbCommand(strSQL, sqlConn)
                tmpStatus = sqlCmd.ExecuteNonQuery()
                sqlCmd.Dispose()
            End If
            If DEBUG_MODE Then
                If tmpStatus <> 0 Then
                    WriteLog(" INFO - <ActiveDirectory - connectContatctToEmployee>: Mitarbeiter [" + EmployeeID.ToString() + "] und Kontakt [" + ContactID.ToString() + "] verknüpft  ", True)
                Else
                    WriteLog(" INFO - <ActiveDirectory - connectContatctToEmployee>: Mitarbeiter [" + EmployeeID.ToString() + "] und Kontakt [" + ContactID.ToString() + "] konnten nicht verknüpft werden", True)
                End If
            End If
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - connectContatctToEmployee>: " + ex.Message)
            EmployeeID = 0
        End Try
        Return tmpStatus
    End Function
    ''' <summary>
    ''' Scheduled import entry point. It does work only when the current DayOfWeek digit (0 = Sunday
    ''' to 6 = Saturday) appears in SERVICEIMPORTDAYS, for example "12345" for Monday to Friday, and
    ''' the current "HH:mm" equals SERVICEIMPORTSTARTTIME. The caller must therefore invoke it at
    ''' least once in that minute, and every call within that minute runs the whole import again.
    ''' </summary>
    Public Function UpdateUserData() As Boolean
        Try
            'Prüfen ob an diesem Tag Benutzer importiert werden sollen
            If InStr(SERVICEIMPORTDAYS, DateTime.Now.DayOfWeek) > 0 Then

                'Prüfen ob aktuelle Zeit der Importstartzeit entspricht
                If DateTime.Now.ToString("HH:mm") = SERVICEIMPORTSTARTTIME Then
                    WriteLog(" INFO - <ActiveDirectory - UpdateUserData> Mitarbeiterupdate wird gestartet...", True)

                    '###########################################################################
                    'LDAP
                    If SERVICEUPDATEDATA = "LDAP" Then
                        ' EmployeeList is module-wide state shared with the loops below; it is
                        ' reset after the directory pass.
                        EmployeeList = ListAllLDAPUsers()
                    End If

                    ' For each person, users are created before contacts, so createContact can
                    ' find the user_id that createUser just made and link it.
                    If EmployeeList.Count > 0 And SERVICEUPDATEDATA = "LDAP" Then
                        'IMPORT foreach
                        WriteLog(" INFO - <ActiveDirectory - UpdateUserData> ... Quelle: Active Directory ...", True)
                        For Each entry As DictionaryEntry In ElroRix.EmployeeList
                            Dim UserData As ElroRix.UserData = entry.Value
                            If SERVICEIMPORTUSER = 1 Then
                                UserData.createUser()
                            End If
                            If SERVICEUPDATEUSER = 1 Then
                                UserData.UpdateUser()
                            End If
                            If SERVICEIMPORTCONTACT = 1 Then
                                UserData.createContact()
                            End If
                            If SERVICEUPDATECONTACT = 1 Then
                                UserData.UpdateContact()
                            End If
                        Next
                        EmployeeList = New Hashtable
                        WriteLog(" INFO - <ActiveDirectory - UpdateUserData> ...Mitarbeiterupdate (LDAP) beendet", True)
                    End If
                    ' The ASSETDESK flag gates the employee-table source; when it is off, only the
                    ' log line in the Else branch runs, whatever the configured source.
                    If ASSETDESK Then
                        '###########################################################################
                        'ASSET.DESK
                        If SERVICEUPDATEDATA = "AssetDesk" Then
                            'UPDATE
                            If SERVICEUPDATEUSER = 1 Or SERVICEUPDATECONTACT = 1 Then

                                WriteLog(" INFO - <ActiveDirectory - UpdateUserData> ... Quelle: Asset.Desk ...", True)
                                ' True loads only employees already linked to a contact or a user,
                                ' so this pass updates existing rows only.
                                EmployeeList = ListAllAssetDeskUsers(True)
                                For Each entry As DictionaryEntry In ElroRix.EmployeeList
                                    Dim UserData As ElroRix.UserData = entry.Value
                                    If SERVICEUPDATEUSER = 1 Then
                                        UserData.UpdateUser()
                                    End If
                                    If SERVICEUPDATECONTACT = 1 Then
                                        UserData.UpdateContact()
                                    End If
                                Next
                            End If
                            If SERVICEIMPORTUSER = 1 Or SERVICEIMPORTCONTACT = 1 Then
                                ' False loads employees who are still employed, have a username
                                ' and still lack a contact or a user.
                                EmployeeList = ListAllAssetDeskUsers(False)
                                For Each entry As DictionaryEntry In ElroRix.EmployeeList
                                    Dim UserData As ElroRix.UserData = entry.Value
                                    ' Inactive people are skipped for creation here, although the
                                    ' update pass above still processes them.
                                    If UserData.published = 1 Then
                                        If SERVICEIMPORTUSER = 1 Then
                                            UserData.createUser()
                                        End If
                                        If SERVICEIMPORTCONTACT = 1 Then
                                            UserData.createContact()
                                        End If
                                    End If
                                Next
                            End If
                            WriteLog(" INFO - <ActiveDirectory - UpdateUserData> ...Mitarbeiterupdate (AssetDesk) beendet", True)
                        End If
                    Else
                        WriteLog(" INFO - ASSET.DESK ist im Brivafen nicht aktiviert -> Keine Daten aus Asset.Desk-Tabellen importiert.", True)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - UpdateUserData>: " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads every LDAP configuration row and returns a Hashtable of per-server Hashtables, keyed
    ''' by Server + BaseDN + Filter. Rows with an empty Server are ignored. When two rows share that
    ''' key, only the first is kept, even if Domain or credentials differ. An exception ends the
    ''' reading and returns the servers collected up to that point.
    ''' </summary>
    Private Function getLDAPServers() As Hashtable
        Dim strSQL As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlrd As OleDbDataReader
        Dim returnServerList As New Hashtable
        Dim tmpLDAPServer As New Hashtable
        Try
            strSQL = "SELECT Server, Domain, BaseDN, LDAPType, Filter, LDAPUser, LDAPPassword, Port FROM hm_AuthLDAP "
            CreateSQLConnection()
            If DEBUG_MODE Then WriteLog(" DEBUG - <ActiveDirectory - getLDAPServers>: SQL:" + strSQL, True)
            sqlCmd = New OleDbCommand(strSQL, sqlConn)
            sqlrd = sqlCmd.ExecuteReader()
            If sqlrd.HasRows Then
                While sqlrd.Read()
                    If checkNullString(sqlrd("Server")) <> "" Then
                        tmpLDAPServer = New Hashtable
                        tmpLDAPServer.Add("Server", checkNullString(sqlrd("Server")))
                        tmpLDAPServer.Add("Domain", checkNullString(sqlrd("Domain")))
                        tmpLDAPServer.Add("BaseDN", checkNullString(sqlrd("BaseDN")))
                        tmpLDAPServer.Add("LDAPType", checkNullString(sqlrd("LDAPType")))
                        tmpLDAPServer.Add("Filter", checkNullString(sqlrd("Filter")))
                        tmpLDAPServer.Add("LDAPUser", checkNullString(sqlrd("LDAPUser")))
                        ' The stored password is Base64 text decoded as ASCII, so any byte above
                        ' 127 becomes "?". Text that is not valid Base64 throws, which stops the
                        ' whole list at this row.
                        Dim encodedBytes() As Byte = Convert.FromBase64String(checkNullString(sqlrd("LDAPPassword")))
                        tmpLDAPServer.Add("LDAPPassword", System.Text.Encoding.ASCII.GetString(encodedBytes))
                        tmpLDAPServer.Add("Port", checkNullString(sqlrd("Port")))
                        ' Builds the deduplication key; the Filter part is joined onto BaseDN with
                        ' & before the outer concatenation.
                        Dim ServerName As String = checkNullString(sqlrd("Server")) + checkNullString(sqlrd("BaseDN") & checkNullString(sqlrd("Filter")))
                        If Not returnServerList.ContainsKey(ServerName) Then
                            returnServerList.Add(ServerName, tmpLDAPServer)
                            If DEBUG_MODE Then WriteLog(" DEBUG - <getLDAPServers> LDAP-Server  [" & tmpLDAPServer("Server") & "] in Liste aufgenommen", True)
                        Else
                            If DEBUG_MODE Then WriteLog(" DEBUG - <getLDAPServers> LDAP-Server  [" & tmpLDAPServer("Server") & "] schon vorhanden, nicht mit in Liste aufgenommen", True)
                        End If
                    End If
                End While
            End If
            sqlrd.Close()
            sqlCmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - getLDAPServers>: " + ex.Message)
            sqlCmd.Dispose()
        End Try
        Return returnServerList
    End Function
    Public Function GetDirectoryEntry(ByVal Server As String, ByVal BaseDN As String, ByVal Username As String, ByVal Password As String, ByVal Port As String) As DirectoryEntry
        Dim ldap As DirectoryEntry = New DirectoryEntry("LDAP://" + Server + "/" + BaseDN)
        If Server.ToUpper().Contains("LDAPS") Then
            Server = Server.Replace("LDAPS", "LDAP").Replace("ldaps", "LDAP")
            ldap = New DirectoryEntry(Server + ":" + Port + "/" + BaseDN)
        End If
        Try
            ' Setting these properties does not contact the server, so wrong credentials surface
            ' later, at FindAll, inside the caller's per-server Try.
            ldap.Username = Username
            ldap.Password = Password
            ldap.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - GetDirectoryEntry>: " + ex.Message)
        End Try
        Return ldap
    End Function
    ''' <summary>
    ''' Searches every configured LDAP server and returns UserData objects keyed by ADGuid, or by
    ''' display name when no GUID can be read. A failure on one server is logged and that server is
    ''' skipped; the others are still read. Entries without a surname-based name or a mail address
    ''' are left out.
    ''' </summary>
    Public Function ListAllLDAPUsers() As Hashtable
        Dim searchRoot As DirectoryEntry
        Dim searcher As DirectorySearcher
        Dim returnList As New Hashtable
        Dim tmpLDAPServer As New Hashtable
        Dim UserData As New UserData
        Try
            For Each ladpentry As DictionaryEntry In getLDAPServers()
                tmpLDAPServer = ladpentry.Value
                ' Per-server Try: an error here only skips the current server.
                Try
                    searchRoot = GetDirectoryEntry(tmpLDAPServer("Server"), tmpLDAPServer("BaseDN"), tmpLDAPServer("LDAPUser"), tmpLDAPServer("LDAPPassword"), tmpLDAPServer("Port"))
                    If DEBUG_MODE Then WriteLog(" DEBUG - <ListAllLDAPUsers> Lese Verzeichnis [" & tmpLDAPServer("Server") & "] BaseDN [" & tmpLDAPServer("BaseDN") & "]", True)
                    searcher = New DirectorySearcher(searchRoot)
                    ' A non-zero PageSize makes the search paged, so result sets larger than the
                    ' server's per-query limit are still returned in full.
                    searcher.PageSize = 500
                    ' LDAPType and Filter come from the configuration row; see
                    ' BuildLDAPSearchFilter for the resulting filter text.
                    searcher.Filter = BuildLDAPSearchFilter(tmpLDAPServer("LDAPType"), tmpLDAPServer("Filter"))

                    searcher.PropertiesToLoad.Add("sn")
                    searcher.PropertiesToLoad.Add("givenname")
                    searcher.PropertiesToLoad.Add("telephonenumber")
                    searcher.PropertiesToLoad.Add("facsimiletelephonenumber")
                    searcher.PropertiesToLoad.Add("mobile")
                    searcher.PropertiesToLoad.Add("userprincipalname")
                    searcher.PropertiesToLoad.Add("samaccountname")
                    searcher.PropertiesToLoad.Add("mail")
                    searcher.PropertiesToLoad.Add("company")
                    searcher.PropertiesToLoad.Add("o")
                    searcher.PropertiesToLoad.Add("dn")
                    searcher.PropertiesToLoad.Add("department")
                    searcher.PropertiesToLoad.Add("useraccountcontrol")
                    searcher.PropertiesToLoad.Add("memberof")
                    searcher.PropertiesToLoad.Add("uid")
                    searcher.PropertiesToLoad.Add("physicaldeliveryofficename")
                    searcher.PropertiesToLoad.Add("personalTitle")
                    searcher.PropertiesToLoad.Add("description")
                    If InStr(UPDATEFIELDS, "address") > 0 Then
                        searcher.PropertiesToLoad.Add("streetaddress")
                        searcher.PropertiesToLoad.Add("postalcode")
                        searcher.PropertiesToLoad.Add("l")
                        searcher.PropertiesToLoad.Add("st")
                        searcher.PropertiesToLoad.Add("co")
                    End If

                    ' AD_COSTCENTER names a configurable attribute that supplies CostCenter; when
                    ' it is empty, no attribute is requested and CostCenter stays unset.
                    If AD_COSTCENTER <> "" Then
                        searcher.PropertiesToLoad.Add(AD_COSTCENTER)
                        If DEBUG_MODE Then WriteLog(" DEBUG - <ListAllLDAPUsers> Die Kostenstelle der Kontakte soll mit dem LDAP-Wert aus der Spalte [" + AD_COSTCENTER + "] gefüllt werden", True)
                    End If

                    Dim ADUsers As SearchResultCollection
                    ADUsers = searcher.FindAll()
                    WriteLog(" INFO - <ActiveDirectory - ListAllLDAPUsers> [" & ADUsers.Count & "] Benutzer gefunden (Server [" & tmpLDAPServer("Server") & "], BaseDN [" & tmpLDAPServer("BaseDN") & "])", True)

                    Dim sr As System.DirectoryServices.SearchResult
                    For Each sr In ADUsers
                        ' A fresh object for each result, so fields from one person never carry
                        ' over to the next.
                        UserData = New UserData
                        ' Values are read from each result's DirectoryEntry; checkNothingString
                        ' turns a missing attribute into an empty string.
                        UserData.Name = checkNothingString(sr.GetDirectoryEntry().Properties("sn").Value)
                        UserData.Givenname = checkNothingString(sr.GetDirectoryEntry().Properties("givenname").Value)
                        ' Name becomes "sn, givenname", for example "Doe, Jane". If either part is
                        ' empty, Name keeps sn alone, and it stays empty when sn is missing.
                        If UserData.Name <> "" And UserData.Givenname <> "" Then
                            UserData.Name = UserData.Name + ", " + UserData.Givenname
                        End If

                        ' Only entries with both a name and a mail address are imported; the
                        ' others are dropped without a log line.
                        UserData.eMail = checkNothingString(sr.GetDirectoryEntry().Properties("mail").Value)
                        If UserData.Name <> "" And UserData.eMail <> "" Then
                            ' With "samAccountName" the username is the account name plus "@" and
                            ' the configured Domain, for example "jdoe@corp"; otherwise it is the
                            ' userPrincipalName as stored.
                            If ADIDENTIFIER = "samAccountName" Then
                                UserData.Username = checkNothingString(sr.GetDirectoryEntry().Properties("samaccountname").Value) + "@" & tmpLDAPServer("Domain")
                            Else
                                UserData.Username = checkNothingString(sr.GetDirectoryEntry().Properties("userprincipalname").Value)
                            End If

                            ' Contact details are read only for entries that passed the name and
                            ' mail check.
                            UserData.Telefon = checkNothingString(sr.GetDirectoryEntry().Properties("telephonenumber").Value)
                            UserData.Fax = checkNothingString(sr.GetDirectoryEntry().Properties("facsimiletelephonenumber").Value)
                            UserData.Handy = checkNothingString(sr.GetDirectoryEntry().Properties("mobile").Value)
                            UserData.Company = checkNothingString(sr.GetDirectoryEntry().Properties("company").Value)
                            ' The organisation attribute "o" is the fallback when "company" is
                            ' empty.
                            If UserData.Company = "" Then UserData.Company = checkNothingString(sr.GetDirectoryEntry().Properties("o").Value)
                            UserData.Room = checkNothingString(sr.GetDirectoryEntry().Properties("physicaldeliveryofficename").Value)
                            UserData.Department = checkNothingString(sr.GetDirectoryEntry().Properties("department").Value)
                            ' useraccountcontrol decides the published flag. A missing attribute
                            ' converts to 0, which means published.
                            UserData.published = isUserAcountPublished(sr.GetDirectoryEntry().Properties("useraccountcontrol").Value)
                            UserData.Surname = checkNothingString(sr.GetDirectoryEntry().Properties("sn").Value)
                            UserData.Prename = checkNothingString(sr.GetDirectoryEntry().Properties("givenname").Value)
                            UserData.Salutation = checkNothingString(sr.GetDirectoryEntry().Properties("personalTitle").Value)

                            ' Description is copied as-is, and UpdateContact writes it to the misc
                            ' column when enabled.
                            UserData.Description = checkNothingString(sr.GetDirectoryEntry().Properties("description").Value)
                            If AD_COSTCENTER <> "" Then
                                UserData.CostCenter = checkNothingString(sr.GetDirectoryEntry().Properties(AD_COSTCENTER).Value)
                            End If
                            If InStr(UPDATEFIELDS, "address") > 0 Then
                                UserData.Street = checkNothingString(sr.GetDirectoryEntry().Properties("streetaddress").Value)
                                UserData.Plz = checkNothingString(sr.GetDirectoryEntry().Properties("postalcode").Value)
                                UserData.City = checkNothingString(sr.GetDirectoryEntry().Properties("l").Value)
                                UserData.State = checkNothingString(sr.GetDirectoryEntry().Properties("st").Value)
                                UserData.Country = checkNothingString(sr.GetDirectoryEntry().Properties("co").Value)
                            End If
                            ' Guid.ToString gives the hyphenated 36-character form that is stored
                            ' in the ADGuid columns.
                            Try
                                UserData.ADGuid = sr.GetDirectoryEntry().Guid.ToString()
                            Catch ex As Exception
                                WriteLog("Fehler in <ActiveDirectory - ListAllADUsers>: ADGUID für Benutzer [" + UserData.Name + "] kann nicht ermittelt werden. " + ex.Message)
                                UserData.ADGuid = ""
                            End Try
                            ' An entry is skipped when its Name is already a key, or when its GUID
                            ' is already a key. Entries are keyed by GUID, so two different people
                            ' with the same name and their own GUIDs are both kept, while a second
                            ' GUID-less entry with the same name is dropped.
                            If Not returnList.ContainsKey(UserData.Name) Then
                                If UserData.ADGuid = "" OrElse (Not returnList.ContainsKey(UserData.ADGuid)) Then
                                    If UserData.ADGuid <> "" Then
                                        returnList.Add(UserData.ADGuid, UserData)
                                        If DEBUG_MODE Then WriteLog(" DEBUG - <ListAllLDAPUsers> Mitarbeiter [" + UserData.Name + "] mittels ADGUID in Liste aufgenommen", True)
                                    Else
                                        returnList.Add(UserData.Name, UserData)
                                        If DEBUG_MODE Then WriteLog(" DEBUG - <ListAllLDAPUsers> Mitarbeiter [" + UserData.Name + "] mittels Namen in Liste aufgenommen", True)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                    WriteLog("Fehler beim Lesen des LDAP-Servers [" & tmpLDAPServer("Server") & "], BaseDN [" & tmpLDAPServer("BaseDN") & "], Filter [" & tmpLDAPServer("Filter") & "]: " & ex.Message.Trim & " - Dieser Eintrag wird übersprungen, die übrigen LDAP-Server werden weiter gelesen. <ActiveDirectory - ListAllLDAPUsers>")
                End Try
            Next
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - ListAllADUsers>: " + ex.Message)
        End Try
        Return returnList
    End Function
    ''' <summary>
    ''' Builds the LDAP filter. LDAPType 1 selects person and user objects that have sn and mail;
    ''' any other value selects entries that have cn, mail and uid. A non-empty ServerFilter is
    ''' wrapped in parentheses and ANDed in. Example: "department=IT" with type 1 gives
    ''' "(&amp;(objectCategory=person)(objectClass=user)(sn=*)(mail=*)(department=IT))".
    ''' </summary>
    Friend Function BuildLDAPSearchFilter(ByVal LDAPType As Object, ByVal ServerFilter As String) As String
        Dim tmpserverFilter As String = ""
        If ServerFilter <> "" Then
            tmpserverFilter = "(" & ServerFilter & ")"
        End If
        ' LDAPType arrives as Object from the configuration Hashtable, so this comparison converts
        ' it at run time; the text "1" equals 1.
        If LDAPType = 1 Then
            Return "(&(objectCategory=person)(objectClass=user)(sn=*)(mail=*)" & tmpserverFilter & ")"
        Else
            Return "(&(cn=*)(mail=*)(uid=*)" & tmpserverFilter & ")"
        End If
    End Function
    ''' <summary>
    ''' Bit 0x2 of userAccountControl is the well-known account-disabled flag. Example: 514 (0x202)
    ''' has the bit set and gives 0; 512 (0x200) does not and gives 1.
    ''' </summary>
    Private Function isUserAcountPublished(Flags As Integer) As Integer
        If CBool(Flags And &H2) = True Then
            Return 0
        End If
        Return 1
    End Function
    Private Function ByteArrayToOctetString(ByVal byteGuid As Byte()) As String
        Dim octets As String = String.Empty
        ' Each byte becomes a backslash plus two lowercase hex digits. Example: {0x0A, 0xFF} gives
        ' "\0a\ff", the escaped form used to match binary attribute values in LDAP filters.
        For Each _byte As Byte In byteGuid
            octets += "\" & _byte.ToString("x2")
        Next
        Return octets
    End Function

    ''' <summary>
    ''' Loads employees from the employee tables, together with any linked contact and any active
    ''' user with the same username. It returns UserData objects keyed by "Name, Prename". ForUpdate
    ''' chooses between already-linked people, to update them, and not-yet-linked current employees,
    ''' to create them. Duplicate names keep the first row read.
    ''' </summary>
    Public Function ListAllAssetDeskUsers(ForUpdate As Boolean) As Hashtable
        Dim strSQL As String
        Dim sqlCmd As New OleDbCommand
        Dim sqlrd As OleDbDataReader
        Dim returnList As New Hashtable
        Dim UserData As UserData
        Dim DBDate As String

        ' A local copy of the same choice UserData.checkDBDate makes, used for the spliced
        ' leaving-date comparison below.
        If DB_TYPE = "oci8" Then
            DBDate = "SYSDATE"
        Else
            DBDate = "GETDATE()"
        End If
        Try
            CreateSQLConnection()
            ' published is computed in SQL: 0 when the employee is flagged as deactivated or their
            ' DateOut has passed, otherwise 1. The COLLATE clauses make the username join
            ' case-insensitive, so "JDoe" and "jdoe" link.
            strSQL = "SELECT DISTINCT CON.contact_id, U.user_id, " +
                " Employee.EmployeeID, Employee.Name, " +
                " Employee.Company, Employee.Prename, Employee.Username, " +
                " Employee.Personalnumber, Employee.Phone Telefon, " +
                " Employee.Fax, Employee.Mobile Handy, Employee.Remark, " +
                " Employee.Email, Employee.ADguid, Department.DepartmentName," +
                " CostCenter.CostCenterName CostCenterDescr , R.RoomName," +
                " B.BuildingName, F.FloorName, " +
                " CASE WHEN IsADDeactivated = 1 OR ( DateOut IS NOT NULL AND DateOut  < GETDATE()) THEN 0 ELSE 1 END published " +
                " FROM Employee " +
                " LEFT JOIN hm_ContactToEmployee  CTE ON Employee.EmployeeID = CTE.EmployeeID AND CTE.published = 1 " +
                " LEFT JOIN hm_Contacts CON ON CON.contact_id = CTE.ContactID AND CON.Published <> 0 " +
                " LEFT JOIN hm_Users U ON (U.username COLLATE Latin1_General_CI_AS = Employee.Username COLLATE Latin1_General_CI_AS AND (U.Deleted <> 1 OR U.Deleted IS NULL)) " +
                " LEFT JOIN Department ON Department.DepartmentID = Employee.DepartmentID " +
                " LEFT JOIN CostCenter ON CostCenter.CostCenterID = Employee.CostCenterID " +
                " LEFT JOIN Room R ON  Employee.RoomID = R.RoomID " +
                " LEFT JOIN Building B ON R.BuildingID = B.BuildingID " +
                " LEFT JOIN Floor F ON R.FloorID = F.FloorID "
            ' Update mode: only employees with a linked contact or a live user.
            If ForUpdate Then
                strSQL = strSQL + " WHERE ((CON.contact_id IS NOT NULL AND CON.contact_id > 0) OR (U.user_id IS NOT NULL AND U.user_id > 0)) "
            Else
                'Nur Mitarbeiter laden, deren Austrittsdatum noch erreicht werden muss...
                'Und deren Benutzer noch nicht im Brivafen ist, deren Kontakt noch nicht verknüpft ist
                strSQL = strSQL + " WHERE (DateOut is NULL OR  DateOut  > " + DBDate + ") AND (Employee.Username IS NOT NULL AND Employee.Username <> '') " +
                    " AND (CON.contact_id IS NULL OR CON.contact_id = 0 OR U.user_id IS NULL OR U.user_id = 0)"
            End If
            sqlCmd = New OleDbCommand(strSQL, sqlConn)

            sqlrd = sqlCmd.ExecuteReader()
            ' Every column is read through checkNullString, so NULL values become empty strings
            ' instead of DBNull.
            If sqlrd.HasRows Then
                While sqlrd.Read()
                    UserData = New UserData
                    UserData.ContactID = checkNullString(sqlrd("contact_id"))
                    UserData.UserID = checkNullString(sqlrd("user_id"))
                    UserData.EmployeeID = checkNullString(sqlrd("EmployeeID"))
                    UserData.Name = checkNullString(sqlrd("Name"))
                    UserData.Givenname = checkNullString(sqlrd("Prename"))
                    ' Same "Surname, Givenname" format as the directory path, which keeps
                    ' name-based lookups consistent between both sources.
                    If UserData.Name <> "" And UserData.Givenname <> "" Then
                        UserData.Name = UserData.Name + ", " + UserData.Givenname
                    End If
                    UserData.Username = checkNullString(sqlrd("Username"))
                    UserData.eMail = checkNullString(sqlrd("Email"))
                    UserData.Telefon = checkNullString(sqlrd("Telefon"))
                    UserData.Fax = checkNullString(sqlrd("Fax"))
                    UserData.Handy = checkNullString(sqlrd("Handy"))
                    UserData.Company = checkNullString(sqlrd("Company"))
                    UserData.Room = checkNullString(sqlrd("RoomName"))
                    UserData.Building = checkNullString(sqlrd("BuildingName"))
                    UserData.Floor = checkNullString(sqlrd("FloorName"))
                    UserData.Department = checkNullString(sqlrd("DepartmentName"))
                    UserData.PersonalNo = checkNullString(sqlrd("Personalnumber"))
                    UserData.CostCenter = checkNullString(sqlrd("CostCenterDescr"))
                    ' The SQL CASE yields 0 or 1; the string result is converted back to Integer
                    ' on assignment.
                    UserData.published = checkNullString(sqlrd("published"))
                    UserData.Prename = checkNullString(sqlrd("Prename"))
                    UserData.Surname = checkNullString(sqlrd("Name"))
                    UserData.Description = checkNullString(sqlrd("Remark"))
                    ' Cleared on purpose so that later lookups go by name and username. As a
                    ' result, UpdateUser writes only name and email, and UpdateContact does not
                    ' write ADGuid or published for these records.
                    UserData.ADGuid = ""
                    ' The first row for a given name wins; later rows with the same name, which
                    ' can come from several join matches, are dropped.
                    If Not returnList.ContainsKey(UserData.Name) Then
                        returnList.Add(UserData.Name, UserData)
                    End If
                End While
            End If
            sqlrd.Close()
            sqlCmd.Dispose()
            sqlCmd = Nothing
        Catch ex As Exception
            WriteLog("Fehler in <ActiveDirectory - ListAllADUsers>: " + ex.Message)
        End Try
        Return returnList
    End Function
    Private Function CreateParamCommand(ByVal strSQL As String, ByVal ParamArray values() As String) As OleDbCommand
        Dim sqlCmd As New OleDbCommand(strSQL, sqlConn)
        For Each value As String In values
            ' Parameters.Count before the add gives the next index, so the names run @p0, @p1 and
            ' so on in argument order.
            sqlCmd.Parameters.AddWithValue("@p" & sqlCmd.Parameters.Count, If(value, ""))
        Next
        Return sqlCmd
    End Function
End Module
