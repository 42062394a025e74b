''' <summary>
''' Holds the settings of one mailbox as plain public fields with no logic of its own. Service1
''' reads each entry of MainModule.MAILACCOUNTS and copies these fields into module-level globals
''' before it checks that mailbox. Only MaildomainKeepInbox and DataLoaded get an explicit default
''' (False). The other fields keep their type defaults, Nothing for strings and 0 for integers,
''' until something fills them.
''' </summary>
Public Class MailAccount
    ' Diese Klasse dient lediglich dazu, einige wenige 
    ' Informationen zu Mailkonten für M2T schneller vorzuhalten
    Public MailServer As String
    Public MailUser, MailPassword As String
    Public SupporterID, ContactID, CategoryID As Integer
    Public GroupID As String
    Public MailDomain As String
    Public MaildomainKeepInbox As Boolean = False
    Public LeaveMessages As String
    Public SecureConnection As String
    Public ResponseToSender As String
    Public CatForSender As Boolean
    Public checkAutoReplys As Boolean
    Public UseIFrame As Integer
    Public TicketEditOnly As Integer
    Public subjectfilter As Boolean
    Public replyaddress As String
    Public replyname As String
    Public replymailtemplateid As Integer
    Public TicketTypeID As Integer
    Public MandantenID As Integer
    Public ReplyTpl4TicketEditOnly As Integer
    Public DataLoaded As Boolean = False
    Public MSOAuthUsername, MSOAuthPassword As String
    Public AzureClientID, AzureSecret, AzureMandantID, MSAccessToken, MSRefreshToken, MSIDToken As String
    Public ClientID, TenantID As String

End Class
