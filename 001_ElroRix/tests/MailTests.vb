Imports System.IO
Imports Limilabs.Mail
Imports Xunit

''' <summary>The Mail.dll replacement as MainModule reads a mail.</summary>
<Collection("service")>
Public Class MailTests

    <Fact>
    Public Sub EmlBecomesTheValuesTheServiceReads()
        Configure()
        ElroRix.helpFunctions.readConfig()
        Dim mail As IMail = New MailBuilder().CreateFromEml(File.ReadAllBytes(Path.Combine(BaseDir, "data", "drucker.eml")))
        Assert.Equal("Drucker im Büro", mail.Subject)
        Assert.Equal("drucker-1@elrorix.test", mail.MessageID)
        Assert.Equal("Anna Berger", mail.From(0).Name)
        Assert.Equal({"support@elrorix.test", "bernd.schulz@elrorix.test"}, mail.To.SelectMany(Function(a) a.GetMailboxes()).Select(Function(m) m.Address))
        Assert.Contains("<b>B&uuml;ro</b>", mail.Html)
        Assert.Equal(3, ElroRix.helpFunctions.GetPrioID(mail.GetGenericPriority().ToString()))

        Dim ticket As New ElroRix.newTicketClass
        Dim text As String = CStr(Invoke(GetType(ElroRix.MainModule), "GetMailTextForTicket", New Object() {mail, ticket}))
        Assert.Equal("Der Drucker im Büro druckt nicht.<br />Bitte prüfen.<br />", text)

        Dim attachment = mail.Attachments.Single()
        Assert.Equal("fehler.pdf", attachment.FileName)
        Assert.Equal("application/pdf", attachment.ContentType.ToString())
        Invoke(GetType(ElroRix.MainModule), "SaveMailAttachments", New Object() {mail, ticket})
        Assert.Equal(attachment.Data, File.ReadAllBytes(Path.Combine(BaseDir, "Attachments", "fehler.pdf")))
    End Sub

End Class
