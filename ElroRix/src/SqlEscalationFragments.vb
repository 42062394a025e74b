Option Explicit On

Public Module SqlEscalationFragments

    ' for executions which may use defered, or draft or Onhold tickets
    Public ReadOnly CommonWhereClauseTicketstatus As String =
       " hm_Ticket.Draft IS NULL AND (OnHold <= getdate() OR OnHold IS NULL) " +
       "AND (hm_Ticket.ServiceID IS NULL OR hm_Ticket.ServiceID = 0) " +
       "AND TicketStatusID NOT IN (3, 7, 9, 11, 14, 15, 16, 19, 22, 23)  " +
       "AND hm_Ticket.TicketDescr NOT LIKE 'Workflow (%' "
End Module
