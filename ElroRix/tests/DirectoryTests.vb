Imports Xunit

''' <summary>The user and contact sync from LDAP against slapd on 127.0.0.1:3890 (scripts/ldap.sh).</summary>
<Collection("service")>
Public Class DirectoryTests

    ''' <summary>
    ''' Setting pairs for a full LDAP import and update of users and contacts. New users join group
    ''' 7, and the cost center is read from departmentNumber. Callers put their own pairs in front
    ''' of these.
    ''' </summary>
    Private Shared ReadOnly Sync As String() = {"SERVICEUPDATEDATA", "LDAP", "SERVICEIMPORTUSER", "1", "SERVICEUPDATEUSER", "1",
        "SERVICEIMPORTCONTACT", "1", "SERVICEUPDATECONTACT", "1", "DEFGROUP", "7", "AD_COSTCENTER", "departmentNumber",
        "UPDATEFIELDS", "phone,mobil,fax,companyid,room,department,address,costcenter,description"}

    ''' <summary>Runs a round whose import day and start time are now; once more if the minute turned meanwhile.</summary>
    Private Function SyncRound(ByVal service As ElroRix.Service1, ByVal ParamArray settings() As String) As String
        ' The start time is matched to the minute, so if the minute turns between Configure and
        ' the round, the first try misses and a second try with a fresh time is made.
        For attempt As Integer = 1 To 2
            Dim mark As Integer = LogText().Length
            Dim now As DateTime = DateTime.Now
            ' Import day is today's DayOfWeek number (Sunday is 0) and start time is the current
            ' minute. For example, a Wednesday at 14:05 gives "3" and "14:05".
            Configure(settings.Concat(Sync).Concat({"SERVICEIMPORTDAYS", CInt(now.DayOfWeek).ToString(), "SERVICEIMPORTSTARTTIME", now.ToString("HH:mm")}).ToArray())
            RunRound(service)
            ' Keeps only the log written by this round, so a start message from an earlier round
            ' can't count.
            Dim log As String = LogText().Substring(mark)
            ' The sync's start message proves it ran. That part of the log is returned for the
            ' caller's asserts.
            If log.Contains("Mitarbeiterupdate wird gestartet") Then Return log
        Next
        Throw New Exception("the sync did not start in two rounds")
    End Function

    ''' <summary>
    ''' Everything is found through the test mail domain. Group memberships are deleted before users
    ''' because they are selected through hm_Users.
    ''' </summary>
    Private Shared Sub CleanUp()
        Sql("DELETE FROM hm_UserGroups WHERE user_id IN (SELECT user_id FROM hm_Users WHERE email LIKE '%@elrorix.test')")
        Sql("DELETE FROM hm_Users WHERE email LIKE '%@elrorix.test'")
        Sql("DELETE FROM hm_Contacts WHERE email LIKE '%@elrorix.test'")
        ' Companies created by the sync from the directory's organization values.
        Sql("DELETE FROM hm_Company WHERE Company LIKE 'Elrorix%'")
    End Sub

    ''' <summary>
    ''' Replaces every LDAP server row, so the sync can only reach the test server with the given
    ''' directory type and search filter.
    ''' </summary>
    Private Shared Sub UseDirectory(ByVal type As Integer, ByVal filter As String)
        Sql("DELETE FROM hm_AuthLDAP")
        Sql("INSERT INTO hm_AuthLDAP (Server, Domain, BaseDN, LDAPType, Filter, LDAPUser, LDAPPassword, Port) VALUES ('127.0.0.1:3890', 'elrorix.test', 'ou=people,dc=elrorix,dc=test', @p0, @p1, 'cn=admin,dc=elrorix,dc=test', 'ZWxyb3JpeC1sZGFw', '3890')", type, filter)
    End Sub

    ''' <summary>
    ''' One service instance syncs three times: twice against the type-1 directory and once against
    ''' the type-0 directory with a filter.
    ''' </summary>
    <Fact>
    Public Sub LdapSyncCreatesUpdatesAndDisablesInItsMinuteForBothDirectoryTypes()
        CleanUp()
        ' Type 1 with an empty filter finds all three test accounts.
        UseDirectory(1, "")
        ' Anna is there already with old values; Bernd is new; Carla's account is disabled (userAccountControl 514).
        Sql("INSERT INTO hm_Users (name, username, email) VALUES ('Berger, Anna', 'aberger@elrorix.test', 'alt@elrorix.test')")
        ' An existing contact with outdated phone and department, which the sync is expected to
        ' update instead of adding a second one.
        Sql("INSERT INTO hm_Contacts (name, email, published, phone, department) VALUES ('Berger, Anna', 'alt@elrorix.test', 1, '0', 'alt')")
        Try
            Dim mark As Integer = LogText().Length
            ' The start time is an hour ahead on every weekday, so the start of the service must
            ' not sync yet; the next two asserts check that.
            Configure(Sync.Concat({"SERVICEIMPORTDAYS", "0123456", "SERVICEIMPORTSTARTTIME", DateTime.Now.AddHours(1).ToString("HH:mm")}).ToArray())
            Dim service = StartService()
            Assert.DoesNotContain("Mitarbeiterupdate", LogText().Substring(mark))
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_Users WHERE email LIKE '%@elrorix.test'")))

            ' With samAccountName as identifier the existing user is matched, and usernames take
            ' the form expected below.
            Dim log As String = SyncRound(service, "ADIDENTIFIER", "samAccountName")
            Assert.Contains("[3] Benutzer gefunden", log)
            ' The existing user is updated to the directory's email, a new active user is created,
            ' and the disabled account is created with Deleted set to 1.
            Assert.Equal("aberger@elrorix.test|anna.berger@elrorix.test|0,bschulz@elrorix.test|bernd.schulz@elrorix.test|0,cweber@elrorix.test|carla.weber@elrorix.test|1",
                Sql("SELECT GROUP_CONCAT(CONCAT_WS('|', username, email, Deleted) ORDER BY username) FROM hm_Users WHERE email LIKE '%@elrorix.test'"))
            ' Only the two active users get contacts, linked by user_id, with phone, department,
            ' cost center, street and a company created from the directory.
            Assert.Equal("aberger@elrorix.test|Berger, Anna|anna.berger@elrorix.test|1|+49 30 1234-101|IT|4711|Hauptstrasse 1|Elrorix GmbH,bschulz@elrorix.test|Schulz, Bernd|bernd.schulz@elrorix.test|1|+49 30 1234-102|Vertrieb|4712|Hauptstrasse 1|Elrorix GmbH",
                Sql("SELECT GROUP_CONCAT(CONCAT_WS('|', U.username, C.name, C.email, C.published, C.phone, C.department, C.costcenter, C.street, Co.Company) ORDER BY U.username) FROM hm_Contacts C JOIN hm_Users U ON U.user_id = C.user_id JOIN hm_Company Co ON Co.CompanyID = C.CompanyID"))
            ' The disabled account gets no contact, and the outdated contact was changed in place,
            ' so exactly two contact names remain.
            Assert.Equal("Berger, Anna;Schulz, Bernd", Sql("SELECT GROUP_CONCAT(name ORDER BY name SEPARATOR ';') FROM hm_Contacts WHERE email LIKE '%@elrorix.test' OR name = 'Weber, Carla'"))
            ' A newly created user joins the DEFGROUP group 7.
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_UserGroups G JOIN hm_Users U ON U.user_id = G.user_id WHERE U.username = 'bschulz@elrorix.test' AND G.group_id = 7")))
            ' New accounts share no fixed password.
            Assert.Equal(2L, CLng(Sql("SELECT COUNT(DISTINCT password) FROM hm_Users WHERE username IN ('bschulz@elrorix.test', 'cweber@elrorix.test') AND password <> MD5('admin')")))

            ' The uid-style directory with a filter of its own; usernames are the userPrincipalName by default.
            CleanUp()
            ' A type-0 directory with its own filter, which keeps two of the three accounts.
            UseDirectory(0, "l=Berlin")
            ' No identifier setting this time, so the usernames asserted below come from the other
            ' naming.
            log = SyncRound(service)
            Assert.Contains("[2] Benutzer gefunden", log)
            Assert.Equal("aberger@corp.elrorix.test,bschulz@corp.elrorix.test", Sql("SELECT GROUP_CONCAT(U.username ORDER BY U.username) FROM hm_Users U JOIN hm_Contacts C ON C.user_id = U.user_id WHERE U.email LIKE '%@elrorix.test'"))

            ' A server given with the secure scheme searches its BaseDN too.
            CleanUp()
            UseDirectory(1, "")
            ' Only the server changes, to the secure scheme with no port. The sync must still
            ' search the BaseDN and find all three accounts.
            Sql("UPDATE hm_AuthLDAP SET Server = 'ldaps://127.0.0.1'")
            Assert.Contains("[3] Benutzer gefunden", SyncRound(service, "ADIDENTIFIER", "samAccountName"))
        Finally
            ' Runs even when an assert fails, so later tests start without the test users or the
            ' test LDAP server.
            CleanUp()
            Sql("DELETE FROM hm_AuthLDAP")
        End Try
    End Sub

End Class
