Partial Module EscalationModule

    ''' <summary>
    ''' Gives the extra recipients of escalation level 4 or 5 as "addr;addr:groupId": the pair of the
    ''' ticket's priority (1 Low, 2 Medium, 3 High, 4 Urgent), or the general pair for any other
    ''' priority.
    ''' </summary>
    Public Function getExtraEmail(ByVal ticketPrioID As Integer, ByVal escalationLevel As String) As String
        If escalationLevel = "5" Then
            Select Case ticketPrioID
                Case 1 : Return esc_ExtraNotif_LowEmail_Level5 & ":" & esc_ExtraNotif_LowGroup_Level5
                Case 2 : Return esc_ExtraNotif_MediumEmail_Level5 & ":" & esc_ExtraNotif_MediumGroup_Level5
                Case 3 : Return esc_ExtraNotif_HighEmail_Level5 & ":" & esc_ExtraNotif_HighGroup_Level5
                Case 4 : Return esc_ExtraNotif_UrgentEmail_Level5 & ":" & esc_ExtraNotif_UrgentGroup_Level5
                Case Else : Return esc_ExtraNotif_Email_Level5 & ":" & esc_ExtraNotif_Group_Level5
            End Select
        End If
        Select Case ticketPrioID
            Case 1 : Return esc_ExtraNotif_LowEmail_Level4 & ":" & esc_ExtraNotif_LowGroup_Level4
            Case 2 : Return esc_ExtraNotif_MediumEmail_Level4 & ":" & esc_ExtraNotif_MediumGroup_Level4
            Case 3 : Return esc_ExtraNotif_HighEmail_Level4 & ":" & esc_ExtraNotif_HighGroup_Level4
            Case 4 : Return esc_ExtraNotif_UrgentEmail_Level4 & ":" & esc_ExtraNotif_UrgentGroup_Level4
            Case Else : Return esc_ExtraNotif_Email_Level4 & ":" & esc_ExtraNotif_Group_Level4
        End Select
    End Function

    ''' <summary>
    ''' Mails the escalation of the ticket whose ID the workflow activity escalation hands on.
    ''' </summary>
    Public Sub sendEmailForActivity(ByVal activityTicketID As Double, ByVal ticketPrioID As Integer)
        sendEmailForTicket(activityTicketID, ticketPrioID)
    End Sub

End Module
