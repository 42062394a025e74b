' Loads the service settings and supplies shared helpers for mail-to-ticket processing. readConfig
' drives start-up: getPHPConfigName reads the ini file beside the executable, resets and fills
' DEBUG_MODE, BACKUP_MAIL_DIR, HM_CONFIG_DIR and the admin recipient, and returns the folder of
' the PHP configuration. readConfig then parses that file's define(...) lines into publicConfig,
' after which checkVersion and SetConfigValues copy the pairs through the GetValue2* readers into
' global settings, filling in defaults. Anything that reads publicConfig must run after that
' parse, and helpers such as checkEmailDomain, check4MailLoop, GetPrioID and GetFileInfo rely on
' globals set during this load. The remaining functions turn mail bodies and encoded headers into
' storable text, build file names and MD5 hashes, map priorities, pull ticket IDs out of subjects,
' and append error and debug messages to a daily log file.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Limilabs.Mail
Imports TokenCacheHelper

Module helpFunctions
    ''' <summary>
    ''' Resolved against the application base directory in getPHPConfigName, so the ini must sit
    ''' beside the executable.
    ''' </summary>
    Private Const INI_FILE_NAME As String = "elrorix.ini"
    Private Const PHP_FILE_NAME As String = "configuration.php"
    ''' <summary>
    ''' Used only as a fallback log file name when building the date-based name in WriteLog throws.
    ''' </summary>
    Private Const LOG_FILE_NAME As String = "elrorix.log"
    ''' <summary>
    ''' Extension that GetFileInfo assigns when a file name has no usable extension of its own.
    ''' </summary>
    Private Const DEFAULT_EXTENSION As String = "dat"

    ''' <summary>
    ''' Key/value pairs parsed from the PHP configuration. It stays Nothing until readConfig has
    ''' opened that file. Before then every GetValue2* call throws inside its own Try and returns
    ''' its fallback ("" , False or True).
    ''' </summary>
    Dim publicConfig As Hashtable

    'Publieke Methode Config Lezen
    Public Sub readConfig()
        ' Runs getPHPConfigName first, which also resets DEBUG_MODE and BACKUP_MAIL_DIR from the
        ' ini, then parses the PHP file, then calls checkVersion and SetConfigValues in that
        ' order. Any exception is logged by the Catch below and swallowed, so the caller carries
        ' on with whatever had been set by then.
        Try
            ' Returns "" when the ini is missing or has no TicketingPath line, which leads to the
            ' terminating branch further down.
            Dim strHM_ConfigDir As String = getPHPConfigName()
            Dim strHM_Config As String
            Dim tmpPHPConfig As StreamReader
            Dim tmpLine As String
            If strHM_ConfigDir <> "" Then
                ' A trailing backslash is needed because the file name is appended by plain
                ' concatenation: a folder "X:\desk" becomes "X:\desk\configuration.php".
                If Not strHM_ConfigDir.EndsWith("\") Then
                    strHM_ConfigDir = strHM_ConfigDir + "\"
                End If
                strHM_Config = strHM_ConfigDir + PHP_FILE_NAME

                If File.Exists(strHM_Config) = True Then
                    If DEBUG_MODE Then WriteLog(" INFO - <readConfig> HM-Konfiguration aus [" + strHM_Config + "] wird gelesen", True)
                    tmpPHPConfig = New StreamReader(strHM_Config)
                    ' A fresh table on each call, so a repeated readConfig discards all earlier
                    ' values instead of merging with them.
                    publicConfig = New Hashtable
                    Do
                        tmpLine = tmpPHPConfig.ReadLine()
                        If Not tmpLine Is Nothing Then
                            ' Only lines that begin with "define" at column one are read; indented
                            ' lines, commented-out lines and any other PHP code are ignored.
                            If tmpLine.StartsWith("define") Then
                                ' Takes the text between the first "(" and the last ")". For
                                ' define('DBHOST', 'srv'); this gives "'DBHOST', 'srv'". A define
                                ' line without a closing ")" makes Substring throw, and the outer
                                ' Catch then skips the remaining lines, checkVersion and
                                ' SetConfigValues.
                                Dim tmpConfigString As String = tmpLine.Substring(tmpLine.IndexOf("(") + 1, tmpLine.LastIndexOf(")") - tmpLine.IndexOf("(") - 1)
                                ' Drops every single quote and joins ", " to ",", so the example
                                ' becomes "DBHOST,srv". Double quotes are kept, which is why
                                ' SetConfigValues strips them from M2T_SMTP_FROM_NAME later.
                                tmpConfigString = tmpConfigString.Replace("'", "").Replace(", ", ",")
                                ' Splits at the first comma only, so a value may itself contain
                                ' commas, as the seven-entry escalation lists do. With no comma,
                                ' IndexOf is -1: Math.Max makes the key "" and the whole text
                                ' becomes the value, and the check below then skips the line.
                                Dim tmpKomma As Integer = tmpConfigString.IndexOf(",")
                                Dim tmpKeyName As String = tmpConfigString.Substring(0, Math.Max(tmpKomma, 0))
                                Dim tmpValue As String = tmpConfigString.Substring(tmpKomma + 1)
                                ' Both parts must be non-empty, so a define with an empty string
                                ' value is never stored and reads back as a missing key.
                                If tmpKeyName <> "" And tmpValue <> "" Then

                                    ' The first definition of a key wins; later duplicates are
                                    ' only reported in the log with both values.
                                    If publicConfig.ContainsKey(tmpKeyName) Then 'Test ob Keypair schon vorhanden ist?
                                        WriteLog("Die Einstellung [" + tmpKeyName.Trim() + "] aus der configuration.php wurde bereits eingelesen mit dem Wert [" & publicConfig.Item(tmpKeyName.Trim()) & "]. Die Einstellung scheint doppelt eingetragen zu sein mit dem Wert [" & tmpValue.Trim() & "]. Nur der erste Wert wird verwendet. ")
                                    Else
                                        publicConfig.Add(tmpKeyName.Trim(), tmpValue.Trim())
                                    End If

                                End If
                            End If
                        End If
                    Loop Until tmpLine Is Nothing
                    ' The reader is closed before SetConfigValues runs, because that method may
                    ' take a while and create directories.
                    tmpPHPConfig.Close()
                    If DEBUG_MODE Then WriteLog(" INFO - <readConfig> HM-Konfiguration aus [" + strHM_Config + "] gelesen, HM-Service Konfiguration wird gesetzt...", True)
                    ' checkVersion uses HM_CONFIG_DIR, which getPHPConfigName set at the start of
                    ' this method; it must run before the settings are applied.
                    checkVersion()
                    SetConfigValues()
                    If DEBUG_MODE Then WriteLog(" INFO - <readConfig> HM-Service Konfiguration gesetzt.", True)
                Else
                    ' A wrong folder is fatal: the three log lines explain the problem, then End
                    ' terminates the whole process at once, without any further cleanup code in
                    ' this module.
                    WriteLog(" ERROR - Die PHP-Konfigurationsdatei [configuration.php] ist in von Ihnen eingegebenem Verzeichnis [" + strHM_ConfigDir + "] nicht vorhanden!")
                    WriteLog(" ERROR - Bitte tragen Sie den richtigen Pfad zur [configuration.php], Konfigurationsdatei des ElroRix-Desks ein und starten Sie den Dienst neu.")
                    WriteLog(" ERROR - Fortsetzung ist nicht möglich. Der Dienst wird jetzt beendet.")
                    End
                End If
            Else
                ' Reached when the ini has no usable TicketingPath entry; like the missing-file
                ' case, it logs and ends the process.
                WriteLog(" ERROR - PHP-Konfigurationsdatei [configuration.php] wurde in der Konfigurationsdatei vom Service [elrorix.ini] nicht gesetzt!")
                WriteLog(" ERROR - Bitte tragen Sie den richtigen Pfad zur [configuration.php], Konfigurationsdatei des ElroRix-Desks ein und starten Sie den Dienst neu.")
                WriteLog(" ERROR - Fortsetzung ist nicht möglich. Der Dienst wird jetzt beendet.")
                End
            End If
        Catch err As Exception
            ' Only the message is logged. publicConfig may be partly filled at this point, and the
            ' settings keep their earlier values.
            WriteLog("Fehler in <readConfig>: " + err.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exposes the mail library's licence state as text, for example for a status message.
    ''' </summary>
    Public Function GetLicenseStatus() As String
        Return Limilabs.Mail.Licensing.LicenseHelper.GetLicenseStatus.ToString()
    End Function

    Public Function getPHPConfigName() As String
        ' AppDomain.CurrentDomain.BaseDirectory normally ends with a separator, so plain
        ' concatenation yields a full path to the ini.
        Dim strIniFile As String = AppDomain.CurrentDomain.BaseDirectory + INI_FILE_NAME
        Dim iniFileReader As StreamReader

        Dim tmpText As String
        Dim tmpLineArray As String()
        Dim strReturn As String = ""

        ' Reset before reading, so removing BackupMailPath or DebugMode from the ini turns those
        ' features off on the next load.
        BACKUP_MAIL_DIR = ""
        DEBUG_MODE = False

        Try
            If File.Exists(strIniFile) Then
                iniFileReader = New StreamReader(strIniFile)
                Do
                    tmpText = iniFileReader.ReadLine()
                    If Not tmpText Is Nothing Then
                        ' Skips comment lines starting with "#" and any line whose first "=" is
                        ' not after at least one character, so "=x" or "foo" are ignored.
                        If Not tmpText.StartsWith("#") And Not tmpText.StartsWith(vbCrLf) And tmpText.IndexOf("=") > 0 Then
                            ' Splits on every "=", but only the first two parts are used, so
                            ' "Key=a=b" yields the value "a". Keys and values are neither trimmed
                            ' nor compared case-insensitively.
                            tmpLineArray = tmpText.Split("="c)
                            If Not IsDBNull(tmpLineArray(1)) Then
                                'PHP Config LINK
                                If tmpLineArray(0) = "TicketingPath" Then
                                    strReturn = tmpLineArray(1)
                                    ' HM_CONFIG_DIR is later used by checkVersion and as the base
                                    ' for the default upload folder in SetConfigValues.
                                    HM_CONFIG_DIR = strReturn
                                End If

                                'BackupEmailLink
                                If tmpLineArray(0) = "BackupMailPath" Then
                                    BACKUP_MAIL_DIR = tmpLineArray(1)
                                End If

                                'LogLevel debug
                                If tmpLineArray(0) = "DebugMode" Then
                                    ' Any value other than "1" is compared with True through VB's
                                    ' implicit conversion. A value that cannot be converted for
                                    ' that comparison throws, and the Catch below then stops
                                    ' reading the rest of the ini.
                                    If tmpLineArray(1) = "1" Or tmpLineArray(1) = True Then
                                        DEBUG_MODE = True
                                        ' Logged after DEBUG_MODE is set, so the note appears in
                                        ' the debug log that it announces.
                                        WriteLog(" INFO - DebugMode aktiviert", True)
                                    Else
                                        DEBUG_MODE = False
                                    End If
                                End If

                                'Mail2TicketAdmin
                                If tmpLineArray(0) = "Mail2TicketAdmin" Then
                                    ' This key and the one below both write FAILED_SMTP_TO, so
                                    ' whichever appears later in the ini decides. If neither is
                                    ' set, SetConfigValues falls back to the sender address.
                                    FAILED_SMTP_TO = tmpLineArray(1)
                                End If
                                'BrivafenAdmin
                                If tmpLineArray(0) = "BrivafenAdmin" Then
                                    FAILED_SMTP_TO = tmpLineArray(1)
                                End If
                            End If
                        End If
                    End If
                Loop Until tmpText Is Nothing
                ' Reached only after the loop has read every line without an exception.
                iniFileReader.Close()
            Else
                WriteLog(" ERROR - Die INI Datei [elrorix.ini] ist nicht vorhanden!")
            End If
        Catch err As Exception
            WriteLog("Fehler in <getPHPConfigName>: " + err.Message)
        End Try

        ' Result is the raw TicketingPath value, or "" when the file or key was missing or reading
        ' failed.
        getPHPConfigName = strReturn
    End Function

    ''' <summary>
    ''' Returns the raw text stored for keyName. A missing key yields Nothing from Hashtable.Item;
    ''' VB string comparison treats Nothing as "", so the callers' "= """ checks apply their
    ''' defaults to absent keys as well.
    ''' </summary>
    Public Function GetValue2Key(keyName As String) As String
        Try
            Dim sReturn As String
            sReturn = publicConfig.Item(keyName.ToString)
            If DEBUG_MODE Then
                ' Values of these password keys never reach the debug log. Any new secret setting
                ' needs its key added to this list, or it will be written in clear text when
                ' DEBUG_MODE is on.
                If keyName <> "MAIL2TICKET_POP3PWD" And keyName <> "MAIL2TICKET_POP3PWD_ENCRYPTED" And keyName <> "DBPASS" And keyName <> "DBPASS_ENCRYPTED" And keyName <> "SMTPPASS" And keyName <> "MAIL_SMTPPASSWORD" And keyName <> "MAIL_SMTPPASSWORD_ENCRYPTED" Then
                    WriteLog("Setze [" & keyName & "] = [" & sReturn & "]", True)
                End If
            End If
            Return sReturn
        Catch err As Exception
            ' Reached when publicConfig is still Nothing or keyName is Nothing; Hashtable.Item
            ' itself does not throw for a key it lacks.
            WriteLog("Fehler in <GetValue2Key>: Problem mit dem Wert fuer [" + keyName + "] " + err.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only a value that converts to the number 1 gives True, so "2" is False. A missing key
    ''' becomes "" through CStr, CDbl("") throws, and the Catch logs the error and returns False.
    ''' Text such as "true" takes the same path.
    ''' </summary>
    Public Function GetValue2Boolean(keyName As String) As Boolean
        Try
            Dim tmpValue As Boolean
            If CDbl(CStr(publicConfig.Item(keyName.ToString))) = 1 Then
                tmpValue = True
            Else
                tmpValue = False
            End If
            If DEBUG_MODE Then WriteLog("Setze [" & keyName & "] = [" & tmpValue.ToString & "]", True)
            Return tmpValue
        Catch err As Exception
            WriteLog("Fehler in <GetValue2Boolean>: Problem mit dem Wert fuer [" + keyName + "] " + err.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opposite default to GetValue2Boolean: only a numeric 0 gives False. A missing or non-numeric
    ''' value throws in CDbl and yields True, so a feature read this way stays enabled unless it is
    ''' explicitly set to 0.
    ''' </summary>
    Public Function GetValue2Boolean_true(keyName As String) As Boolean
        Try
            Dim tmpValue As Boolean
            If CDbl(CStr(publicConfig.Item(keyName.ToString))) = 0 Then
                tmpValue = False
            Else 'treu als defaultwert
                tmpValue = True
            End If
            Return tmpValue
        Catch err As Exception
            ' The message names GetValue2Boolean, not this function, so these log lines cannot be
            ' told apart by method name.
            WriteLog("Fehler in <GetValue2Boolean>: " + err.Message)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Copies every setting from publicConfig into globals, mostly as "read key, replace empty with
    ''' a default". Order matters: SMTP_FROM must be set before the mailbox addresses are derived
    ''' and before the admin-recipient check, and DB_TYPE before the port default. Steps without
    ''' their own Try end the whole method on an exception, leaving the later settings at their
    ''' previous values.
    ''' </summary>
    Public Sub SetConfigValues()
        Try
            ' Laden der Konfiguration aus php-file:
            SERVICE_ACTIVE = GetValue2Key("MAIL2TICKET_ACTIVE")
            ' A missing key and an explicit empty value are treated alike, because Nothing
            ' compares equal to "".
            If SERVICE_ACTIVE = "" Then SERVICE_ACTIVE = 0

            POP3_SRV = GetValue2Key("MAIL2TICKET_POP3SRV")
            POP3_USR = GetValue2Key("MAIL2TICKET_POP3USR")

            ' The encrypted key has priority. If it is empty, or EncDec4PHP.Decrypt throws, the
            ' plain-text key is read instead; the same pattern is repeated for the database and
            ' SMTP passwords.
            Try
                Dim tmpPass As String = GetValue2Key("MAIL2TICKET_POP3PWD_ENCRYPTED")
                If Not tmpPass = "" Then
                    POP3_PWD = TokenCacheHelper.EncDec4PHP.Decrypt(tmpPass, "")
                Else
                    POP3_PWD = GetValue2Key("MAIL2TICKET_POP3PWD")
                End If
            Catch ex As Exception
                POP3_PWD = GetValue2Key("MAIL2TICKET_POP3PWD")
            End Try

            'Mailloop check
            Try
                ' GetValue2Boolean_true already returns True on a missing or bad value; the extra
                ' Catch sets the same default.
                CHECKFORMAILLOOP = GetValue2Boolean_true("CHECKFORMAILLOOP")
            Catch ex As Exception
                CHECKFORMAILLOOP = True
            End Try

            ' These flags default to False when absent, and each absent key also writes an error
            ' line to the log.
            POP3_LEAVE_MSG = GetValue2Boolean("MAIL2TICKET_POP3LEAVE_MSG")
            POP3_GET_READED_MAILS = GetValue2Boolean("MAIL2TICKET_GETREADEDMAILS")
            M2T_INFORMADMINUNKNOWNSENDER = GetValue2Boolean("M2T_INFORMADMINUNKNOWNSENDER")

            OAUTH_CLIENTID = GetValue2Key("MAIL2TICKET_CLIENTID")
            OAUTH_TENANTID = GetValue2Key("MAIL2TICKET_TENANTID")

            POP3_SSL = GetValue2Key("MAIL2TICKET_POP3SSL")
            If POP3_SSL = "" Then POP3_SSL = 0

            POP3_SECURE_CONNECTION = GetValue2Key("MAIL2TICKET_POP3_SECURE_CONNECTION")
            If POP3_SECURE_CONNECTION = "" Then POP3_SECURE_CONNECTION = 0

            DEFAULT_GROUP = GetValue2Key("MAIL2TICKET_DEFGROUP")
            If DEFAULT_GROUP = "" Then DEFAULT_GROUP = 0

            DEFAULT_CAT = GetValue2Key("MAIL2TICKET_DEFCAT")
            If DEFAULT_CAT = "" Then DEFAULT_CAT = 0

            DEFAULT_SUPPORTER = GetValue2Key("MAIL2TICKET_DEFSUPPORTER")
            If DEFAULT_SUPPORTER = "" Then DEFAULT_SUPPORTER = 0

            DEFAULT_CONTACT = GetValue2Key("MAIL2TICKET_DEFCONTACT")
            If DEFAULT_CONTACT = "" Then DEFAULT_CONTACT = 0

            ' Accepts only numeric text: "30" gives 30, while "" or "abc" give the default of 60.
            Dim tmpDesire As String = GetValue2Key("DEFAULT_DESIRE4TICKETS")
            If tmpDesire = "" Or Not IsNumeric(tmpDesire) Then
                DEFAULT_DESIRE = 60
            Else
                DEFAULT_DESIRE = CDbl(tmpDesire)
            End If

            HTTPURL = GetValue2Key("HTTPURL")
            MAILLINK = GetValue2Key("SHOWLINK")
            ' The link and due-date options default to the strings "0" and "1", so a missing
            ' SHOWDUEDATE means the due date is shown.
            If MAILLINK = "" Then MAILLINK = "0"

            MAILDUEDATE = GetValue2Key("SHOWDUEDATE")
            If MAILDUEDATE = "" Then MAILDUEDATE = "1"

            SENDATTACHMENTS = GetValue2Boolean("SENDATTACHMENTS")
            GROUPUPLOADDIR = GetValue2Boolean("GROUPUPLOADDIR")

            TICKETTYPEID = GetValue2Key("MAIL2TICKET_TICKETTYPE")
            If TICKETTYPEID = "" Then TICKETTYPEID = "0"

            MANDANTENID = GetValue2Key("MAIL2TICKET_MANDANTENID")
            If MANDANTENID = "" Then MANDANTENID = "0"

            CATEGORYDEPENDS = GetValue2Key("CATEGORYDEPENDS")
            If CATEGORYDEPENDS = "" Then CATEGORYDEPENDS = 0

            COSTRATESOURCE = GetValue2Key("COSTRATESOURCE")
            If COSTRATESOURCE = "" Then COSTRATESOURCE = 0

            USEDEFAULTCOSTGROUP = GetValue2Key("USEDEFAULTCOSTGROUP")
            If USEDEFAULTCOSTGROUP = "" Then USEDEFAULTCOSTGROUP = 0

            DB_TYPE = GetValue2Key("DBTYPE")
            DB_USE_OLD_OLEDB = GetValue2Boolean("DB_USE_OLD_OLEDB")
            DB_USER = GetValue2Key("DBUSER")

            Try
                Dim tmpPass As String = GetValue2Key("DBPASS_ENCRYPTED")
                If Not tmpPass = "" Then
                    DB_PWD = TokenCacheHelper.EncDec4PHP.Decrypt(tmpPass, "")
                Else
                    DB_PWD = GetValue2Key("DBPASS")
                End If
            Catch ex As Exception
                DB_PWD = GetValue2Key("DBPASS")
            End Try

            DB_HOST = GetValue2Key("DBHOST")
            DB_ADDRESS = GetValue2Key("DBADDRESS")
            DB_SERVICENAME = GetValue2Key("DBSERVICENAME")
            DB_NAME = GetValue2Key("DBNAME")

            DB_PORT = GetValue2Key("DBPORT")
            ' An empty or "0" port becomes 1521 for oci8 and stays "0" for any other type. A real
            ' port is joined onto the host only when DBADDRESS is empty: host "dbsrv" with port
            ' "1433" becomes "dbsrv,1433".
            If DB_PORT = "" Or DB_PORT = "0" Then
                If DB_TYPE = "oci8" Then
                    DB_PORT = "1521"
                Else
                    DB_PORT = "0"
                End If
            ElseIf DB_ADDRESS = "" Then
                DB_HOST = DB_HOST + "," + DB_PORT
            End If

            ' The parser keeps the raw PHP file text, so a host written as "SRV\\INST" arrives
            ' with a doubled backslash; this turns it into "SRV\INST".
            DB_HOST = DB_HOST.Replace("\\", "\")

            SMTP_HOST = GetValue2Key("MAIL_SMTPHOST")
            SMTP_PORT = GetValue2Key("MAIL_SMTPPORT")
            SMTP_ACTIVE = GetValue2Boolean("MAILACTIVE")
            SMTP_FROM = GetValue2Key("MAIL_SMTPFROM")
            ' Keeps only the first address-like match, so a value carrying a display name plus an
            ' address in angle brackets is reduced to the bare address. When nothing matches, the
            ' original text is kept and a warning is logged.
            SMTP_FROM = getMailadressFromString(SMTP_FROM)

            SMTPSSL = GetValue2Boolean("SMTPSSL")

            USETLS12 = GetValue2Boolean("USETLS12")

            SMTPAUTH = GetValue2Key("MAIL_SMTPAUTH")
            If SMTPAUTH = "" Then SMTPAUTH = 0

            SMTPUSER = GetValue2Key("MAIL_SMTPUSER")


            Try
                Dim tmpPass As String = GetValue2Key("MAIL_SMTPPASSWORD_ENCRYPTED")
                If Not tmpPass = "" Then
                    SMTPPASS = TokenCacheHelper.EncDec4PHP.Decrypt(tmpPass, "")
                Else
                    SMTPPASS = GetValue2Key("MAIL_SMTPPASSWORD")
                End If
            Catch ex As Exception
                SMTPPASS = GetValue2Key("MAIL_SMTPPASSWORD")
            End Try

            Try
                ' The connection type defaults to POP3 when unset.
                CONNECTIONTYPE = GetValue2Key("M2T_CONNECTIONTYPE")
                If CONNECTIONTYPE = "" Then
                    CONNECTIONTYPE = "POP3"
                End If
            Catch ex As Exception
                CONNECTIONTYPE = "POP3"
            End Try

            ' Umwandlungsfunktion des User-Accounts 
            POP3_USR_EMAIL = SMTP_FROM
            If Not POP3_USR = "" Then
                If POP3_USR.Contains("@") Then
                    POP3_USR_EMAIL = SMTP_FROM
                    POP3_USR_REAL_EMAIL = POP3_USR
                Else
                    'Richtige E-Mailadresse erstellen und dann zurückgeben
                    If Not POP3_USR = "" Then
                        Dim fromArray As String() = SMTP_FROM.Split("@"c)
                        If fromArray.Length > 1 Then
                            If fromArray(1) <> Nothing Then
                                POP3_USR_REAL_EMAIL = POP3_USR & "@" & fromArray(1)
                            Else
                                POP3_USR_REAL_EMAIL = SMTP_FROM
                            End If
                        Else
                            POP3_USR_REAL_EMAIL = SMTP_FROM
                        End If
                        POP3_USR_EMAIL = SMTP_FROM
                    End If
                End If
            End If

            ' A fixed default display name; the two blocks below may blank it or replace it.
            POP3_USR_NAME = "BRIVAFEN E-Mail2Ticket-Administrator"

            ' For three fixed sender addresses, both display names are blanked. A configured
            ' M2T_SMTP_FROM_NAME still overrides this, because it is applied afterwards.
            If SMTP_FROM = "mailbox1@helpdesk.example" Or SMTP_FROM = "mailbox2@helpdesk.example" Or SMTP_FROM = "mailbox3@helpdesk.example" Then
                POP3_USR_NAME = ""
                SMTP_FROM_NAME = ""
            End If

            Try
                Dim tmpFromName As String = GetValue2Key("M2T_SMTP_FROM_NAME")
                If Not tmpFromName = "" Then
                    If DEBUG_MODE Then WriteLog("DEBUG <SetConfigValues>- Config-Variable [M2T_SMTP_FROM_NAME] definiert: [" + tmpFromName + "]", True)
                    ' Double quotes are removed here, because readConfig strips only single quotes
                    ' from values.
                    SMTP_FROM_NAME = tmpFromName.Replace("""", "")
                    POP3_USR_NAME = tmpFromName.Replace("""", "")
                    If DEBUG_MODE Then WriteLog("DEBUG <SetConfigValues>- Absendername des Dienstes gesetzt: [" + SMTP_FROM_NAME + "]", True)
                End If
            Catch ex As Exception
                If DEBUG_MODE Then WriteLog("DEBUG <SetConfigValues>- Config-Variable [M2T_SMTP_FROM_NAME] nicht definiert.", True)
            End Try

            ' Without an admin recipient from the ini, failure notices go to the sender address.
            ' With the loop check on, a recipient equal to either of the mailbox's own addresses
            ' (ignoring case) is cleared. So the fallback to SMTP_FROM is always cleared in that
            ' mode, since it equals POP3_USR_EMAIL.
            If FAILED_SMTP_TO = "" Then FAILED_SMTP_TO = SMTP_FROM
            If CHECKFORMAILLOOP = True Then
                If POP3_USR_EMAIL.ToLower = FAILED_SMTP_TO.ToLower Or POP3_USR_REAL_EMAIL.ToLower = FAILED_SMTP_TO.ToLower Then
                    FAILED_SMTP_TO = ""
                End If
            End If

            MAILDOMAIN = GetValue2Key("MAIL2TICKET_MAILDOMAIN")
            If Not MAILDOMAIN = "" Then
                'Domain-Liste aufbereiten...
                MAILDOMAIN = MAILDOMAIN.Replace("@", "")
                ' Replaces each pair of spaces once, so three spaces become two; the space
                ' replacement further down turns what is left into separators anyway.
                MAILDOMAIN = MAILDOMAIN.Replace("  ", " ")
                MAILDOMAIN = MAILDOMAIN.Trim
                MAILDOMAIN = MAILDOMAIN.Replace(",", ";")
                MAILDOMAIN = MAILDOMAIN.Replace(vbTab, ";")
                MAILDOMAIN = MAILDOMAIN.Replace(" ", ";")
            End If

            MAILDOMAIN_KEEPINBOX = GetValue2Boolean("MAIL2TICKET_MAILDOMAIN_KEEPINBOX")

            MAIL_CONTACT_ACTIVE = GetValue2Key("NOTIFYCONTACT")

            MAIL_CONTACT_ONOPEN_ACTIVE = GetValue2Key("NOTIFYCONTACTOPEN")
            MAIL_CONTACT_EDIT_ACTIVE = GetValue2Key("NOTIFYCONTACTEDIT")
            NOTIFYINTERESTUSERS = GetValue2Boolean("NOTIFYINTERESTUSERS")

            MAIL_SUPPORT_ACTIVE = GetValue2Key("MAILSUPPORT")

            REPLAY_TO_SENDER_ACTIVE = GetValue2Key("REPLAYTOSENDER")

            DONTSENTDATATOCONTACT = GetValue2Key("DONTSENTDATATOCONTACT")
            If DONTSENTDATATOCONTACT = "" Then DONTSENTDATATOCONTACT = 0

            CATFORSENDER = GetValue2Boolean("CATFORSENDER")

            M2T_REPLYJUST2CONTACTS = GetValue2Boolean("M2T_REPLYJUST2CONTACTS")

            CHECKAUTOREPLYS = GetValue2Boolean("M2T_CHECKAUTOREPLYS")

            Try
                M2T_SUBJECTFILTER = GetValue2Boolean("M2T_SUBJECTFILTER")
            Catch ex As Exception
                M2T_SUBJECTFILTER = False
            End Try

            REPLAY_SUBJECT = GetValue2Key("M2T_RESPONSESUBJECT")
            If REPLAY_SUBJECT = "" Then REPLAY_SUBJECT = REPLY_SUBJECT_DEFAULT

            If MAIL_CONTACT_ACTIVE = "" Then MAIL_CONTACT_ACTIVE = 0
            If MAIL_CONTACT_ONOPEN_ACTIVE = "" Then MAIL_CONTACT_ONOPEN_ACTIVE = 0
            If MAIL_CONTACT_EDIT_ACTIVE = "" Then MAIL_CONTACT_EDIT_ACTIVE = 0
            If MAIL_SUPPORT_ACTIVE = "" Then MAIL_SUPPORT_ACTIVE = 0
            If REPLAY_TO_SENDER_ACTIVE = "" Then REPLAY_TO_SENDER_ACTIVE = 0

            ' The backup folder comes from the ini, not from the PHP file. Failure to create it is
            ' logged, and the load continues.
            If Not BACKUP_MAIL_DIR = "" Then
                'Falls Verzeichnis für das MailBackup nicht vorhanden ist, Systemverzeichnis erstellen...
                If Not Directory.Exists(BACKUP_MAIL_DIR) Then
                    Try
                        Directory.CreateDirectory(BACKUP_MAIL_DIR)
                    Catch err As Exception
                        WriteLog("Fehler - Verzeichnis [" + BACKUP_MAIL_DIR + "] für Mailbackup konnte nicht angelegt werden", True)
                    End Try
                End If
            End If

            ADDMAILASDOCUMENT = GetValue2Boolean("MAIL2TICKET_ADDMAILASDOCUMENT")
            If ADDMAILASDOCUMENT = False Then ADDMAILASDOCUMENT = False

            ' The Attachments folder under the base directory is the working folder that
            ' GetFileInfo reads from and CleanAttachDirectory empties. This call has no Try of its
            ' own, so a failure here ends the method.
            If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory + "Attachments") Then
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory + "Attachments")
            End If

            HM_UPLOAD_DIR_2 = GetValue2Key("_HM_UPLOAD")
            If HM_UPLOAD_DIR_2 = "" Then
                HM_UPLOAD_DIR_2 = Path.Combine(HM_CONFIG_DIR, "upload")
            Else
                HM_UPLOAD_DIR_2 = Replace(HM_UPLOAD_DIR_2, ".DS.", Path.DirectorySeparatorChar)
            End If

            CATEGORY_ESCALATION = GetValue2Key("CATEGORY_ESCALATION")
            If CATEGORY_ESCALATION = "" Then CATEGORY_ESCALATION = 0

            ESCALATION_START = GetValue2Key("ESCALATION_START2")
            ' Escalation windows are seven comma-separated entries, one per day. The second window
            ' defaults to seven empty entries, and the day mask defaults to five 1s followed by
            ' two 0s, which also replaces an all-zero mask.
            If ESCALATION_START = "" Then ESCALATION_START = "08:00,08:00,08:00,08:00,08:00,08:00,08:00"

            ESCALATION_STOP = GetValue2Key("ESCALATION_STOP2")
            If ESCALATION_STOP = "" Then ESCALATION_STOP = "18:00,18:00,18:00,18:00,18:00,18:00,18:00"

            ESCALATION_START3 = GetValue2Key("ESCALATION_START3")
            If ESCALATION_START3 = "" Then ESCALATION_START3 = ",,,,,,"

            ESCALATION_STOP3 = GetValue2Key("ESCALATION_STOP3")
            If ESCALATION_STOP3 = "" Then ESCALATION_STOP3 = ",,,,,,"

            ESCALATION_DAYS = GetValue2Key("ESCALATION_DAYS")
            If ESCALATION_DAYS = "" Or ESCALATION_DAYS = "0,0,0,0,0,0,0" Then ESCALATION_DAYS = "1,1,1,1,1,0,0"

            STANDARDPRIORITY = GetValue2Key("STANDARDPRIORITY")
            ' STANDARDPRIORITY is the fallback that GetPrioID returns for empty or unrecognised
            ' priority text.
            If STANDARDPRIORITY = "" Then STANDARDPRIORITY = 2

            CHECKINTERVAL = GetValue2Key("MAIL2TICKET_CHECKINTERVAL")
            ' A missing or zero check interval becomes 1, so the interval can never be zero.
            If CHECKINTERVAL = 0 Then CHECKINTERVAL = 1

            M2T_CHECKMAILBODY = GetValue2Key("M2T_CHECKMAILBODY")
            If M2T_CHECKMAILBODY = "" Then M2T_CHECKMAILBODY = 0

            Try
                USEIFRAME = GetValue2Key("M2T_USEIFRAME")
                If USEIFRAME = 0 Then USEIFRAME = 0
            Catch ex As Exception
                USEIFRAME = 0
            End Try

            Try
                USEINLINEGRAPHICSFORIFRAME = GetValue2Boolean("M2T_USEINLINEGRAPHICSFORIFRAME")
            Catch ex As Exception
                USEINLINEGRAPHICSFORIFRAME = False
            End Try

            Try
                M2T_TICKETEDITONLY = GetValue2Key("M2T_TICKETEDITONLY")
                If M2T_TICKETEDITONLY = 0 Then M2T_TICKETEDITONLY = 0
            Catch ex As Exception
                M2T_TICKETEDITONLY = 0
            End Try
            Try
                M2T_REPLYTPL4TICKETEDITONLY = GetValue2Key("M2T_REPLYTPL4TICKETEDITONLY")
                If M2T_REPLYTPL4TICKETEDITONLY = 0 Then M2T_REPLYTPL4TICKETEDITONLY = 0
            Catch ex As Exception
                M2T_REPLYTPL4TICKETEDITONLY = 0
            End Try
            Try
                M2T_EDITABLE_CHILDTICKETS = GetValue2Key("M2T_EDITABLE_CHILDTICKETS")
            Catch ex As Exception
                M2T_EDITABLE_CHILDTICKETS = False
            End Try
            Try
                IMAPFOLDER = GetValue2Key("M2T_IMAPFOLDER")
                If IMAPFOLDER = "" Then IMAPFOLDER = ""
            Catch ex As Exception
                IMAPFOLDER = ""
            End Try

            ' When the mail contact default is missing or 0, the T2T_DEFCONTACT value is tried
            ' next, and 0 is kept if that is absent too.
            If DEFAULT_CONTACT = 0 Then
                DEFAULT_CONTACT = GetValue2Key("T2T_DEFCONTACT")
                If DEFAULT_CONTACT = "" Then DEFAULT_CONTACT = 0
            End If

            DEFAULT_LANG = GetValue2Key("DEFLANG")
            If DEFAULT_LANG = "" Then
                DEFAULT_LANG = "de"
            End If

            Try
                HMCOMPANY = GetValue2Key("HM_COMPANY")
            Catch ex As Exception
                HMCOMPANY = ""
            End Try

            ' One Try covers this whole group. An exception on any line resets the listed values
            ' to their defaults, while values assigned before that line in the group keep what was
            ' read.
            Try
                SERVICEUPDATEDATA = GetValue2Key("SERVICEUPDATEDATA")
                If SERVICEUPDATEDATA = "" Then SERVICEUPDATEDATA = ""
                SERVICEUPDATEUSER = GetValue2Key("SERVICEUPDATEUSER")
                If SERVICEUPDATEUSER = 0 Then SERVICEUPDATEUSER = 0
                SERVICEUPDATECONTACT = GetValue2Key("SERVICEUPDATECONTACT")
                If SERVICEUPDATECONTACT = 0 Then SERVICEUPDATECONTACT = 0
                SERVICEIMPORTUSER = GetValue2Key("SERVICEIMPORTUSER")
                If SERVICEIMPORTUSER = 0 Then SERVICEIMPORTUSER = 0
                SERVICEIMPORTCONTACT = GetValue2Key("SERVICEIMPORTCONTACT")
                If SERVICEIMPORTCONTACT = 0 Then SERVICEIMPORTCONTACT = 0

                AD_COSTCENTER = GetValue2Key("AD_COSTCENTER")
                If AD_COSTCENTER = "" Then AD_COSTCENTER = ""
                DEFAULTUSERGROUP = GetValue2Key("DEFGROUP")
                If DEFAULTUSERGROUP = 0 Then DEFAULTUSERGROUP = 0
                SERVICEIMPORTDAYS = GetValue2Key("SERVICEIMPORTDAYS")
                If SERVICEIMPORTDAYS = "" Then SERVICEIMPORTDAYS = ""
                SERVICEIMPORTSTARTTIME = GetValue2Key("SERVICEIMPORTSTARTTIME")
                If SERVICEIMPORTSTARTTIME = "" Then SERVICEIMPORTSTARTTIME = "20:00"
            Catch ex As Exception
                SERVICEUPDATEDATA = ""
                SERVICEUPDATEUSER = 0
                SERVICEUPDATECONTACT = 0
                SERVICEIMPORTUSER = 0
                SERVICEIMPORTCONTACT = 0
                DEFAULTUSERGROUP = 0
            End Try

            Try
                MAILSUPPORTCREATEACTIVE = GetValue2Key("NOTIFYSUPPORTCREATEACTIVE")
                MAILSUPPORTCREATESUPPORTER = GetValue2Key("NOTIFYSUPPORTCREATESUPPORTER")
                MAILSUPPORTCREATEGROUP = GetValue2Key("NOTIFYSUPPORTCREATEGROUP")
                MAILSUPPORTCREATECATEGORY = GetValue2Key("NOTIFYSUPPORTCREATECATEGORY")
                MAILSUPPORTCREATEFALLBACK = GetValue2Key("NOTIFYSUPPORTCREATEFALLBACK")
                MAILSUPPORTCREATEDEFAULT = GetValue2Key("NOTIFYSUPPORTCREATEDEFAULT")

                MAILSUPPORTEDITACTIVE = GetValue2Key("NOTIFYSUPPORTEDITACTIVE")
                MAILSUPPORTEDITSUPPORTER = GetValue2Key("NOTIFYSUPPORTEDITSUPPORTER")
                MAILSUPPORTEDITGROUP = GetValue2Key("NOTIFYSUPPORTEDITGROUP")
                ' The same key is read into two separate globals.
                CONNECTMAILSUPPORTEDITGROUPIONTYPE = GetValue2Key("NOTIFYSUPPORTEDITGROUP")
                MAILSUPPORTEDITCATEGORY = GetValue2Key("NOTIFYSUPPORTEDITCATEGORY")
                MAILSUPPORTEDITFALLBACK = GetValue2Key("NOTIFYSUPPORTEDITFALLBACK")
                MAILSUPPORTEDITDEFAULT = GetValue2Key("NOTIFYSUPPORTEDITDEFAULT")
                MAILSUPPORTEDITLASTUSER = GetValue2Key("NOTIFYSUPPORTEDITLASTUSER")

                ' Convert.ToInt32 returns 0 for Nothing, so a missing template ID gives 0.
                ' Non-numeric text throws, and the Catch then resets only these four values; the
                ' other notify settings keep what was already read.
                M2T_REPLYMAILTEMPLATEID = Convert.ToInt32(GetValue2Key("M2T_REPLYMAILTEMPLATEID"))
            Catch ex As Exception
                MAILSUPPORTCREATEACTIVE = 0
                MAILSUPPORTEDITACTIVE = 0
                MAILSUPPORTEDITLASTUSER = 0
                M2T_REPLYMAILTEMPLATEID = 0
            End Try

            ASSETDESK = GetValue2Boolean("ASSETDESK")

            Try
                COUCHHOST = GetValue2Key("COUCHHOST")
            Catch ex As Exception

            End Try

            Try
                UPDATEFIELDS = GetValue2Key("UPDATEFIELDS")
            Catch ex As Exception
                ' GetValue2Key catches its own errors and returns "", so these fallback lists
                ' apply only if the assignment itself throws.
                UPDATEFIELDS = "phone,mobil,fax,companyid,room,department"
            End Try

            Try
                ADIDENTIFIER = GetValue2Key("ADIDENTIFIER")
            Catch ex As Exception
                ADIDENTIFIER = "userPrincipalName"
            End Try

            Try
                THIRDPARTYSYSTEMREGEX = GetValue2Key("M2T_THIRDPARTYSYSTEMREGEX")
            Catch ex As Exception
                THIRDPARTYSYSTEMREGEX = ""
            End Try

            Try
                THIRDPARTYKEYTOTICKETS = GetValue2Boolean("M2T_THIRDPARTYKEYTOTICKETS")
            Catch ex As Exception
                THIRDPARTYKEYTOTICKETS = False
            End Try

            Try
                TICKETDEFAULT_ISPROBLEM = GetValue2Key("DEFAULTISPROBLEM")
            Catch ex As Exception
                TICKETDEFAULT_ISPROBLEM = 0
            End Try

            Try
                ' SSO_OR_INDEX is changed only when the flag is set; otherwise it keeps whatever
                ' value it had before.
                If GetValue2Boolean("USESSOINURL") Then
                    SSO_OR_INDEX = "sso.php"
                End If
            Catch ex As Exception

            End Try

            Try
                USEPROXYFORREQUESTS = GetValue2Boolean("USEPROXYFORREQUESTS")
            Catch ex As Exception
                USEPROXYFORREQUESTS = False
            End Try

            Try
                DEFAULTINTERN = GetValue2Boolean("DEFAULTINTERN")
            Catch ex As Exception
                DEFAULTINTERN = False
            End Try

            Try
                AUTOAZUREIMPORTACTIVE = GetValue2Boolean("AUTOAZUREIMPORT")
            Catch ex As Exception
                AUTOAZUREIMPORTACTIVE = False
            End Try
            Try
                NOTUSEAUTOMAILHEADER = GetValue2Boolean("NOTUSEAUTOMAILHEADER")
            Catch ex As Exception
                NOTUSEAUTOMAILHEADER = False
            End Try

            If DEBUG_MODE Then WriteLog("Fertig - Config-Daten komplett geladen", True)
            ' The attachment name list is emptied only at the end of a complete load.
            TicketAttachmentsFilenames.Clear()
        Catch err As Exception
            ' Values assigned before the failing step stay set, and later ones keep their earlier
            ' values. The last "Setze" debug line usually names the key that was read just before
            ' the failure.
            WriteLog("Fehler in <SetConfigValues>: " + err.Message)
            WriteLog("Fehler in <SetConfigValues>: Die Konfigurationsdaten wurden nicht korrekt geladen")
            If DEBUG_MODE Then WriteLog("Wahrscheinlich wurde der letzte angezeigte Wert nicht in der configuration.php gefunden.", True)
        End Try
    End Sub

    ' Logging:
    Public Sub WriteLog(msg As String)
        ' Appends one time-stamped line per call to Logs\<day>.<month>.<year>.log under the base
        ' directory, opening and closing the file each time. Day and month are not zero-padded, so
        ' the 5th of March gives "5.3.<year>.log".
        Dim tmpFilePath As String
        Dim tmpFileName As String = ""
        Dim logPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")

        Try
            If Not Directory.Exists(logPath) Then
                Directory.CreateDirectory(logPath)
            End If

            Dim tmpDT As DateTime = DateTime.Now
            Dim tmpDateText As String
            tmpDateText = tmpDT.Day.ToString
            tmpFileName = tmpDateText + "."
            tmpDateText = tmpDT.Month.ToString
            tmpFileName = tmpFileName + tmpDateText + "."
            tmpDateText = tmpDT.Year.ToString
            tmpFileName = tmpFileName + tmpDateText + ".log"
        Catch err As Exception
            ' If building the date-based name fails, the fixed file name is used in the same Logs
            ' folder.
            tmpFileName = LOG_FILE_NAME
        End Try

        tmpFilePath = System.IO.Path.Combine(logPath, tmpFileName)

        ' Write errors are swallowed, so logging can never throw into a caller, even the Catch
        ' blocks that call it.
        Try
            Dim tmpLogStream As New StreamWriter(tmpFilePath, True)

            ' DateTime.Now.ToString follows the current culture, so the timestamp format depends
            ' on the machine's regional settings.
            tmpLogStream.WriteLine("[" + DateTime.Now.ToString + "] " + msg)
            tmpLogStream.Close()
        Catch err As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the same daily file as the other overload, with "DEBUG " after the timestamp. The
    ''' value of debug does not change the output; callers check DEBUG_MODE themselves before
    ''' calling.
    ''' </summary>
    Public Sub WriteLog(msg As String, debug As Boolean)
        Dim tmpFilePath As String
        Dim tmpFileName As String = ""
        Dim logPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")

        Try
            If Not Directory.Exists(logPath) Then
                Directory.CreateDirectory(logPath)
            End If
            Dim tmpDT As DateTime = DateTime.Now
            Dim tmpDateText As String
            tmpDateText = tmpDT.Day.ToString
            tmpFileName = tmpDateText + "."
            tmpDateText = tmpDT.Month.ToString
            tmpFileName = tmpFileName + tmpDateText + "."
            tmpDateText = tmpDT.Year.ToString
            tmpFileName = tmpFileName + tmpDateText + ".log"
        Catch err As Exception
            tmpFileName = LOG_FILE_NAME
        End Try

        tmpFilePath = System.IO.Path.Combine(logPath, tmpFileName)

        Try
            Dim tmpLogStream As New StreamWriter(tmpFilePath, True)

            tmpLogStream.WriteLine("[" + DateTime.Now.ToString + "] DEBUG " + msg)
            tmpLogStream.Close()
        Catch err As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Converts HTML-ish text for storage by inserting CRLFs at line-break and block tags, rather
    ''' than parsing the markup. Other tags stay in the text; only style blocks, QP soft breaks, two
    ''' entities, quotes, iframe markers and VML rules are removed. The result has no blank lines.
    ''' </summary>
    Public Function StripTags(ByVal HTML As String) As String

        StripTags = Regex.Replace(HTML, "<br>", vbCrLf, RegexOptions.IgnoreCase)
        ' Case-sensitive and requires a space after "style", so "<style>" without attributes or
        ' "<STYLE " is left in place. Singleline lets ".*?" span line breaks up to the nearest
        ' closing tag.
        StripTags = Regex.Replace(StripTags, "<style .*?</style>", "", RegexOptions.Singleline)
        StripTags = Regex.Replace(StripTags, "<br />", vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "<p>", "<p>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</p>", "</p>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "<div>", "<div>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</div>", "</div>" & vbCrLf, RegexOptions.IgnoreCase)

        StripTags = Regex.Replace(StripTags, "</h1>", "</h1>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</h2>", "</h2>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</h3>", "</h3>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</h4>", "</h4>" & vbCrLf, RegexOptions.IgnoreCase)

        StripTags = Regex.Replace(StripTags, "</table>", "</table>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</tr>", "</tr>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</th>", "</th>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</thead>", "</thead>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</tfoot>", "</tfoot>" & vbCrLf, RegexOptions.IgnoreCase)

        StripTags = Regex.Replace(StripTags, "<pre>", "<pre>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "</pre>", "</pre>" & vbCrLf, RegexOptions.IgnoreCase)
        StripTags = Regex.Replace(StripTags, "<blockquote>", "<blockquote>" & vbCrLf, RegexOptions.IgnoreCase)

        ' Removes quoted-printable soft line breaks ("=" at the end of a line), which rejoins
        ' lines split by that encoding.
        StripTags = Regex.Replace(StripTags, "=\r\n", "")
        StripTags = Regex.Replace(StripTags, "</html>=", "</html>", RegexOptions.IgnoreCase)


        ' "&nbsp;" is deleted rather than turned into a space, so "a&nbsp;b" becomes "ab".
        StripTags = Regex.Replace(StripTags, "&nbsp;", "")
        StripTags = Regex.Replace(StripTags, "&amp;", "&")
        ' Without Multiline, "^" anchors only at the start of the whole text, so this removes just
        ' the leading run of non-word characters, such as breaks added before the first tag.
        StripTags = Regex.Replace(StripTags, "^\W+", "")
        StripTags = Regex.Replace(StripTags, "'", "")


        ' Removes the "iframe=...]" part of an opening marker and the whole "[/iframe]" closing
        ' marker.
        StripTags = Regex.Replace(StripTags, "iframe=\w*]", "")
        StripTags = Regex.Replace(StripTags, "\[/iframe\]", "")

        ' Plain string replacement, so the backslashes and braces are matched literally. The
        ' "..shape" rule must run before ".shape"; in the other order, a stray "." would be left
        ' behind.
        StripTags = StripTags.Replace("v\:* {behavior:url(#default#VML);}", "")
        StripTags = StripTags.Replace("o\:* {behavior:url(#default#VML);}", "")
        StripTags = StripTags.Replace("w\:* {behavior:url(#default#VML);}", "")
        StripTags = StripTags.Replace("..shape {behavior:url(#default#VML);}", "")
        StripTags = StripTags.Replace(".shape {behavior:url(#default#VML);}", "")

        ' Repeats until no CRLF pair remains, so every run of breaks ends as a single CRLF: "a" +
        ' CRLF×3 + "b" becomes "a" + CRLF + "b".
        Do While Regex.IsMatch(StripTags, "(\r\n){2}")
            StripTags = Regex.Replace(StripTags, "(\r\n){2}", vbCrLf)
        Loop

    End Function

    ''' <summary>
    ''' Escapes single quotes as the numeric HTML entity and, like StripTags, collapses every run of
    ''' CRLFs down to one.
    ''' </summary>
    Public Function FormatPlainText_old(tmpText As String) As String
        Dim _retText As String = tmpText

        _retText = Regex.Replace(_retText, "'", "&#39;")

        Do While Regex.IsMatch(_retText, "(\r\n){2}")
            _retText = Regex.Replace(_retText, "(\r\n){2}", vbCrLf)
        Loop

        Return _retText
    End Function

    ''' <summary>
    ''' Escapes quotes and angle brackets, removes VML rules, then rebuilds the lines. The text is
    ''' split on CR, so each piece after the first starts with the LF of its CRLF. Runs of empty
    ''' pieces are dropped, except that two or more in a row produce one blank line. A non-empty
    ''' result always ends with CRLF.
    ''' </summary>
    Public Function FormatPlainText(tmpText As String) As String

        Dim _retTmp As String = tmpText
        _retTmp = Regex.Replace(_retTmp, "'", "&#39;")

        ' Double quotes are dropped, while single quotes were turned into "&#39;" just above.
        _retTmp = Regex.Replace(_retTmp, """", "")
        _retTmp = Regex.Replace(_retTmp, vbVerticalTab, " ")
        _retTmp = Regex.Replace(_retTmp, "<", "&lt;")
        _retTmp = Regex.Replace(_retTmp, ">", "&gt;")


        _retTmp = _retTmp.Replace("v\:* {behavior:url(#default#VML);}", "")
        _retTmp = _retTmp.Replace("o\:* {behavior:url(#default#VML);}", "")
        _retTmp = _retTmp.Replace("w\:* {behavior:url(#default#VML);}", "")
        _retTmp = _retTmp.Replace("..shape {behavior:url(#default#VML);}", "")
        _retTmp = _retTmp.Replace(".shape {behavior:url(#default#VML);}", "")

        Dim retString As String
        Dim tmpString As String
        Dim emptyCount As Integer = 0
        retString = ""
        ' Worked case: "a" CRLF CRLF "b" splits into "a", LF, LF+"b". The LF piece counts as
        ' empty, because "$" also matches before a final newline; one empty piece adds nothing, so
        ' the output is "a" CRLF "b" CRLF. With CRLF×3 there are two empty pieces, and the output
        ' keeps one blank line.
        Dim _strArray As String() = _retTmp.Split(ControlChars.Cr)
        For Each tmpString In _strArray

            ' Matches only a tab that is the very first character of a piece, meaning the first
            ' line or a line after a bare CR; after a CRLF, the piece starts with LF instead.
            tmpString = Regex.Replace(tmpString, "^\x09", " ----- ")

            If tmpString <> "" And Not Regex.IsMatch(tmpString, "^$") Then
                tmpString = Regex.Replace(tmpString, "^\x0A", "")
                If emptyCount > 1 Then
                    retString = retString + vbCrLf + tmpString + vbCrLf
                Else
                    retString = retString + tmpString + vbCrLf
                End If
                emptyCount = 0
            Else
                emptyCount = emptyCount + 1
            End If

        Next

        Return retString
    End Function

    ''' <summary>
    ''' Gets the text through the mail library's HTML-to-text conversion, then applies the same
    ''' escaping as FormatPlainText. All line-ending forms are normalised to CRLF, with CRLF and LF
    ''' CR matched before a lone CR or LF so that a pair is not counted twice.
    ''' </summary>
    Public Function FormatPlainText_new(msg As Limilabs.Mail.IMail) As String
        Dim retText As String = msg.GetTextFromHtml()
        retText = Regex.Replace(retText, "'", "&#39;")
        retText = Regex.Replace(retText, """", "")
        retText = Regex.Replace(retText, vbVerticalTab, " ")
        retText = Regex.Replace(retText, "<", "&lt;")
        retText = Regex.Replace(retText, ">", "&gt;")
        retText = Regex.Replace(retText, "\x0D\x0A|\x0A\x0D|\x0D|\x0A", vbCrLf)
        retText = retText.Replace("v\:* {behavior:url(#default#VML);}", "")
        retText = retText.Replace("o\:* {behavior:url(#default#VML);}", "")
        retText = retText.Replace("w\:* {behavior:url(#default#VML);}", "")
        retText = retText.Replace("..shape {behavior:url(#default#VML);}", "")
        retText = retText.Replace(".shape {behavior:url(#default#VML);}", "")
        ' Each pass shrinks runs of three CRLFs, so at most one blank line is left between
        ' paragraphs: CRLF×5 ends as CRLF×2.
        Dim tmpver As String = vbCrLf + vbCrLf + vbCrLf
        While retText.IndexOf(tmpver) > -1
            retText = retText.Replace(tmpver, vbCrLf + vbCrLf)
        End While

        Return retText
    End Function

    ''' <summary>
    ''' True when the text contains "!DOCTYPE HTML PUBLIC " anywhere, or ends with
    ''' "&lt;/BODY&gt;&lt;/HTML&gt;" with nothing between the two tags; all checks ignore case.
    ''' Everything else, including HTML without a doctype and with whitespace between the tags,
    ''' returns False.
    ''' </summary>
    Public Function ValidateTextAsHTML(HTML As String) As Boolean
        ValidateTextAsHTML = False

        Dim tmpRegEx As String = "^<!DOCTYPE HTML PUBLIC "
        If Regex.IsMatch(HTML, tmpRegEx, RegexOptions.IgnoreCase) Then
            ValidateTextAsHTML = True
            Exit Function
        End If

        tmpRegEx = "!DOCTYPE HTML PUBLIC "
        If Regex.IsMatch(HTML, tmpRegEx, RegexOptions.IgnoreCase) Then
            ValidateTextAsHTML = True
            Exit Function
        End If

        tmpRegEx = "</BODY></HTML>$"
        If Regex.IsMatch(HTML, tmpRegEx, RegexOptions.IgnoreCase) Then
            ValidateTextAsHTML = True
            Exit Function
        End If

    End Function


    ''' <summary>
    ''' With a non-blank HTML part, that part is converted directly. Otherwise the plain text part
    ''' is placed into a new message as HTML, so the library's HTML-to-text conversion also runs
    ''' over markup sent in the text part. Either result is then passed through StripTags.
    ''' </summary>
    Public Function GetTextFromHtmlInTextPart(msg As Limilabs.Mail.IMail) As String
        Dim tmpResultText As String
        If Not msg.Html.Trim = "" Then
            tmpResultText = msg.GetTextFromHtml()
        Else
            Dim builder = New Limilabs.Mail.MailBuilder With {.Html = msg.Text}
            Dim mailFromText As Limilabs.Mail.IMail = builder.Create()
            tmpResultText = mailFromText.GetTextFromHtml()
        End If
        Return StripTags(tmpResultText)
    End Function

    ''' <summary>
    ''' Removes path separators, spaces, CR/LF and angle brackets, and turns : * ? " | and ' into
    ''' "_". The name is then shortened from the front so that BACKUP_MAIL_DIR + "\" + name fits 255
    ''' characters, which keeps the extension.
    ''' </summary>
    Public Function CleanFileName(fileName As String) As String

        Try
            'Entfernen von unerwuenschten Zeichen + laenge des Filenames pruefen, evt. kuerzen:
            Dim retString As String = fileName.Replace("/", "")
            retString = retString.Replace("\", "")
            retString = retString.Replace(" ", "")
            retString = retString.Replace(vbCrLf, "")
            retString = retString.Replace(vbCr, "")
            retString = retString.Replace(vbNewLine, "")
            retString = retString.Replace("<", "")
            retString = retString.Replace(">", "")
            retString = retString.Replace(":", "_")
            retString = retString.Replace("*", "_")
            retString = retString.Replace("?", "_")
            retString = retString.Replace("""", "_")
            retString = retString.Replace("|", "_")
            retString = retString.Replace("'", "_")

            'max Dateinamen ist 255
            If (BACKUP_MAIL_DIR + "\" + retString).Length > 255 Then
                Dim laenge As Integer = (BACKUP_MAIL_DIR + "\" + retString).Length - 255
                retString = retString.Remove(0, laenge)
            End If

            Return retString
        Catch err As Exception
            WriteLog("Fehler in <CleanFileName>: " + err.Message)
            Return sqlClientModule.GetUniqueID().ToString + "_file"
        End Try

    End Function

    ''' <summary>
    ''' Maps header text to a priority from 1 to 4 by substring tests on the lowercased text. The
    ''' order matters: "sehr hoch" and "highest" are tested before "hoch" and "high", because the
    ''' longer words contain the shorter ones. Low words are tested first, so text containing both
    ''' "low" and "high" gives 1. Empty, "normal" or unknown text gives STANDARDPRIORITY.
    ''' </summary>
    Public Function GetPrioID(tmpString As String) As Integer
        Dim retInteger As Integer = STANDARDPRIORITY

        If tmpString = "" Then
            retInteger = STANDARDPRIORITY
        ElseIf Regex.IsMatch(tmpString.ToLower, "niedrig") Or Regex.IsMatch(tmpString.ToLower, "low") Or Regex.IsMatch(tmpString.ToLower, "lowest") Then
            retInteger = 1
        ElseIf Regex.IsMatch(tmpString.ToLower, "sehr hoch") Or Regex.IsMatch(tmpString.ToLower, "highest") Then
            retInteger = 4
        ElseIf Regex.IsMatch(tmpString.ToLower, "hoch") Or Regex.IsMatch(tmpString.ToLower, "high") Then
            retInteger = 3
        ElseIf Regex.IsMatch(tmpString.ToLower, "normal") Then
            retInteger = STANDARDPRIORITY
        Else
            retInteger = STANDARDPRIORITY
        End If

        Return retInteger
    End Function

    ''' <summary>
    ''' Names for priorities 1 to 4; any other value gets the name used for 2, even when
    ''' STANDARDPRIORITY is configured differently.
    ''' </summary>
    Public Function GetTextToPrioID(prioID As Integer) As String
        GetTextToPrioID = ""

        Select Case prioID
            Case 1
                GetTextToPrioID = "Niedrig"
            Case 2
                GetTextToPrioID = "Mittel"
            Case 3
                GetTextToPrioID = "Hoch"
            Case 4
                GetTextToPrioID = "Dringend"
            Case Else
                GetTextToPrioID = "Mittel"
        End Select
    End Function

    ''' <summary>
    ''' Deletes every file directly inside the Attachments folder, not its subfolders, and only when
    ''' at least one file exists; errors are logged. The name list is cleared afterwards whether or
    ''' not the delete succeeded.
    ''' </summary>
    Public Sub CleanAttachDirectory()
        Try
            Dim attachPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Attachments")
            If System.IO.Directory.Exists(attachPath) Then
                If System.IO.Directory.GetFiles(attachPath).Length > 0 Then
                    FileSystem.Kill(IO.Path.Combine(attachPath, "*.*"))
                    WriteLog(" INFO - Dateien aus ATTACHMENTS-Verzeichnis wurden ohne Fehler gelöscht.")
                End If
            End If
        Catch err As Exception
            WriteLog("Fehler in <CleanAttachDirectory>: " + err.Message)
        End Try

        If TicketAttachmentsFilenames.Count > 0 Then
            TicketAttachmentsFilenames.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Returns a table that always holds the five keys Extension, FileSize, ChangedFileName,
    ''' FileName and FileHash, pre-filled with defaults. If the file is missing or unreadable, the
    ''' error is logged and the defaults come back: a size of "0" and an empty ChangedFileName.
    ''' </summary>
    Public Function GetFileInfo(fileName As String, Optional FromUploadDir As Boolean = False, Optional FullFilePath As String = "") As Hashtable
        Dim retHash As New Hashtable
        retHash.Add("Extension", DEFAULT_EXTENSION)
        retHash.Add("FileSize", "0")
        retHash.Add("ChangedFileName", "")
        retHash.Add("FileName", fileName)
        retHash.Add("FileHash", "")

        Try
            Dim strFilePath As String
            Dim tmpTime As String
            Dim tmpExtFromFilename As String
            Dim tmpFilePath As String
            ' A full path wins. Otherwise the name is looked up in the upload folder or the local
            ' Attachments folder, depending on FromUploadDir.
            If Not FullFilePath = "" Then
                strFilePath = FullFilePath
            Else
                If FromUploadDir Then
                    tmpFilePath = HM_UPLOAD_DIR_2
                Else
                    tmpFilePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Attachments")
                End If
                strFilePath = IO.Path.Combine(tmpFilePath, fileName)
            End If
            Dim tmpFile As New FileInfo(strFilePath)
            ' Replaces the "0" string default with the Length value; FileInfo.Length throws for a
            ' missing file, which jumps to the Catch.
            retHash.Item("FileSize") = tmpFile.Length

            retHash.Item("FileHash") = MD5FileHash(strFilePath)

            ' Upload files get a fixed-width timestamp down to ten-thousandths of a second. Other
            ' files get unpadded fields joined together, made distinct below by appending a unique
            ' ID before the extension.
            If FromUploadDir Then
                tmpTime = System.DateTime.Now.ToString("yyyyMMddHHmmssffff")
            Else
                tmpTime = System.DateTime.Now.Day.ToString
                tmpTime = tmpTime + System.DateTime.Now.Month.ToString
                tmpTime = tmpTime + System.DateTime.Now.Year.ToString
                tmpTime = tmpTime + System.DateTime.Now.Hour.ToString
                tmpTime = tmpTime + System.DateTime.Now.Minute.ToString
                tmpTime = tmpTime + System.DateTime.Now.Second.ToString
                tmpTime = tmpTime + System.DateTime.Now.Millisecond.ToString
            End If

            'Datei Extension festellen
            tmpExtFromFilename = tmpFile.Extension
            ' FileInfo.Extension includes the dot, so up to nine characters follow it. For "a.PDF"
            ' the Extension entry becomes "pdf", while the new name keeps ".PDF". A missing or
            ' longer extension is replaced by ".dat", and ".dat" is also appended to the returned
            ' FileName.
            If Not tmpExtFromFilename = "" And tmpExtFromFilename.Length <= 10 Then
                retHash.Item("Extension") = tmpExtFromFilename.Replace(".", "").ToLower
            Else
                retHash.Item("FileName") = fileName + "." + DEFAULT_EXTENSION
                tmpExtFromFilename = "." + DEFAULT_EXTENSION
            End If

            ' A PHP file keeps "php" as its recorded extension but is stored under ".phps".
            If retHash.Item("Extension") = "php" Then
                tmpExtFromFilename = ".phps"
            End If

            If Not FromUploadDir Then
                tmpTime = tmpTime + sqlClientModule.GetUniqueID()
            End If
            tmpTime = tmpTime + tmpExtFromFilename

            ' Example for a local attachment: the timestamp digits, then the unique ID, then
            ' ".PDF".
            retHash.Item("ChangedFileName") = tmpTime
        Catch err As Exception
            WriteLog("Fehler in <GetFileInfo>: " + err.Message)
        End Try

        Return retHash
    End Function

    ''' <summary>
    ''' Reads the file through an 8192-byte buffer and returns the MD5 as 32 uppercase hex digits;
    ''' BitConverter writes "AB-CD-...", and the dashes are removed. A missing file throws to the
    ''' caller.
    ''' </summary>
    Private Function MD5FileHash(ByVal sFile As String) As String
        Dim md5Provider As New MD5CryptoServiceProvider

        ' Zugriffswert einstellen, Wert in Bytes
        Const cnsBufferValue As Integer = 8192

        Dim fsInput As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, cnsBufferValue)
        'Den Hashwert aus dem Stream berechnen
        md5Provider.ComputeHash(fsInput)
        fsInput.Close()
        Return Replace(BitConverter.ToString(md5Provider.Hash), "-", "")
    End Function

    ''' <summary>
    ''' Concatenates unpadded date and time fields, so the length varies and different moments can
    ''' give the same text: day 1 of month 12 and day 11 of month 2 both begin with "112".
    ''' </summary>
    Public Function generateFileName() As String
        Dim tmpString As String
        tmpString = System.DateTime.Now.Day.ToString
        tmpString = tmpString + System.DateTime.Now.Month.ToString
        tmpString = tmpString + System.DateTime.Now.Year.ToString
        tmpString = tmpString + System.DateTime.Now.Hour.ToString
        tmpString = tmpString + System.DateTime.Now.Minute.ToString
        tmpString = tmpString + System.DateTime.Now.Second.ToString
        tmpString = tmpString + System.DateTime.Now.Millisecond.ToString
        Return tmpString
    End Function

    ''' <summary>
    ''' Returns the part after the first "/", so the MIME type "image/png" gives "png". Text without
    ''' a slash, or with the slash at position 0, is returned unchanged.
    ''' </summary>
    Public Function getExtension(tmpExt As String) As String
        If tmpExt.IndexOf("/") > 0 Then
            Return tmpExt.Substring(tmpExt.IndexOf("/") + 1)
        Else
            Return tmpExt
        End If
    End Function

    ''' <summary>
    ''' Fügt Zeit im Format: dd.mm.yyyy hh:mm:ss ein
    ''' </summary>
    ''' <param name="tmpDateTime">DateTime-String UTC SQL</param>
    ''' <returns>String als Zeit dd.mm.yyyy hh:mm:ss</returns>
    ''' <remarks>Wandelt DateTime-String um: </remarks>
    Public Function getGermanyTime(tmpDateTime As String) As String

        ' CDate parses using the current culture. The output is day.month.year hour:minute:second
        ' without zero padding, such as "5.3.<year> 8:7:9". Unparseable input is logged and
        ' returned unchanged.
        Dim tmpString As String = tmpDateTime
        Try
            Dim tmpDT As DateTime = CDate(tmpDateTime)
            tmpString = tmpDT.Day.ToString
            tmpString = tmpString + "."
            tmpString = tmpString + tmpDT.Month.ToString
            tmpString = tmpString + "."
            tmpString = tmpString + tmpDT.Year.ToString
            tmpString = tmpString + " "
            tmpString = tmpString + tmpDT.Hour.ToString
            tmpString = tmpString + ":"
            tmpString = tmpString + tmpDT.Minute.ToString
            tmpString = tmpString + ":"
            tmpString = tmpString + tmpDT.Second.ToString
        Catch err As Exception
            WriteLog("Fehler in <getGermanyTime>: " + err.Message)
        End Try

        Return tmpString
    End Function

    ''' <summary>
    ''' Test auf die referenz zu Ticket-ID in Betreff
    ''' </summary>
    ''' <param name="tmpSubject">String des Betreffes der E-Mail</param>
    ''' <returns>Boolean, True = Reply; False = kein Reply</returns>
    Public Function checkEmailAsResponse(tmpSubject As String) As Boolean
        ' A subject counts as a reply when it contains "(#" followed by digits and ")", as in "Re:
        ' Printer (#123)"; "#123" without parentheses does not count.
        checkEmailAsResponse = False

        If DEBUG_MODE Then
            WriteLog("SubjectInFunction := [" + tmpSubject + "]", True)
            WriteLog("ID? := " + Regex.IsMatch(tmpSubject, "\(#\d+\)").ToString, True)
        End If

        If Regex.IsMatch(tmpSubject, "\(#\d+\)") Then
            checkEmailAsResponse = True
        End If
    End Function

    ''' <summary>
    ''' Returns True when no domain filter is configured, and also when the address does not contain
    ''' exactly one "@". Otherwise the domain must equal one list entry exactly, ignoring case and
    ''' surrounding spaces: with "a.tld;b.tld", a sender at "sub.a.tld" is rejected.
    ''' </summary>
    Public Function checkEmailDomain(tmpMailFrom As String) As Boolean
        checkEmailDomain = False

        If String.IsNullOrWhiteSpace(MAILDOMAIN) Then
            If DEBUG_MODE Then WriteLog("INFO <checkEmailDomain> Keine Domäne zum Filtern definiert.", True)
            checkEmailDomain = True
        Else
            If DEBUG_MODE Then WriteLog("INFO <checkEmailDomain> Filtere Mailadresse [" + tmpMailFrom + "] nach Domäne [" + MAILDOMAIN + "].", True)
            Dim fromArray As String() = tmpMailFrom.Split("@"c)
            If fromArray.Length <> 2 Then
                If DEBUG_MODE Then WriteLog("INFO <checkEmailDomain> Keine Domäne in Mailadresse " + tmpMailFrom + " enthalten.", True)
                checkEmailDomain = True
            Else
                Dim tmpDomain As String = fromArray(1).Trim.ToLower
                Dim domAllowed As Boolean = False

                'Domain-Liste aufbereiten...
                Dim tmpMailDomainList As String = MAILDOMAIN
                If tmpMailDomainList.Contains(";") Then
                    Dim domainList As String() = tmpMailDomainList.Split(";"c)
                    For Each tmpDom In domainList
                        If Not String.IsNullOrWhiteSpace(tmpDom) Then
                            If tmpDomain = tmpDom.Trim.ToLower Then
                                If DEBUG_MODE Then WriteLog("INFO <checkEmailDomain> Absender enthält [" + tmpDomain + "] also erlaubt...", True)
                                domAllowed = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    If tmpDomain = tmpMailDomainList.Trim.ToLower Then
                        If DEBUG_MODE Then WriteLog("INFO <checkEmailDomain> Absender enthält [" + tmpDomain + "] also erlaubt...", True)
                        domAllowed = True
                    End If
                End If

                checkEmailDomain = domAllowed
            End If
        End If
    End Function

    ''' <summary>
    ''' Liest aus Betreff TicketID ein
    ''' </summary>
    ''' <param name="tmpSubject">String des Betreffes der E-Mail</param>
    ''' <returns>String der TicketID</returns>
    ''' <remarks>Wird nur benötigt, wenn TicketID im Betreff</remarks>
    Public Function getTicketIDFromSubject(tmpSubject As String) As String
        ' Returns the digits of the first "(#n)" in the subject, so "Re: (#12) (#34)" gives "12",
        ' and "0" when there is none.
        Dim retString As String = "0"
        If Regex.IsMatch(tmpSubject, "\(#(\d+)\)") Then
            retString = Regex.Match(tmpSubject, "\(#(\d+)\)").Groups(1).ToString
        End If
        Return retString
    End Function


    ''' <summary>
    ''' Liest aus Betreff TicketID aus einem Drittsystem ein (Camunda, Jira usw.)
    ''' </summary>
    ''' <param name="tmpSubject">String des Betreffes der E-Mail</param>
    ''' <returns>String der Issue-ID</returns>
    Public Function getThirdPartySystemIDFromSubject(tmpSubject As String) As String
        ' Wraps the configured pattern in a capture group, so group 1 is the whole first match. An
        ' empty pattern matches at position 0 and gives "". An invalid pattern, or
        ' THIRDPARTYSYSTEMREGEX being Nothing, throws into the empty Catch and also gives "".
        Dim retString As String = ""

        Try
            If Regex.IsMatch(tmpSubject, "(" + THIRDPARTYSYSTEMREGEX.ToString + ")") Then
                retString = Regex.Match(tmpSubject, "(" + THIRDPARTYSYSTEMREGEX.ToString + ")").Groups(1).ToString
            End If
        Catch ex As Exception

        End Try

        Return retString
    End Function

    ''' <summary>
    ''' Liest den Text aus und gibt ihn bereinigt zurück
    ''' </summary>
    ''' <param name="tmpValue">Object mit dem Wert</param>
    ''' <returns>bereinigter String</returns>
    ''' <remarks>Gibt, falls String null oder DBNull, Leerstring zurück (Trim)</remarks>
    Public Function CheckNullString(tmpValue As Object) As String
        ' VB's Trim returns "" for Nothing, so both Nothing and DBNull give "".
        If Not IsDBNull(tmpValue) Then
            Return Trim(tmpValue)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Gibt eine Zahl zurück
    ''' </summary>
    ''' <param name="tmpValue">Object mit der Zahl</param>
    ''' <returns>double</returns>
    ''' <remarks>Gibt, falls double null oder DBNull, 0 zurück</remarks>
    Public Function CheckNullNumber(tmpValue As Object) As Double
        ' Uses implicit conversion: Nothing gives 0, and a value that cannot be converted to
        ' Double throws to the caller.
        If Not IsDBNull(tmpValue) Then
            Return tmpValue
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Prüft ob String = nothing ist
    ''' </summary>
    ''' <param name="tmpValue">Object mit dem Wert</param>
    ''' <returns>bereinigter String</returns>
    ''' <remarks>Gibt, falls String null, Leerstring zurück</remarks>
    Public Function checkNothingString(tmpValue As Object) As String
        ' DBNull is not Nothing, so it goes through ToString, which yields "".
        If Not IsNothing(tmpValue) Then
            Return tmpValue.ToString()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Prüft mit String und 2-fach Array, ob der String unter 0 abgelegt ist. ist es so wird true zurückgegeben,
    ''' ansonsten false
    ''' </summary>
    ''' <param name="tmpEmail">String E-Mail, zu suchend</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>false ist neue Adresse, true bedeutet, dass die Adresse schon im Array enthalten ist.</remarks>
    Public Function checkDoubleEntry(tmpEmail As String, tmpName As String, tmpArray As Object, tmpFlag As Boolean) As Boolean
        ' Walks the rows of a two-column array, with column 0 holding the address and column 1 the
        ' name. With tmpFlag set, only the address is compared, lowercased against the stored
        ' value as it is, so stored addresses must already be lowercase. Otherwise both address
        ' and name are compared ignoring case, and rows with an empty column 0 are skipped.
        checkDoubleEntry = False

        For intFrom As Integer = LBound(tmpArray) To UBound(tmpArray)
            If tmpFlag Then
                If LCase(tmpEmail) = tmpArray(intFrom, 0) Then 'compare case insensitiv
                    Return True
                End If
            ElseIf tmpArray(intFrom, 0) <> Nothing AndAlso
                    (tmpEmail.ToLower = tmpArray(intFrom, 0).ToString.ToLower And
                    tmpName.ToLower = tmpArray(intFrom, 1).ToString.ToLower) Then 'compare case insensitiv
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' With the loop check on, a sender equal to either of the mailbox's own addresses (ignoring
    ''' case) is a loop. Any other address is passed to
    ''' sqlClientModule.checkIfAdditionalMailAccountsUsing. With the check off, the result is always
    ''' False.
    ''' </summary>
    Public Function check4MailLoop(tmpEmail As String) As Boolean
        If CHECKFORMAILLOOP Then
            If LCase(tmpEmail) = LCase(POP3_USR_EMAIL) Or
                LCase(tmpEmail) = LCase(POP3_USR_REAL_EMAIL) Then
                'Absender oder Empfaengeradresse ist dieselbe wie die des Post-Empfaengers, also Endlosschleife
                Return True
            Else
                Return sqlClientModule.checkIfAdditionalMailAccountsUsing(tmpEmail, False)
            End If
        Else
            If DEBUG_MODE Then WriteLog("<check4MailLoop> Check for Maillop deaktiviert", True)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns two keys: Separator is the first line containing bodySplitter, trimmed; Body is
    ''' every non-blank line trimmed and joined with CRLF, so blank lines disappear. LF characters
    ''' are removed from each piece, so the result does not depend on whether the split leaves them
    ''' in place.
    ''' </summary>
    Public Function getMailText(tmpBody As String, bodySplitter As String) As Hashtable
        Dim tmpLine As String
        Dim retTextBlock As String = ""
        Dim tmpSep As String = ""
        Dim retHash As New Hashtable
        Try
            Dim tmpLineArray As String() = tmpBody.Split(vbCrLf)
            For Each tmpLine In tmpLineArray
                If tmpLine.Contains(bodySplitter) And tmpSep = "" Then
                    tmpSep = Trim(tmpLine.Replace(vbLf, ""))
                End If
                If Trim(tmpLine).Length > 0 Then
                    retTextBlock = retTextBlock + Trim(tmpLine.Replace(vbLf, "")) + vbCrLf
                End If
            Next
            retHash.Add("Separator", tmpSep)
            retHash.Add("Body", retTextBlock)

        Catch err As Exception
            WriteLog("Fehler in <getMailText>: " + err.Message)
        End Try
        Return retHash
    End Function

    ''' <summary>
    ''' Splits a MIME part at its first blank line into header and body parts. Type is set only when
    ''' the header contains "Content-Type:" and one of text/plain or text/html, with plain checked
    ''' first. Text joins the non-empty trimmed body pieces with CRLF. When no header is recognised,
    ''' all three keys stay "".
    ''' </summary>
    Public Function parseTextBlock(textBlock As String) As Hashtable
        Dim retTextBlock As String = ""
        Dim retHash As New Hashtable
        Dim tmpLineArray As String()
        retHash.Add("Type", "")
        retHash.Add("Text", "")
        retHash.Add("Header", "")
        Dim Separator As New Regex("\r\n\r\n")
        tmpLineArray = Separator.Split(textBlock)
        Try
            If tmpLineArray.Length > 1 Then
                If tmpLineArray(0).Contains("Content-Type:") Then
                    If tmpLineArray(0).Contains("text/plain") Then
                        retHash("Type") = "text/plain"
                    ElseIf tmpLineArray(0).Contains("text/html") Then
                        retHash("Type") = "text/html"
                    End If
                    For i As Integer = 1 To tmpLineArray.Length - 1
                        If Not Trim(tmpLineArray(i)) = "" Then
                            retTextBlock = retTextBlock + Trim(tmpLineArray(i)) + vbCrLf
                        End If
                    Next
                    retHash("Header") = Trim(tmpLineArray(0).Replace(vbLf, ""))
                    retHash("Text") = retTextBlock
                End If
            End If
        Catch err As Exception
            WriteLog("Fehler in <parseTextBlock>: " + err.Message)
        End Try
        Return retHash
    End Function

    ''' <summary>
    ''' Chooses one of four cases, in order: a "=_NextPart_" marker after position 0, an exact
    ''' "multipart/signed" type with a "------------0" marker, a closing html tag, or plain text. In
    ''' the two multipart cases, the first plain or HTML part wins, and the result is "" if none is
    ''' found.
    ''' </summary>
    Public Function getTextFromMultipart(bodyText As String, msgContentType As String) As String
        Dim Separator As String
        Dim tmpLine As String
        Dim tmpLineArray As String()
        Dim tmpBlock As Hashtable
        Dim retString As String = ""

        Try
            If DEBUG_MODE Then
                ' The boundary from the header is only used for this debug line; the splitting
                ' below uses the separator line found in the body.
                Separator = GetBoundary(msgContentType)
                WriteLog("  -> Boundary aus Content-Type: [" + Separator + "]", True)
            End If

            If bodyText.IndexOf("=_NextPart_") > 0 Then
                If DEBUG_MODE Then WriteLog("  -> Ok, MsgBody beinhaltet [=_NextPart_]", True)
                Dim tmpHash As Hashtable = getMailText(bodyText, "=_NextPart_")
                If DEBUG_MODE Then
                    WriteLog("  0 -> Separator:[" + tmpHash("Separator").ToString + "]", True)
                    WriteLog("  0 -> Body:[" + tmpHash("Body").ToString + "]", True)
                End If
                ' The separator line found in the body is compiled as a regular expression without
                ' escaping, and the cleaned body is split on it.
                Dim tmpRegEx As New Regex(tmpHash("Separator"))
                tmpLineArray = tmpRegEx.Split(tmpHash("Body"))
                For Each tmpLine In tmpLineArray
                    If Trim(tmpLine).Length > 2 Then
                        tmpBlock = parseTextBlock(tmpLine)
                        If DEBUG_MODE Then
                            WriteLog("  1 -> Type:[" + tmpBlock("Type").ToString + "]", True)
                            WriteLog("  1 -> Text:[" + tmpBlock("Text").ToString + "]", True)
                        End If
                        If Not tmpBlock("Type") = "" Then
                            If tmpBlock("Type") = "text/plain" Then
                                retString = FormatPlainText(tmpBlock("Text"))
                                Exit For
                            ElseIf tmpBlock("Type") = "text/html" Then
                                retString = StripTags(tmpBlock("Text"))
                                Exit For
                            End If
                        End If
                    End If
                Next
            ElseIf msgContentType = "multipart/signed" And bodyText.Contains("------------0") Then
                If DEBUG_MODE Then WriteLog("  -> Ok, MsgBody beinhaltet [------------0]", True)
                Dim tmpHash As Hashtable = getMailText(bodyText, "------------0")
                If DEBUG_MODE Then
                    WriteLog("  0 -> Separator:[" + tmpHash("Separator").ToString + "]", True)
                    WriteLog("  0 -> Body:[" + tmpHash("Body").ToString + "]", True)
                End If
                ' Each "-" in the separator is escaped as "\-" before it is compiled as a pattern.
                tmpHash("Separator") = tmpHash("Separator").ToString.Replace("-", "\-")
                If DEBUG_MODE Then WriteLog("  0 -> Separator wurde maskiert:[" + tmpHash("Separator").ToString + "]", True)
                Dim tmpRegEx As New Regex(tmpHash("Separator"))
                tmpLineArray = tmpRegEx.Split(tmpHash("Body"))
                If DEBUG_MODE Then WriteLog("  0 -> BodyCount:[" + tmpLineArray.Length.ToString + "]", True)
                For Each tmpLine In tmpLineArray
                    If Not tmpLine = "" Then
                        If Trim(tmpLine).Length > 2 Then
                            tmpBlock = parseTextBlock(tmpLine)
                            If DEBUG_MODE Then
                                WriteLog("  0 -> 2: [" + tmpLine + "]", True)
                                WriteLog("  0 -> 3a: Type:[" + tmpBlock("Type").ToString + "]", True)
                                WriteLog("  0 -> 3b: Text:[" + tmpBlock("Text").ToString + "]", True)
                            End If
                            If Not tmpBlock("Type") = "" Then
                                If tmpBlock("Type") = "text/plain" Then
                                    retString = FormatPlainText(tmpBlock("Text"))
                                    Exit For
                                ElseIf tmpBlock("Type") = "text/html" Then
                                    retString = StripTags(tmpBlock("Text"))
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            ElseIf bodyText.Contains("</html>") Or bodyText.Contains("</HTML>") Then
                If DEBUG_MODE Then WriteLog("  2 -> Text in HTML", True)
                retString = StripTags(bodyText)
            Else
                If DEBUG_MODE Then WriteLog("  2 -> Text in PlainText", True)
                retString = FormatPlainText(bodyText)
            End If
        Catch err As Exception
            WriteLog("Fehler in <getTextFromMultipart>: " + err.Message)
        End Try

        Return retString
    End Function

    ''' <summary>
    ''' Skips "boundary=" (9 characters) plus one more, assumed to be an opening quote:
    ''' 'boundary="abc"' gives 'abc"' with the closing quote kept, while an unquoted boundary=abc
    ''' gives "bc". "boundary=" at position 0 returns "".
    ''' </summary>
    Private Function GetBoundary(tmpContentType As String) As String
        GetBoundary = ""
        If tmpContentType.IndexOf("boundary=") > 0 Then
            GetBoundary = tmpContentType.Substring(tmpContentType.IndexOf("boundary=") + 10)
        End If
    End Function

    ''' <summary>
    ''' Handles an encoded word of the form "=?charset?Q|B?text?=". Splitting on "?" gives "=",
    ''' charset, the mode, the text and "=", so at least five parts are needed. Only the first
    ''' encoded word is decoded, and text around it is dropped. Lowercase modes, an unknown charset,
    ''' or any other shape return the input unchanged.
    ''' </summary>
    Public Function AutoEncoding(s As String) As String
        Dim ss() As String = Split(s, "?")

        If ss.Length >= 5 Then
            Try
                Select Case ss(2)
                    Case "Q"
                        If DEBUG_MODE Then WriteLog("AutoEncoding [QuotedPrintable]: " + s, True)
                        AutoEncoding = EncodingQPString(ss(3), System.Text.Encoding.GetEncoding(ss(1)))
                        Exit Function
                    Case "B"
                        If DEBUG_MODE Then WriteLog("AutoEncoding [Base64String]: " + s, True)
                        AutoEncoding = EncodingBase64String(ss(3), System.Text.Encoding.GetEncoding(ss(1)))
                        Exit Function
                End Select
            Catch err As Exception
                WriteLog("Fehler in <AutoEncoding>: " + err.Message)
            End Try
        End If

        AutoEncoding = s
    End Function

    ''' <summary>
    ''' Underscores mean spaces in this encoding. QPDecode turns each "=XX" into a character whose
    ''' code equals the byte; code page 28591 maps characters 0–255 back to the same bytes, and
    ''' those bytes are decoded with the named charset. "=C3=A4" in utf-8 thus becomes one
    ''' character.
    ''' </summary>
    Public Function EncodingQPString(s As String, enc As System.Text.Encoding) As String
        Dim x() As Byte
        x = enc.GetBytes(s.Replace("_", " "))
        EncodingQPString = enc.GetString(System.Text.Encoding.GetEncoding(28591).GetBytes(QPDecode(enc.GetChars(x))))
    End Function

    Public Function EncodingBase64String(s As String, enc As System.Text.Encoding) As String
        ' Invalid Base64 makes FromBase64String throw; AutoEncoding catches it and returns the
        ' original text.
        Dim respBytes() As Byte = Convert.FromBase64String(s)
        EncodingBase64String = enc.GetString(respBytes)
    End Function

    ''' <summary>
    ''' Replaces "=XX" hex escapes with the character of that code and copies everything else. The
    ''' pair is accepted only when it equals VB's Hex() output, which is uppercase with no leading
    ''' zero, so "=3D" decodes, while "=c3" is kept literally. When the first digit is "0", only the
    ''' second digit is used.
    ''' </summary>
    Public Function QPDecode(Chars() As Char) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        For i = 0 To Chars.Length - 1
            ' An "=" in the last two positions reads past the array and throws; AutoEncoding's
            ' Catch then returns the undecoded input.
            If Chars(i) = "=" Then ' XX? XX kann nur Hex sein
                Dim sXX As String
                If Chars(i + 1) = "0" Then
                    sXX = Chars(i + 2) ' Hexzahl mit einer Stelle
                Else
                    sXX = Chars(i + 1) & Chars(i + 2)
                End If
                Dim hexValue As Integer = Val("&H" & sXX)
                If sXX = Hex(hexValue) Then ' echter Hex-Wert 
                    sb.Append(ChrW(hexValue))
                    i = i + 2
                Else
                    sb.Append(Chars(i))
                End If
            Else
                sb.Append(Chars(i))
            End If
        Next
        QPDecode = sb.ToString
    End Function

    'Was ist die PHP-Version? Wenn > 3.x dann anderer import über JS
    Public Function checkVersion() As Boolean
        ' Sets NEWFRAMEWORK when modules\ticket\ticket.php exists under HM_CONFIG_DIR. It never
        ' sets the flag back to False, so it keeps True across later reloads within the same
        ' process.
        Try
            Dim strCheckFile As String = IO.Path.Combine(HM_CONFIG_DIR, "modules\ticket\ticket.php")
            If File.Exists(strCheckFile) Then
                NEWFRAMEWORK = True
            End If
        Catch err As Exception
        End Try
    End Function

    ''' <summary>
    ''' Hashes the ASCII bytes of the text, so every non-ASCII character becomes "?" before hashing,
    ''' and inputs differing only in such characters hash alike. The result is 32 lowercase hex
    ''' digits.
    ''' </summary>
    Public Function MD5StringHash(strString As String) As String
        Dim md5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim barrInput() As Byte
        Dim barrHash() As Byte
        Dim strHash As String = ""
        Dim strTemp As String = ""
        Dim i As Integer

        'Zeichenketten-Eingabe in ein Byte-Array konvertieren
        barrInput = System.Text.Encoding.ASCII.GetBytes(strString)

        ' Hashwert für das Byte-Eingabearray berechnen
        barrHash = md5Provider.ComputeHash(barrInput)
        ' Hexadezimaldarstellung der Hash-Bytes in HEX in einen String konvertieren
        For i = 0 To barrHash.Length - 1
            strTemp = Hex(barrHash(i))
            ' Hex() drops leading zeros, so byte 10 gives "A" and is padded to "0A" to keep two
            ' digits per byte.
            If Len(strTemp) = 1 Then     ' um führende Nullen ergänzen
                strTemp = "0" & strTemp
            End If
            strHash = strHash & strTemp
        Next
        Return strHash.ToLower
    End Function

    ''' <summary>
    ''' Builds a fingerprint for mails without a usable Message-ID: sender, date in ISO round-trip
    ''' format, subject and body are joined with LF and hashed. The body is the text part when the
    ''' library reports non-blank text, and the HTML part otherwise. The same mail fetched twice
    ''' gives the same value.
    ''' </summary>
    Public Function GetMessageIDReplacement(msg As Limilabs.Mail.IMail) As String
        Dim tmpString As String

        If Not msg.GetBodyAsText().Trim = "" Then
            tmpString = msg.Text
        Else
            tmpString = msg.Html
        End If

        Dim tmpFrom As String = ""
        If msg.From.Count > 0 Then
            tmpFrom = msg.From(0).Address
        End If

        Dim tmpDate As String = ""
        If msg.Date.HasValue Then
            tmpDate = msg.Date.Value.ToString("o")
        End If

        Return MD5StringHash(tmpFrom & vbLf & tmpDate & vbLf & msg.Subject & vbLf & tmpString)
    End Function

    Public Function htmlEntitiesForOracle(sString As String) As String
        ' Only for the oci8 database type: German umlauts and ß are stored as HTML entities, and
        ' all other text is returned unchanged.
        If DB_TYPE = "oci8" Then
            sString = sString.Replace("ä", "&auml;")
            sString = sString.Replace("Ä", "&Auml;")
            sString = sString.Replace("ö", "&ouml;")
            sString = sString.Replace("Ö", "&Ouml;")
            sString = sString.Replace("ü", "&uuml;")
            sString = sString.Replace("Ü", "&Uuml;")
            sString = sString.Replace("ß", "&szlig;")
        End If

        Return sString
    End Function

    Public Function getMailadressFromString(AdressString As String) As String
        Dim retString As String = AdressString

        ' Returns the first substring that looks like an address whose last part has 2 to 4
        ' letters and ends at a word boundary. Without a match, the whole input comes back and a
        ' warning naming the SMTPFROM setting is logged.
        If Regex.IsMatch(AdressString, "(\b[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,4}\b)") Then
            retString = Regex.Match(AdressString, "(\b[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,4}\b)").Groups(1).ToString
        Else
            WriteLog("<getMailadressFromString>: Achtung! Keine Mailadresse im Config-Wert [SMTPFROM] [" & AdressString & "] gefunden.")
        End If

        Return retString
    End Function

    ''' <summary>
    ''' Decodes Base64 bytes as Windows-1252 text. On failure it returns "Fehler: " plus the message
    ''' instead of throwing, so callers get error text in place of content.
    ''' </summary>
    Public Function Base64ToAnsi(base64String As String) As String
        Try
            Dim bytes As Byte() = Convert.FromBase64String(base64String)
            Dim windows1252Encoding As Encoding = Encoding.GetEncoding("Windows-1252")
            Return windows1252Encoding.GetString(bytes)
        Catch ex As Exception
            Return $"Fehler: {ex.Message}"
        End Try
    End Function

End Module
