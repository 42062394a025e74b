Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The admin's error mails (Mail2TicketAdmin in elrorix.ini) from the service's rounds.</summary>
<Collection("service")>
Public Class AdminMailTests

    ''' <summary>
    ''' Points the upload folder and the database at things that cannot exist. The admin then gets
    ''' one mail per round for the folder and one mail per 30 failed connections.
    ''' </summary>
    <Fact>
    Public Sub UnwritableUploadFolderAndUnreachableDatabaseMailTheAdmin()
        ' A fresh GUID directory under ConfigDir, so the upload path never exists and cannot be
        ' written.
        Dim upload As String = Path.Combine(ConfigDir, "fehlt-" & Guid.NewGuid().ToString("N"), "upload")
        ' The first 16 hex characters of a GUID give a database name no server has, so every
        ' connection attempt fails.
        Dim database As String = "fehlt_" & Guid.NewGuid().ToString("N").Substring(0, 16)
        Configure("_HM_UPLOAD", upload, "DBNAME", database)
        Dim since As DateTime = Now
        ' Only log text written after this length is searched for connection failures.
        Dim mark As Integer = LogText().Length
        Dim counted As Integer = ElroRix.MainModule.DB_ERRORCOUNTER ' failed connections since the last admin mail

        ' The start and the two rounds after it are three passes; the upload check below expects
        ' exactly one mail from each.
        Dim service = StartService()
        RunRound(service)
        RunRound(service)

        ' Counts only the failures in the new log text that name this run's database.
        Dim failures As Integer = Regex.Matches(LogText().Substring(mark), "Fehler in <CreateSQLConnection>: .*'" & database & "'").Count
        Assert.True(counted + failures >= 30, failures & " failed connections")
        Dim mails = MailsTo("admin@elrorix.test", since).Where(Function(m) m.Subject = "Fehler im Brivafen-Dienst").ToList()
        Assert.Equal(3, mails.Where(Function(m) m.Html = "Das Uploadverzeichnis [" & upload & " ] ist nicht nicht beschreibbar.").Count)
        ' One admin mail per full 30 failures, counting those before the last mail. For example,
        ' 25 already counted plus 12 new is 37, and 37 \ 30 gives 1 mail.
        Assert.Equal((counted + failures) \ 30, mails.Where(Function(m) m.Html.StartsWith("Fehler in <CreateSQLConnection>: ") AndAlso m.Html.Contains("'" & database & "'")).Count)
    End Sub

End Class
