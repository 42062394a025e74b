Imports System.IO
Imports System.Reflection
Imports Limilabs.Mail
Imports MySqlConnector

''' <summary>
''' Runs the service as its host does: elrorix.ini next to the test assembly points at a config
''' folder whose configuration.php is the shipped one, with a test's own settings put first (the
''' service keeps the first value of a key).
''' </summary>
Public Module ServiceEnv

    Public ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly ConfigDir As String = Path.Combine(BaseDir, "config")
    Private ReadOnly Shipped As String = File.ReadAllText(Path.Combine(BaseDir, "shipped", "configuration.php"))

    Public Sub Configure(ParamArray settings() As String)
        Dim lines As New List(Of String)
        For i As Integer = 0 To settings.Length - 1 Step 2
            lines.Add("define('" & settings(i) & "', '" & settings(i + 1) & "');")
        Next
        Directory.CreateDirectory(Path.Combine(ConfigDir, "upload"))
        File.WriteAllText(Path.Combine(ConfigDir, "configuration.php"), "<?php" & vbLf & String.Join(vbLf, lines) & vbLf & Shipped.Substring(6))
        File.WriteAllText(Path.Combine(BaseDir, "elrorix.ini"), "TicketingPath=" & ConfigDir & vbLf & "Mail2TicketAdmin=admin@elrorix.test" & vbLf)
        Directory.CreateDirectory(Path.Combine(BaseDir, "Attachments"))
    End Sub

    Public Function StartService() As ElroRix.Service1
        Dim service As New ElroRix.Service1()
        Invoke(service, "OnStart", New Object() {New String() {}})
        service.mainTimer.Enabled = False
        Return service
    End Function

    Public Sub RunRound(ByVal service As ElroRix.Service1)
        Invoke(service, "mainTimer_Elapsed", New Object() {Nothing, Nothing})
    End Sub

    Public Sub StopService(ByVal service As ElroRix.Service1)
        Invoke(service, "OnStop", New Object() {})
    End Sub

    Public Function Invoke(ByVal target As Object, ByVal name As String, ByVal args() As Object) As Object
        Dim type As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Dim method As MethodInfo = type.GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Return method.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    Public Function LogText() As String
        Dim logFile As String = Path.Combine(BaseDir, "Logs", Now.Day & "." & Now.Month & "." & Now.Year & ".log")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    ''' <summary>A value of the shipped configuration.php.</summary>
    Public Function Setting(ByVal key As String) As String
        Return Text.RegularExpressions.Regex.Match(Shipped, "define\('" & key & "', '([^']*)'\)").Groups(1).Value
    End Function

    ''' <summary>The mails the SMTP server stored from since on for the address (the server is shared: pick by recipient).</summary>
    Public Function MailsTo(ByVal address As String, ByVal since As DateTime) As List(Of IMail)
        Return Directory.GetFiles("/var/tmp/elrorix/smtp/Maildir/new").Where(Function(f) File.GetLastWriteTime(f) >= since.AddSeconds(-1)) _
            .Select(Function(f) New MailBuilder().CreateFromEml(File.ReadAllBytes(f))) _
            .Where(Function(m) m.To.SelectMany(Function(a) a.GetMailboxes()).Any(Function(b) b.Address = address)).ToList()
    End Function

    ''' <summary>Runs SQL against the service's database and gives the first column of the first row.</summary>
    Public Function Sql(ByVal text As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection("Server=127.0.0.1;Port=" & Setting("DBPORT") & ";Database=" & Setting("DBNAME") & ";User ID=" & Setting("DBUSER") & ";Password=" & Setting("DBPASS") & ";Treat Tiny As Boolean=false")
            conn.Open()
            Using cmd As New MySqlCommand(text, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
