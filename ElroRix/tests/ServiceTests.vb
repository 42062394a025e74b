Imports System.IO
Imports Xunit

''' <summary>The service's start, stop and timer round against the database.</summary>
<Collection("service")>
Public Class ServiceTests

    <Fact>
    Public Sub StartLogsAndRecordsStartAndStop()
        Configure()
        ' Log length before the start. Substring(mark) keeps only what was written after this
        ' point, so lines from earlier runs cannot satisfy the asserts.
        Dim mark As Integer = LogText().Length
        ' Rows with ServiceActive 1 and 0 are counted before the run. The asserts expect each
        ' count to grow by exactly one, whatever earlier runs left.
        Dim started As Long = CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 1"))
        Dim stopped As Long = CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 0"))
        Dim service = StartService()
        Dim log As String = LogText().Substring(mark)
        Assert.Contains("ElroRix [v6.54] wird gestartet ...", log)
        Assert.Contains(" -> DB_NAME:" & vbTab & vbTab & vbTab & "[" & Setting("DBNAME") & "]", log)
        Assert.Contains("Lizenz-Status:" & vbTab & "[NoLicense]", log)
        Assert.Contains("Fälligkeitstest bestanden", log)
        Assert.Equal(started + 1, CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 1")))
        StopService(service)
        Assert.Contains("ElroRix wurde beendet.", LogText().Substring(mark))
        Assert.Equal(stopped + 1, CLng(Sql("SELECT COUNT(*) FROM hm_ServicesData WHERE ServiceActive = 0")))
    End Sub

    <Fact>
    Public Sub RoundDeletesTicketListCacheOlderThanADay()
        Configure()
        ' Seconds since the Unix epoch in UTC, the unit the Timestamp values below use.
        Dim unixNow As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
        Sql("DELETE FROM hm_TicketListCache")
        ' One row is 90000 s (25 h) old and one is 3600 s old. Against a day of 86400 s only the
        ' first is past the limit, so only the newer row may remain.
        Sql("INSERT INTO hm_TicketListCache (Timestamp) VALUES (@p0), (@p1)", unixNow - 90000, unixNow - 3600)
        Dim service = StartService()
        RunRound(service)
        Assert.Equal(unixNow - 3600, CLng(Sql("SELECT Timestamp FROM hm_TicketListCache")))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM hm_TicketListCache")))
    End Sub

    <Fact>
    Public Sub GuardLineInConfigurationPhpIsSkipped()
        Configure()
        Dim php As String = Path.Combine(ConfigDir, "configuration.php")
        ' Puts the guard line right after the opening tag. The test passes only if the config
        ' reader logs no error for it.
        File.WriteAllText(php, File.ReadAllText(php).Replace("<?php" & vbLf, "<?php" & vbLf & "defined('_HMEXEC') or die('Restricted access');" & vbLf))
        Dim mark As Integer = LogText().Length
        StartService()
        Assert.DoesNotContain("Fehler in <readConfig>", LogText().Substring(mark))
    End Sub

    <Fact>
    Public Sub WrongDatabasePasswordIsLoggedAndTheRoundGoesOn()
        Configure("DBPASS", "wrong")
        Dim mark As Integer = LogText().Length
        Dim service = StartService()
        RunRound(service)
        ' The wrong DBPASS must be logged as a connection error, and the due check in the same run
        ' must still pass.
        Dim log As String = LogText().Substring(mark)
        Assert.Contains("Fehler in <CreateSQLConnection>", log)
        Assert.Contains("Fälligkeitstest bestanden", log)
    End Sub

    <Fact>
    Public Sub NoTimerRoundRunsWhileTheStartRoundRunsAndTheTimerRunsAfterIt()
        Configure()
        Dim service As New ElroRix.Service1()
        ' Disabled before OnStart so the test can see that OnStart itself turns the timer on. The
        ' 20 ms interval makes a tick during the start round likely if one could happen.
        service.mainTimer.Enabled = False
        service.mainTimer.Interval = 20
        Dim starting As Boolean = True, overlapped As Boolean = False
        AddHandler service.mainTimer.Elapsed, Sub(s, e) If starting Then overlapped = True
        Invoke(service, "OnStart", New Object() {New String() {}})
        starting = False
        Dim enabled As Boolean = service.mainTimer.Enabled
        ' Turned off as soon as its state is read, so it does not keep firing during later tests.
        service.mainTimer.Enabled = False
        Assert.False(overlapped)
        Assert.True(enabled)
    End Sub

End Class
