' Loads escalation settings from configuration keys into public module fields, then runs the
' escalation passes that those settings enable. startEscalation always calls
' readConfigForEscalation first, because every later routine reads the fields it fills, such as
' esc_DaysArray, esc_StartTimeArray and the flags. The SLA pass in ServiceTicketEscalation runs on
' every call unless DB_TYPE is "oci8". The category, simple, priority and desire-date passes run
' only when checkTimePunkt finds the current moment inside today's support window.
' ServiceTicketEscalation selects tickets whose next SLA escalation time has passed, raises their
' level, writes history and sends mail for each one.
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Partial Module EscalationModule
    ''' <summary>
    ''' Shared scratch text that checkTimePunkt and ServiceTicketEscalation fill with a timestamped
    ''' message just before passing it to WriteLog.
    ''' </summary>
    Public lo As String

    'Public Variables 
    Public esc_Days As String
    Public esc_StartTime As String
    Public esc_StopTime As String
    Public esc_MailingFlag As Boolean
    Public esc_ActivityMailing As Boolean
    Public esc_MasterMailAddr As String
    Public esc_Mail2MasterFlag As Boolean
    Public esc_Mail2TicketBasketFlag As Boolean
    Public esc_SimpleFlag As Boolean
    ''' <summary>
    ''' Starts at 5 but is overwritten from ESCALATIONLEVELS on every config read; startEscalation
    ''' skips every pass when it is 0 or less.
    ''' </summary>
    Public esc_Levels As Integer = 5
    Public esc_PrioFlag As Boolean
    Public esc_PrioLow_StepsArray As Array
    Public esc_PrioMedium_StepsArray As Array
    Public esc_PrioHigh_StepsArray As Array
    Public esc_PrioUrgent_StepsArray As Array
    'Desiredate-Escalation:
    Public esc_DesiredateFlag As Boolean
    Public esc_DesiredateDiff As Integer
    Public esc_DesiredateInterval As Integer
    ''' <summary>
    ''' Comma-split day flags indexed Monday = 0 through Sunday = 6, the order checkTimePunkt
    ''' computes; each element goes through CBool, so entries such as "1"/"0" or "True"/"False" are
    ''' expected.
    ''' </summary>
    Public esc_DaysArray As Array
    Public esc_StepsArray As Array
    Public esc_PHPFlag As Boolean

    'Variablen für PHP Escalation
    Public esc_ExtraNotifFlag As Boolean
    Public EXTRA_NOTIF_SUPPORTER_ACTIVE As Boolean = False
    Public EXTRA_NOTIF_EMAIL_ACTIVE As Boolean

    Public esc_ExtraNotif_Email_Level4 As String
    Public esc_ExtraNotif_Group_Level4 As Integer
    Public esc_ExtraNotif_LowEmail_Level4 As String
    Public esc_ExtraNotif_LowGroup_Level4 As Integer
    Public esc_ExtraNotif_MediumEmail_Level4 As String
    Public esc_ExtraNotif_MediumGroup_Level4 As Integer
    Public esc_ExtraNotif_HighEmail_Level4 As String
    Public esc_ExtraNotif_HighGroup_Level4 As Integer
    Public esc_ExtraNotif_UrgentEmail_Level4 As String
    Public esc_ExtraNotif_UrgentGroup_Level4 As Integer
    'Level 5
    Public esc_ExtraNotif_Email_Level5 As String
    Public esc_ExtraNotif_Group_Level5 As Integer
    Public esc_ExtraNotif_LowEmail_Level5 As String
    Public esc_ExtraNotif_LowGroup_Level5 As Integer
    Public esc_ExtraNotif_MediumEmail_Level5 As String
    Public esc_ExtraNotif_MediumGroup_Level5 As Integer
    Public esc_ExtraNotif_HighEmail_Level5 As String
    Public esc_ExtraNotif_HighGroup_Level5 As Integer
    Public esc_ExtraNotif_UrgentEmail_Level5 As String
    Public esc_ExtraNotif_UrgentGroup_Level5 As Integer

    Public esc_StartTime2 As String
    Public esc_StopTime2 As String
    ''' <summary>
    ''' One start time per weekday in the same Monday-first order as esc_DaysArray; checkTimePunkt
    ''' indexes it by the same day number, so it needs seven entries.
    ''' </summary>
    Public esc_StartTimeArray As Array
    Public esc_StopTimeArray As Array

    Public esc_CategoryFlag As Boolean = False
    Public esc_RequiredActionNoEscalation As Boolean

#Region " RegistryKey "

    ''' <summary>
    ''' Each field is assigned in turn, and string values from GetValue2Key are converted implicitly
    ''' into Integer and Boolean fields. The first value that cannot be converted throws, and the
    ''' function returns False; fields assigned before that point keep their new values, and the
    ''' rest keep whatever they held before.
    ''' </summary>
    Public Function readConfigForEscalation() As Boolean
        Try
            esc_Days = GetValue2Key("ESCALATION_DAYS")
            esc_StartTime = GetValue2Key("ESCALATION_START")
            esc_StopTime = GetValue2Key("ESCALATION_STOP")
            esc_MailingFlag = GetValue2Key("ESCALATIONMAILING")
            esc_ActivityMailing = GetValue2Boolean("ESCALATIONACTIVITYMAILING")
            esc_MasterMailAddr = GetValue2Key("ESCALATIONMAIL")
            esc_Mail2MasterFlag = GetValue2Boolean("ESCALATIONMASTER")
            esc_Mail2TicketBasketFlag = GetValue2Boolean("ESCALATIONNOTIFYTICKETBASKET")
            esc_SimpleFlag = GetValue2Boolean("SIMPLE_ESCALATION")
            ' A non-numeric ESCALATIONLEVELS value throws here, so the whole read reports failure.
            esc_Levels = GetValue2Key("ESCALATIONLEVELS")
            esc_PrioFlag = GetValue2Boolean("PRIORITY_ESCALATION")
            esc_PrioLow_StepsArray = Split(GetValue2Key("PRIORITY_LOW_ESCALATIONSTEPS"), ",")
            esc_PrioMedium_StepsArray = Split(GetValue2Key("PRIORITY_MEDIUM_ESCALATIONSTEPS"), ",")
            esc_PrioHigh_StepsArray = Split(GetValue2Key("PRIORITY_HIGH_ESCALATIONSTEPS"), ",")
            esc_PrioUrgent_StepsArray = Split(GetValue2Key("PRIORITY_URGENT_ESCALATIONSTEPS"), ",")
            esc_DesiredateFlag = GetValue2Boolean("DESIREDATE_ESCALATION")
            esc_DesiredateDiff = GetValue2Key("DESIREDIFF")
            esc_DesiredateInterval = GetValue2Key("DESIREINTERVAL")
            ' For example, "1,1,1,1,1,0,0" enables Monday to Friday and disables Saturday and
            ' Sunday.
            esc_DaysArray = Split(esc_Days, ",")
            esc_StepsArray = Split(GetValue2Key("ESCALATIONSTEPS"), ",")
            esc_PHPFlag = GetValue2Boolean("HMESCALATION")

            'neue Registry values
            esc_ExtraNotifFlag = GetValue2Boolean("EXTRA_NOTIF_ESCALATION")
            EXTRA_NOTIF_EMAIL_ACTIVE = GetValue2Boolean("EXTRA_NOTIF_EMAIL_ACTIVE")
            EXTRA_NOTIF_SUPPORTER_ACTIVE = GetValue2Boolean("EXTRA_NOTIF_SUPPORTER_ACTIVE")
            esc_ExtraNotif_Email_Level4 = GetValue2Key("EXTRA_NOTIF_EMAIL_LEVEL4")
            esc_ExtraNotif_Group_Level4 = GetValue2Key("EXTRA_NOTIF_GROUP_LEVEL4")
            esc_ExtraNotif_LowEmail_Level4 = GetValue2Key("EXTRA_NOTIF_LOW_EMAIL_LEVEL4")
            esc_ExtraNotif_LowGroup_Level4 = GetValue2Key("EXTRA_NOTIF_LOW_GROUP_LEVEL4")
            esc_ExtraNotif_MediumEmail_Level4 = GetValue2Key("EXTRA_NOTIF_MEDIUM_EMAIL_LEVEL4")
            esc_ExtraNotif_MediumGroup_Level4 = GetValue2Key("EXTRA_NOTIF_MEDIUM_GROUP_LEVEL4")
            esc_ExtraNotif_HighEmail_Level4 = GetValue2Key("EXTRA_NOTIF_HIGH_EMAIL_LEVEL4")
            esc_ExtraNotif_HighGroup_Level4 = GetValue2Key("EXTRA_NOTIF_HIGH_GROUP_LEVEL4")
            esc_ExtraNotif_UrgentEmail_Level4 = GetValue2Key("EXTRA_NOTIF_URGENT_EMAIL_LEVEL4")
            esc_ExtraNotif_UrgentGroup_Level4 = GetValue2Key("EXTRA_NOTIF_URGENT_GROUP_LEVEL4")
            'Level 5
            esc_ExtraNotif_Email_Level5 = GetValue2Key("EXTRA_NOTIF_EMAIL_LEVEL5")
            esc_ExtraNotif_Group_Level5 = GetValue2Key("EXTRA_NOTIF_GROUP_LEVEL5")
            esc_ExtraNotif_LowEmail_Level5 = GetValue2Key("EXTRA_NOTIF_LOW_EMAIL_LEVEL5")
            esc_ExtraNotif_LowGroup_Level5 = GetValue2Key("EXTRA_NOTIF_LOW_GROUP_LEVEL5")
            esc_ExtraNotif_MediumEmail_Level5 = GetValue2Key("EXTRA_NOTIF_MEDIUM_EMAIL_LEVEL5")
            esc_ExtraNotif_MediumGroup_Level5 = GetValue2Key("EXTRA_NOTIF_MEDIUM_GROUP_LEVEL5")
            esc_ExtraNotif_HighEmail_Level5 = GetValue2Key("EXTRA_NOTIF_HIGH_EMAIL_LEVEL5")
            esc_ExtraNotif_HighGroup_Level5 = GetValue2Key("EXTRA_NOTIF_HIGH_GROUP_LEVEL5")
            esc_ExtraNotif_UrgentEmail_Level5 = GetValue2Key("EXTRA_NOTIF_URGENT_EMAIL_LEVEL5")
            esc_ExtraNotif_UrgentGroup_Level5 = GetValue2Key("EXTRA_NOTIF_URGENT_GROUP_LEVEL5")

            'Kategorieabhaengige Eskalationszeiten
            esc_CategoryFlag = GetValue2Boolean("CATEGORY_ESCALATION")

            'Eskalationszeiten für das zweite Wochenende
            esc_StartTime2 = GetValue2Key("ESCALATION_START2")
            esc_StopTime2 = GetValue2Key("ESCALATION_STOP2")
            ' A filled ESCALATION_START2 supplies its own per-day list; otherwise the single start
            ' time is used for every day.
            If esc_StartTime2 <> "" Then
                esc_StartTimeArray = Split(esc_StartTime2, ",")
            Else
                ' Seven copies give indices 0 to 6. For example, "08:00" becomes
                ' "08:00,08:00,08:00,08:00,08:00,08:00,08:00", so every weekday shares one start
                ' time.
                esc_StartTime2 = esc_StartTime & "," & esc_StartTime & "," & esc_StartTime & "," & esc_StartTime & "," & esc_StartTime & "," & esc_StartTime & "," & esc_StartTime
                esc_StartTimeArray = Split(esc_StartTime2, ",")

            End If
            If esc_StopTime2 <> "" Then
                esc_StopTimeArray = Split(esc_StopTime2, ",")
            Else
                ' Same seven-entry expansion for the stop time, so both arrays stay the same
                ' length as esc_DaysArray.
                esc_StopTime2 = esc_StopTime & "," & esc_StopTime & "," & esc_StopTime & "," & esc_StopTime & "," & esc_StopTime & "," & esc_StopTime & "," & esc_StopTime
                esc_StopTimeArray = Split(esc_StopTime2, ",")
            End If
            'False ist Normaleeskalation, True ist Ticketstatus auf "Wartend" setzen, bei Requiredaction, UN ID 1971
            esc_RequiredActionNoEscalation = GetValue2Boolean("REQUIREDACTIONNOESCAL")

            ' Reached only when every key was read and converted without an exception.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " startEscalation "

    ''' <summary>
    ''' Returns False only when the configuration read fails. Exceptions thrown by the passes are
    ''' swallowed by the empty Catch, and the result stays True.
    ''' </summary>
    Public Function startEscalation() As Boolean
        If DEBUG_MODE Then WriteLog(" <startEscalation>: Gesamtdauer ermitteln - Eskalation wird gestartet.", True)
        Dim returnValue As Boolean = True

        Try
            If readConfigForEscalation() Then
                If DEBUG_MODE Then WriteLog(" <startEscalation>: Eskalationsdaten wurden aus Configuration.php gelesen.", True)
                ' With zero or negative levels, nothing runs and the result is still True.
                If esc_Levels > 0 Then
                    ' The SLA query uses the SQL Server functions DATEDIFF and GETDATE, and it
                    ' runs before the time-window check, so it also runs outside support hours.
                    If DB_TYPE <> "oci8" Then
                        ServiceTicketEscalation()
                    End If

                    ' Every pass below is gated by today's support window.
                    If checkTimePunkt() Then
                        If esc_CategoryFlag Then
                            If DEBUG_MODE Then WriteLog(" <startEscalation>: Kategorieabhängige Eskalation", True)
                            CATEscalation_Only_Worktime()
                        End If
                        ' SimpleFlag splits into two mutually exclusive passes depending on
                        ' PrioFlag; when SimpleFlag is False, neither one runs.
                        If esc_SimpleFlag And Not esc_PrioFlag Then
                            If DEBUG_MODE Then WriteLog(" <startEscalation>: Eskalation nach Liegezeit", True)
                            SimpleEscalation()
                        End If
                        If esc_SimpleFlag And esc_PrioFlag Then
                            If DEBUG_MODE Then WriteLog(" <startEscalation>: Besondere Eskalationsregeln", True)
                            SimplePrioEscalation()
                        End If
                        If esc_DesiredateFlag Then
                            ' A non-positive interval returns at once with True, so
                            ' DesireDateEscalation and the closing debug log are skipped. The
                            ' category and simple passes have already run by this point.
                            If esc_DesiredateInterval <= 0 Then
                                Return returnValue
                            End If
                            If DEBUG_MODE Then WriteLog(" <startEscalation>: Eskalation nach Fälligkeitstermin", True)
                            DesireDateEscalation()
                        End If
                    End If
                End If
            Else
                returnValue = False
            End If

        Catch ex As Exception
        End Try
        If DEBUG_MODE Then WriteLog(" <startEscalation>: : Gesamtdauer ermitteln - Eskalation durchgeführt.", True)
        Return returnValue
    End Function

#End Region

#Region " checkTimePunkt "

    ''' <summary>
    ''' Returns True only on an enabled support day whose start time is at or before now and whose
    ''' stop time is after now. A disabled day leaves the function result at its default of False.
    ''' For example, with start "08:00" and stop "17:00", 12:30 gives True, and exactly 17:00 gives
    ''' False.
    ''' </summary>
    Private Function checkTimePunkt() As Boolean
        Try
            Dim actSupportDay As Integer
            Dim actSupportTime As DateTime
            Dim startTime As DateTime
            Dim stopTime As DateTime

            ' With Sunday as the first day, Weekday gives 1 for Sunday through 7 for Saturday. The
            ' branch below turns Monday (2) into 0, Saturday (7) into 5 and Sunday (1) into 6.
            Dim nowToday As Integer = Weekday(Now, FirstDayOfWeek.Sunday)

            If nowToday = 1 Then
                actSupportDay = 6
            Else
                actSupportDay = nowToday - 2
            End If

            ' A flag that CBool cannot convert, or an array shorter than seven entries, throws
            ' here, and the Catch returns False.
            If CBool(esc_DaysArray(actSupportDay)) Then
                If DEBUG_MODE Then
                    lo = "[" & Now & "] " & vbTab & "(checkTimePunkt): Wochentag ist Supporttag [" & actSupportDay & "]"
                    WriteLog(" <checkTimePunkt>: " & lo, True)
                End If

                Dim dt As DateTime = DateTime.Now
                ' CStr of a midnight Date omits the time part, so the string becomes today's date
                ' followed by the configured time. CDate then parses it back under the current
                ' culture.
                startTime = CDate(dt.Date & " " & esc_StartTimeArray(actSupportDay))
                stopTime = CDate(dt.Date & " " & esc_StopTimeArray(actSupportDay))

                ' The start time is inclusive and the stop time exclusive. A stop time earlier
                ' than the start time on the same day never matches.
                If startTime <= DateTime.Now And stopTime > DateTime.Now Then
                    checkTimePunkt = True
                    If DEBUG_MODE Then
                        lo = "[" & Now & "] " & vbTab & "(checkTimePunkt): " & " Innerhalb der Supportzeit "
                        WriteLog(" <checkTimePunkt>:" & lo, True)
                    End If
                Else
                    checkTimePunkt = False
                    If DEBUG_MODE Then
                        lo = "[" & Now & "] " & vbTab & "(checkTimePunkt): " & " Ausserhalb der Supportzeit "
                        WriteLog(" <checkTimePunkt>:" & lo, True)
                    End If
                End If
            Else
                If DEBUG_MODE Then
                    lo = "[" & Now & "] " & vbTab & "(checkTimePunkt): " & " Heute ist kein Supporttag [" & actSupportDay & "]"
                    WriteLog(" <checkTimePunkt>:" & lo, True)
                End If
            End If

        Catch ex As Exception
            ' Err.Number and Err.Description describe the exception caught here.
            lo = "[" & Now & "] " & vbTab & "(ERROR-checkTimePunkt): " & Err.Number & ": " & Err.Description
            WriteLog(" <checkTimePunkt>:" & lo, True)
            checkTimePunkt = False
        End Try

    End Function

#End Region

#Region " ServicingTicketEscalation"

    ''' <summary>
    ''' Runs a single query for due tickets. For each row it then runs three statements and sends a
    ''' mail. An exception at any step ends the loop; tickets already handled keep their updates,
    ''' and the remaining ones are picked up on a later run.
    ''' </summary>
    Private Function ServiceTicketEscalation() As Boolean
        Dim sqlstring As String
        ' Written into both hm_Ticket and hm_EscalationHistory, so automatic escalations can be
        ' told apart from manual ones.
        Dim EscalationType As Integer = 0 'Type=0 um manueller in den Ticketaufzeichnungen zu unterscheiden
        Dim tmp As DateTime
        tmp.ToString("ddd")
        Dim dbr As OleDbDataReader = Nothing
        Try
            ' The command below is built on sqlConn, so this call has to come first.
            createsqlConnection()

            ' currentlvl 0 to 4 selects the due column Esc_lvl_1 to Esc_lvl_5, that is, the column
            ' for currentlvl + 1. A row is returned only when that due time is at or before
            ' GETDATE(), the ticket is not a draft, it has an SLA, and it has an
            ' hm_TicketEscalation row. For example, currentlvl 2 with Esc_lvl_3 already passed
            ' yields NextEscalationlevel 3.
            sqlstring = "SELECT  " _
            & "T.ID TicketID, T.TicketPrioID, T.EscalationLevel, ESC.currentlvl, ESC.currentlvl + 1 NextEscalationlevel , " _
            & "DATEDIFF(""hh"",  T.TicketDesireDate, GETDATE()) ToLate, " _
            & "CASE currentlvl WHEN 0 THEN Esc_lvl_1  WHEN 1 THEN Esc_lvl_2   WHEN 2 THEN Esc_lvl_3  WHEN 3 THEN Esc_lvl_4  WHEN 4 THEN Esc_lvl_5  ELSE ''  END EscTime " _
            & "FROM hm_Ticket T " _
            & "Left JOIN hm_ServiceLvlAgreement SLA On SLA.ID = T.SLAID " _
            & "LEFT JOIN hm_ServiceLevel SL ON SL.ID = SLA.ServiceLvlID " _
            & "INNER JOIN hm_TicketEscalation ESC ON ESC.TicketID = T.ID " _
            & "LEFT JOIN hm_ServiceEscalationGroup ServiceEsc ON ServiceEsc.ServiceID = SLA.ServiceID AND ServiceEsc.EscalationLvl = ESC.currentlvl + 1 " _
            & "WHERE T.Draft IS NULL AND T.SLAID > 0 AND currentlvl < 5  " _
            & "AND ((currentlvl = 0 AND Esc_lvl_1 <= GETDATE()) " _
            & "OR (currentlvl = 1 AND Esc_lvl_2 <= GETDATE()) " _
            & "OR (currentlvl = 2 AND Esc_lvl_3 <= GETDATE()) " _
            & "OR (currentlvl = 3 AND Esc_lvl_4 <= GETDATE()) " _
            & "OR (currentlvl = 4 AND Esc_lvl_5 <= GETDATE())" & vbTab & ")"

            Dim escalationCmd As New OleDbCommand(sqlstring, sqlConn)
            dbr = escalationCmd.ExecuteReader
            ' When no ticket is due, the only effect is a debug log line.
            If dbr.HasRows Then
                While dbr.Read()
                    Dim NextEscalationlevel As Integer
                    Dim TicketID As Integer
                    Dim TicketPrioID As Integer
                    NextEscalationlevel = CheckNullNumber(dbr.Item("NextEscalationlevel"))
                    TicketID = CheckNullNumber(dbr.Item("TicketID"))
                    TicketPrioID = CheckNullNumber(dbr.Item("TicketPrioID"))

                    TicketID = CheckNullNumber(dbr.Item("TicketID"))

                    '#############################################################################
                    'Escalation Aufzeichnungen innerhalb des Tickets für die historie

                    sqlstring = "UPDATE hm_Ticket SET EscalationDate=GETDATE(), EscalationLevel=" & NextEscalationlevel & ", EscalationType = " & EscalationType & " WHERE hm_Ticket.ID = " & TicketID

                    ' The ticket's own EscalationLevel and date are updated first. The history
                    ' insert and the escalation-row update follow in this order, with no
                    ' transaction around them.
                    ExecuteSQLCMD(sqlstring)

                    '############################################################################
                    'Escalation Aufzeichnungen in ESCHISTORY  für die historie

                    sqlstring = "INSERT INTO hm_EscalationHistory (EscalationLevel, EscalationDate, EscalationType, TicketID) VALUES ( " & NextEscalationlevel & ", GETDATE(), " & EscalationType & ", " & TicketID & ")"

                    ExecuteSQLCMD(sqlstring)

                    '############################################################################
                    'Escalation für tickets update

                    sqlstring = "UPDATE hm_TicketEscalation SET currentlvl= " & NextEscalationlevel & ", reached_lvl_" & NextEscalationlevel & "= GETDATE() WHERE hm_TicketEscalation.TicketID = " & TicketID

                    ' The column name is built from the level, so levels 1 to 5 write
                    ' reached_lvl_1 to reached_lvl_5. Raising currentlvl makes the query wait for
                    ' the next Esc_lvl column, and at level 5 the "currentlvl < 5" filter excludes
                    ' the ticket for good.
                    ExecuteSQLCMD(sqlstring)

                    ' Mail is sent only after all three updates. If sending fails, the ticket is
                    ' still advanced and the loop stops.
                    sendEmailForTicket(TicketID, TicketPrioID)

                End While
            Else
                If DEBUG_MODE Then
                    lo = "[" & DateTime.Now & "] " & vbTab & "(ServiceTicketEscalation): " & " DEBUG: Kein Ticket gefunden "
                    WriteLog(lo)
                End If

            End If
        Catch ex As Exception
            lo = "[" & DateTime.Now & "] " & vbTab & "(ServiceTicketEscalation): " & Err.Number & ", " & Err.Description
            WriteLog(lo)
        Finally
            ' Runs on both success and failure, so the reader opened above is closed whenever it
            ' was created.
            If dbr IsNot Nothing Then dbr.Close()
        End Try

    End Function
#End Region

End Module
