' Works out when an escalation notice is due by counting support-time minutes rather than calendar
' minutes. getStartDate_Worktime picks the percentage for the ticket's current level and asks
' GetSupporttimeMinutes how many support minutes lie between the base date and the desired date.
' It takes that share of the minutes and has GetDesireTimeWithSupportTimes turn it back into a
' date. getWeekday maps a date to a Monday-based index. Debug output uses the module-level
' DEBUG_MODE flag, the lo string and WriteLog.
Imports ElroRix.sqlClientModule
Imports ElroRix.connectionModule
Imports ElroRix.MainModule
Imports ElroRix.helpFunctions
Imports System.Math
Imports Microsoft.Identity.Client

Partial Module EscalationModule

#Region "Public Functions"

    ''' <summary>
    ''' eskLevelIst selects which of the three percentage strings applies; the step values are
    ''' minute offsets used only when no percentage applies.
    ''' </summary>
    Public Function getStartDate_Worktime(ByVal crDate As Date, ByVal updDate As Date, ByVal holdDate As Date, ByVal desireDate As Date, ByVal esk1Hinweis As String, ByVal esk2Hinweis As String, ByVal esk3Hinweis As String, ByVal esk1Step As String, ByVal esk2Step As String, ByVal eskLevelIst As String, ByVal UseOnHoldDate As Boolean) As DateTime
        ' A failing conversion or call only skips its statement, so the result can stay at the
        ' default Date value instead of raising.
        On Error Resume Next

        Dim DI1 As Double
        Dim supportMinutes As Integer
        Dim eskHinweismin As Double

#Region "Keine Zeiten eingetragen"
        'Welcher Hinweis in Minuten ist aktuell fällig? Vergleich 1esk und 2esk aus Tickets mit esklevelIST 
        Dim eskHinweisProzent As String
        ' eskLevelIst is a string compared with numbers, so it is converted implicitly: levels 0,
        ' 1 and 2 map to the first, second and third percentage, and anything else maps to none.
        If eskLevelIst = 0 Then
            eskHinweisProzent = esk1Hinweis
        ElseIf eskLevelIst = 1 Then
            eskHinweisProzent = esk2Hinweis
        ElseIf eskLevelIst = 2 Then
            eskHinweisProzent = esk3Hinweis
        Else : eskHinweisProzent = ""
        End If
        ' With no percentage, the result is the desired date plus fixed minutes. For example,
        ' level 3 with an empty esk1Step gives desireDate plus 1 minute.
        If eskHinweisProzent = "" Then

            If eskLevelIst = 3 Then
                If esk1Step = "" Then
                    esk1Step = "1"
                End If
                getStartDate_Worktime = DateAdd("n", CDbl(esk1Step), desireDate)
            Else
                ' Every other case without a percentage, including an empty percentage at levels 0
                ' to 2, falls back to esk2Step.
                If esk2Step = "" Then
                    esk2Step = "2"
                End If
                getStartDate_Worktime = DateAdd("n", CDbl(esk2Step), desireDate)

            End If
            Exit Function
        End If
#End Region

        Dim SQLDate As Date

        ' The on-hold date replaces the creation date as the base, and the same base is used to
        ' turn the minutes back into a date.
        If UseOnHoldDate Then
            SQLDate = holdDate
            If DEBUG_MODE Then
                WriteLog("(getStartDate_Worktime-DEBUG): UseOnHoldDate ist TRUE => holdDate für Ticketeskalation verenden [" & holdDate & "]")
            End If
        Else : SQLDate = crDate
        End If

        supportMinutes = GetSupporttimeMinutes(SQLDate, desireDate)
        ' CLng rounds to the nearest whole minute with ties to even. For example, 33% of 250
        ' support minutes is 82.5, which becomes 82.
        eskHinweismin = CLng(CDbl(eskHinweisProzent) * supportMinutes / 100)
        If DEBUG_MODE Then
            WriteLog("(getStartDate_Worktime-DEBUG): eskHinweisMin errechnet:  [" & eskHinweisProzent & "]% von [" & supportMinutes & "] => [" & eskHinweismin & "]")
        End If

        Dim Hinweis_Date As String
        Hinweis_Date = GetDesireTimeWithSupportTimes(CStr(eskHinweismin) & ", 0", SQLDate)
        getStartDate_Worktime = CDate(Hinweis_Date)

        If DEBUG_MODE Then WriteLog("(getStartDate_Worktime-DEBUG): GetDesireTimeWithSupportTimes mit [" & CStr(eskHinweismin) & ", 0] und [" & SQLDate & "] aufgerufen liefert: [" & Hinweis_Date & "] (double [" & DI1 & "])")

        If DEBUG_MODE Then
            ' The calculation is repeated for all three percentages so the log shows every notice
            ' date, not only the current one.
            Dim SC1_Minuten As String = CInt(CDbl(esk1Hinweis) * supportMinutes / 100).ToString & ",0"
            Dim SC2_Minuten As String = CInt(CDbl(esk2Hinweis) * supportMinutes / 100).ToString & ",0"
            Dim SC3_Minuten As String = CInt(CDbl(esk3Hinweis) * supportMinutes / 100).ToString & ",0"
            Dim SC1_DateString As String = CDate(GetDesireTimeWithSupportTimes(SC1_Minuten, SQLDate))
            Dim SC2_DateString As String = CDate(GetDesireTimeWithSupportTimes(SC2_Minuten, SQLDate))
            Dim SC3_DateString As String = CDate(GetDesireTimeWithSupportTimes(SC3_Minuten, SQLDate))

            lo = "[" & Now & "] " & vbTab & "(getStartDate_Worktime-DEBUG):    TERMIN FUER 1.HINWEIS(" & esk1Hinweis & "%)=[" & SC1_DateString & "]"
            WriteLog(lo)
            lo = "[" & Now & "] " & vbTab & "(getStartDate_Worktime-DEBUG):    TERMIN FUER 2.HINWEIS(" & esk2Hinweis & "%)=[" & SC2_DateString & "]"
            WriteLog(lo)
            lo = "[" & Now & "] " & vbTab & "(getStartDate_Worktime-DEBUG):    TERMIN FUER 3.HINWEIS(" & esk3Hinweis & "%)=[" & SC3_DateString & "]"
            WriteLog(lo)
        End If


    End Function

    ''' <summary>
    ''' Weekday counted from Sunday gives Sunday = 1 through Saturday = 7. Sunday becomes 6 and
    ''' every other day drops by 2, so Monday = 0 and Wednesday 4 becomes 2.
    ''' </summary>
    Public Function getWeekday(tmpDate As Date) As Integer
        Dim dayIndex As Integer

        dayIndex = Weekday(tmpDate, FirstDayOfWeek.Sunday)

        If dayIndex = 1 Then 'Es könnte gekommen sein, dass Sontag heraus gekommen wäre.
            dayIndex = 6 ' Ersetze Sontag durch 7. Tag
        Else
            dayIndex -= 2 'Startetage ist Montag. also Montag = 0
        End If

        getWeekday = dayIndex
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Sums the support minutes of each earlier calendar day, then adds the plain minute difference
    ''' on the end date's day.
    ''' </summary>
    Private Function GetSupporttimeMinutes(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As Integer
        Dim tmpDate As DateTime
        Dim cEndDate As DateTime
        Dim tmpMinutes As Integer
        Dim tmpSupportBegin As String
        Dim debugSpecial As Boolean = False
        Dim timeMinutes As Integer = 0
        Dim timeCounter As Integer = 0

        ' With no support day enabled, no time can accrue.
        If ESCALATION_DAYS = "0,0,0,0,0,0,0" Then
            WriteLog("INFO - Keine Supporttage definiert! - Es sind keine Supporttage in den Einstellungen aktiviert. Als Zeit wird 0 zurückgeliefert.")
            Return 0
        End If

        On Error GoTo ErrorHandler

        tmpDate = checkSupportTime(StartDate)
        cEndDate = checkSupportTime(EndDate)

        ' Steps one calendar day per pass, capped at 10000 passes. If the start lies on the same
        ' day as the end or later, the loop does not run.
        While DateValue(tmpDate) < DateValue(cEndDate) And timeCounter < 10000
            timeCounter += 1

            If IsSupportDay(tmpDate) Then
                If DEBUG_MODE And debugSpecial Then
                    WriteLog("DEBUG: [" & tmpDate & "] ist Supporttag.")
                End If

                tmpMinutes = getSupportMinutesToday(tmpDate)

                If DEBUG_MODE And debugSpecial Then
                    WriteLog("DEBUG: Verbleidende Minuten heute [" & tmpMinutes & "] ")
                End If

                timeMinutes = timeMinutes + tmpMinutes

            End If
            ' Each following day is reset to midnight and then to its support start time, so those
            ' days are counted from their opening.
            tmpDate = DateAdd("d", 1, tmpDate)
            tmpDate = DateValue(tmpDate)
            tmpSupportBegin = getSupportTimeStart(tmpDate)
            tmpDate = CDate(tmpDate & " " & tmpSupportBegin) 'Startzeite der SupportZeit setzen.

            If DEBUG_MODE And debugSpecial Then
                WriteLog("DEBUG: GesamtMinuten bisher:  [" & timeMinutes & "] ")
                WriteLog("DEBUG: Beginn des nächsten Supporttages:  [" & timeMinutes & "] ")
            End If
        End While

        If DEBUG_MODE And debugSpecial Then
            WriteLog("DEBUG: tmpDate [" & DateValue(tmpDate) & "] EndDate [" & DateValue(cEndDate) & "] ")
        End If
        ' For example, 240 minutes reported for Monday plus Tuesday 08:00 to 10:00 gives 360. A
        ' start on a later day yields a negative difference.
        tmpMinutes = DateDiff("n", tmpDate, cEndDate)
        timeMinutes = timeMinutes + tmpMinutes

        If DEBUG_MODE And debugSpecial Then
            WriteLog("DEBUG: zwischen  [" & tmpDate & "] und EndDate [" & cEndDate & "] liegen [" & tmpMinutes & "] Minuten")
            WriteLog("DEBUG: GezaehlteMinuten [" & timeMinutes & "]")
        End If
        GetSupporttimeMinutes = timeMinutes

        Exit Function
ErrorHandler:
        lo = "[" & Now & "] " & vbTab & "(ERROR,GetSupporttimeMinutes): " & Err.Number & ", " & Err.Description
        WriteLog(lo)
        ' Nothing for an Integer is 0, so on error callers see zero support minutes.
        Return Nothing
    End Function
#End Region

End Module
