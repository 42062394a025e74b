Imports System.IO
Imports Xunit

''' <summary>The web application's REST triggers of a round, as the stand-in at HTTPURL records them.</summary>
<Collection("service")>
Public Class WebAppTests

    <Fact>
    Public Sub RoundSendsEveryTriggerWithTheSystemAccountsRuidAndNoneWithoutIt()
        ' A path of this test's own under the stand-in's prefix tells its requests from other test runs'.
        Dim tag As String = "/webapptests-" & Guid.NewGuid().ToString("N") & "/"
        Dim ruid As String = Guid.NewGuid().ToString("N")
        Configure("HTTPURL", "http://127.0.0.1:8080" & tag, "AUTOAZUREIMPORT", "1")
        Dim record As String = "/var/tmp/elrorix/webapp.log"
        Dim sent = Function() If(File.Exists(record), File.ReadAllLines(record), {}).Where(Function(l) l.StartsWith("POST " & tag)).ToArray()
        Sql("DELETE FROM hm_Users WHERE username = 'hm_SystemAccount'")
        Dim service = StartService()
        Assert.Empty(sent())

        Sql("INSERT INTO hm_Users (name, username, RandomUserID2) VALUES ('System', 'hm_SystemAccount', @p0)", ruid)
        Try
            RunRound(service)
        Finally
            Sql("DELETE FROM hm_Users WHERE username = 'hm_SystemAccount'")
        End Try
        Dim expected = {"deleteOlderTickets", "wokeupOnHolds", "sendReminder4Activities",
            "module=ticketlist&event=deleteTicketService", "module=ticketlist&event=closeTicketService",
            "module=workflow&event=StartScheduledWorkflows", "module=ticket&event=checkCalls",
            "module=ticket&event=checkTicketReminder", "module=azure&event=auto_import"}
        Assert.Equal(expected.Select(Function(t) "POST " & tag & "index.php?" & t & "&ruid=" & ruid & vbTab & "ruid=" & ruid), sent())
    End Sub

End Class
