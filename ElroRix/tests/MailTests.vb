Imports System.IO
Imports Limilabs.Mail
Imports Xunit

''' <summary>The Mail.dll replacement as MainModule reads a mail.</summary>
<Collection("service")>
Public Class MailTests

    <Fact>
    Public Sub EmlBecomesTheValuesTheServiceReads()
        ' Writes the configuration first so that readConfig loads the settings the helpers depend
        ' on.
        Configure()
        ElroRix.helpFunctions.readConfig()
        Dim mail As IMail = New MailBuilder().CreateFromEml(File.ReadAllBytes(Path.Combine(BaseDir, "data", "drucker.eml")))
        Assert.Equal("Drucker im Büro", mail.Subject)
        Assert.Equal("drucker-1@elrorix.test", mail.MessageID)
        Assert.Equal("Anna Berger", mail.From(0).Name)
        Assert.Equal({"support@elrorix.test", "bernd.schulz@elrorix.test"}, mail.To.SelectMany(Function(a) a.GetMailboxes()).Select(Function(m) m.Address))
        Assert.Contains("<b>B&uuml;ro</b>", mail.Html)
        ' The mail's generic priority, passed as a string, must map to priority id 3.
        Assert.Equal(3, ElroRix.helpFunctions.GetPrioID(mail.GetGenericPriority().ToString()))

        Dim ticket As New ElroRix.newTicketClass
        ' Invoke finds the method by reflection whatever its access; passing the type rather than
        ' an instance calls it as a shared member.
        Dim text As String = CStr(Invoke(GetType(ElroRix.MainModule), "GetMailTextForTicket", New Object() {mail, ticket}))
        Assert.Equal("Der Drucker im Büro druckt nicht.<br />Bitte prüfen.<br />", text)

        Dim attachment = mail.Attachments.Single()
        Assert.Equal("fehler.pdf", attachment.FileName)
        Assert.Equal("application/pdf", attachment.ContentType.ToString())
        Invoke(GetType(ElroRix.MainModule), "SaveMailAttachments", New Object() {mail, ticket})
        ' The attachment lands under its original file name in the Attachments folder next to the
        ' test assembly, byte for byte.
        Assert.Equal(attachment.Data, File.ReadAllBytes(Path.Combine(BaseDir, "Attachments", "fehler.pdf")))
    End Sub

    <Fact>
    Public Sub MailTextAndEncodedSubjectKeepTheirContent()
        Dim builder As New MailBuilder()
        builder.Html = "Zeile 1<br>Zeile 2"
        ' A br tag becomes a CRLF line break in the plain text.
        Assert.Equal("Zeile 1" & vbCrLf & "Zeile 2", ElroRix.helpFunctions.FormatPlainText_new(builder.Create()))
        ' Style elements are removed together with their contents, not only their tags.
        Assert.Equal("Hallo Welt", ElroRix.helpFunctions.StripTags("<style type=""text/css"">p {}</style>Hallo<style type=""text/css"">a {}</style> Welt"))
        Assert.Equal("Grüße aus Köln", ElroRix.helpFunctions.AutoEncoding("=?UTF-8?Q?Gr=C3=BC=C3=9Fe_aus_K=C3=B6ln?="))
    End Sub

End Class
