''' <summary>
''' Plain data record for one user. It holds an ID, name, mail address, language, a mail flag,
''' per-event push-message flags and a recipient type that defaults to "Supporter".
''' </summary>
Public Class User
    Public UserID As Integer
    Public Name As String
    Public Email As String
    Public sendmail As Boolean
    Public language_type As String
    Public PushMessageCreate As Boolean
    Public PushMessageEdit As Boolean
    Public PushMessageAssign As Boolean
    Public PushMessageClose As Boolean
    Public PushMessageEscalation As Boolean
    Public SentToType As String = "Supporter"
End Class
