Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Office 365 tokens while mail-to-ticket is off, and passwords stored encrypted.</summary>
<Collection("service")>
Public Class TokenAndPasswordTests

    ''' <summary>
    ''' ClientId and TenantId go into both the account row and the generated cache. Uid goes only
    ''' into the cache.
    ''' </summary>
    Private Const ClientId As String = "11111111-2222-3333-4444-555555555555"
    Private Const TenantId As String = "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee"
    Private Const Uid As String = "00000000-0000-0000-66f3-3332eca7ea81"

    <Fact>
    Public Sub RoundWritesTheTokenOfTheUserFileIntoTheMailAccount()
        ' A random user for each run keeps the cache file and the account row apart from those of
        ' other runs.
        Dim user As String = "oauth-" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@elrorix.test"
        Dim secret As String = "at-" & Guid.NewGuid().ToString("N")
        ' The file is named after the account's MailUser, which is the only link between the cache
        ' and the row inserted below.
        Dim cacheFile As String = Path.Combine(BaseDir, user & ".bin3")
        File.WriteAllText(cacheFile, MsalCache(user, secret))
        ' Mail-to-ticket is off and the account row is inactive (Active 0), yet the round is
        ' expected to store the token.
        Configure("MAIL2TICKET_ACTIVE", "0")
        Sql("INSERT INTO hm_MailAccounts (Active, MailServer, MailUser, SecureConnection, ClientID, TenantID) VALUES (0, 'outlook.office365.com', @p0, 'MSOfficeOAuth', @p1, @p2)", user, ClientId, TenantId)
        Dim mark As Integer = LogText().Length
        Try
            Dim service = StartService()
            ' The stored value must decrypt with SERVICE_TOKEN_KEY to the access token from the
            ' cache, while the plain column stays DBNull.
            Assert.Equal(secret, TokenCacheHelper.EncDec4PHP.Decrypt(CStr(Sql("SELECT encryptedAccessToken FROM hm_MailAccounts WHERE MailUser = @p0", user)), ElroRix.sqlClientModule.SERVICE_TOKEN_KEY))
            Assert.IsType(Of DBNull)(Sql("SELECT accessToken FROM hm_MailAccounts WHERE MailUser = @p0", user))
            ' no network here: the connection to outlook.office365.com fails and is logged
            Assert.Contains("Fehler in <Connect2POP3Srv>:", LogText().Substring(mark))

            ' without the column encryptedAccessToken the token is stored in plain text
            Sql("ALTER TABLE hm_MailAccounts DROP COLUMN encryptedAccessToken")
            RunRound(service)
            Assert.Equal(secret, Sql("SELECT accessToken FROM hm_MailAccounts WHERE MailUser = @p0", user))
        Finally
            ' Restores the column even when an assert failed, so other tests see the full schema.
            ' IF NOT EXISTS makes this a no-op when the drop never ran.
            Sql("ALTER TABLE hm_MailAccounts ADD COLUMN IF NOT EXISTS encryptedAccessToken LONGTEXT NULL")
            Sql("DELETE FROM hm_MailAccounts WHERE MailUser = @p0", user)
            File.Delete(cacheFile)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedPasswordsOpenTheDatabaseAndTheMailboxes()
        Dim encrypt As Func(Of String, String, String) = AddressOf TokenCacheHelper.EncDec4PHP.Encrypt
        ' DBPASS and POP3PWD are set wrong on purpose. The service can log in only by using the
        ' _ENCRYPTED values, which hold the real database password and the mailbox password.
        Configure("MAIL2TICKET_ACTIVE", "1", "DBPASS", "wrong", "DBPASS_ENCRYPTED", encrypt(Setting("DBPASS"), ""),
                  "MAIL2TICKET_POP3USR", "second@elrorix.test", "MAIL2TICKET_POP3PWD", "wrong",
                  "MAIL2TICKET_POP3PWD_ENCRYPTED", encrypt("second", ""), "MAIL2TICKET_POP3LEAVE_MSG", "1")
        File.AppendAllText(Path.Combine(BaseDir, "elrorix.ini"), "DebugMode=1" & vbLf)
        ' The row's password is stored encrypted and flagged with PWisEncrypted = 1, which gives a
        ' second login to the same mailbox.
        Sql("INSERT INTO hm_MailAccounts (Active, MailServer, MailUser, MailPassword, PWisEncrypted, LeaveMessages) VALUES (1, '127.0.0.1', 'second@elrorix.test', @p0, 1, 1)", encrypt("second", "<ENCRYPTION_KEY>"))
        Dim started As Long = CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 1"))
        Dim mark As Integer = LogText().Length
        Try
            StartService()
            Assert.Equal(started + 1, CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 1")))
            ' the mailbox of the settings (slot 0) and the account row both log in
            Assert.Equal(2, Regex.Matches(LogText().Substring(mark), "Verbindung zum MailServer \[127\.0\.0\.1 \(second@elrorix\.test\)\] aufgebaut").Count)
        Finally
            ' Removes only the row this test inserted, matched by its user and the encryption
            ' flag.
            Sql("DELETE FROM hm_MailAccounts WHERE MailUser = 'second@elrorix.test' AND PWisEncrypted = 1")
        End Try
    End Sub

    ''' <summary>An MSAL v3 cache as the token generator leaves it, with an access token valid for an hour.</summary>
    Private Shared Function MsalCache(ByVal user As String, ByVal secret As String) As String
        ' The same now is used for iat, nbf and {now}, with exp one hour later, so the token stays
        ' valid for the whole test.
        Dim now As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        ' Base64url without padding, as JWT parts and client_info use it: '=' is trimmed, '+'
        ' becomes '-' and '/' becomes '_'.
        Dim b64 = Function(s As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        ' An unsigned ID token (alg none, a dummy .sig) whose claims carry the same client,
        ' tenant, user and times as the cache.
        Dim idToken As String = b64("{""alg"":""none"",""typ"":""JWT""}") & "." & b64(String.Format(
            "{{""aud"":""{0}"",""iss"":""https://login.microsoftonline.com/{1}/v2.0"",""iat"":{2},""nbf"":{2},""exp"":{3},""oid"":""{4}"",""preferred_username"":""{5}"",""sub"":""sub"",""tid"":""{1}"",""ver"":""2.0""}}",
            ClientId, TenantId, now, now + 3600, Uid, user)) & ".sig"
        ' Replaces each placeholder of the template. A placeholder that is not replaced would stay
        ' in the cache as literal text.
        Return File.ReadAllText(Path.Combine(BaseDir, "data", "msal-cache.json")).Replace("{uid}", Uid).Replace("{tenant}", TenantId) _
            .Replace("{client}", ClientId).Replace("{user}", user).Replace("{secret}", secret).Replace("{now}", now.ToString()) _
            .Replace("{exp}", (now + 3600).ToString()).Replace("{clientinfo}", b64("{""uid"":""" & Uid & """,""utid"":""" & TenantId & """}")) _
            .Replace("{idtoken}", idToken)
    End Function

End Class
