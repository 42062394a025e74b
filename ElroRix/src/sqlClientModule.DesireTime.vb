' Computes a ticket deadline ("desire time") from per-category allowances that are counted only
' inside configured support hours. getDesireWorktime picks one allowance string in "minutes,days"
' form, via getDesireTime4CatID or DEFAULT_DESIRE. It then hands that string to
' GetDesireTimeWithSupportTimes, which walks forward from a start date: it first counts days on
' support days only, then spends minutes day by day inside support hours, skipping a break. Both
' steps rely on module-level settings strings (ESCALATION_DAYS, ESCALATION_START/STOP,
' ESCALATION_START3/STOP3) read through helpers such as IsSupportDay and checkSupportTime.
' testGetDesireTimeWithSupportTimes temporarily replaces those settings with fixed values and
' checks known results. Dates travel between the functions as strings made by CStr and read back
' by CDate, so the current culture must round-trip them.
Imports System.Data.SqlClient
Imports System.Math

Partial Module sqlClientModule


    ' ######################################################
    ' # KATEGORIE EXTERN - NUTZUNG DER ESKALATIONSTABELLE ##
    ' ###################################################### 
    '

    '
    ' ------------------------------------------------------------------------------------------------------
    ' getDesireWorktime - Frist ermitteln für eine Kategorie
    ' ------------------------------------------------------------------------------------------------------
    ' Parameter CategoryID1, CategoryID2 als Integer, das Datum des heutigen Tages - Rückgabe der Zielzeitpunkt unter Berücksichtigung der Supportzeiten als string
    ' 1) wenn CategoryID und CategoryID2 ungleich 0 sind, dann soll in der Datenbank nach der höheren Frist gesucht werden
    ' 2) ansonsten wird nach der Frist für CategoryID gesucht und sofern diese ungleich Null ist zurückgeliefert
    ' ------------------------------------------------------------------------------------------------------ 
    ' 25.5.2015 - changed to take category into account (escalation)
    ''' <summary>
    ''' getDesireWorktime - Frist ermitteln für eine Kategorie
    ''' </summary>
    ''' <param name="CategoryID1"> CategoryID 1 als Integer </param>
    ''' <param name="CategoryID2"> CategoryID 2 als Integer (0 als Parameter übergeben wenn nicht vorhanden!) </param>
    ''' <param name="nowDate"> Das heutige Datum </param>
    ''' <returns> der Zielzeitpunkt unter Berücksichtigung der Supportzeiten als string </returns>
    ''' <remarks>
    ''' 1) wenn CategoryID und CategoryID2 ungleich 0 sind, dann soll in der Datenbank nach der höheren Frist gesucht werden
    ''' 2) ansonsten wird nach der Frist für CategoryID gesucht und sofern diese ungleich Null ist zurückgeliefert
    ''' </remarks>
    Public Function getDesireWorktime(ByVal CategoryID1 As Integer, ByVal CategoryID2 As Integer, ByVal nowDate As DateTime) As String

        ' Holds the chosen allowance in "minutes,days" form until the call below replaces it with
        ' the computed deadline as a date string.
        Dim gTimeStr As String

        ' Local switch that gates the two log lines below together with the global DEBUG_MODE; as
        ' initialised to False, those lines stay silent.
        Dim DEBUG As Boolean = False

        ' Raw allowance strings of the two categories, filled only when both IDs are given.
        Dim desire1 As String
        Dim desire2 As String

        ' When CATEGORY_ESCALATION is 0, both IDs are ignored and the default allowance applies;
        ' an ID of 0 or below counts as absent.
        Try

            '# ESCALATION2: check on category activated
            If CATEGORY_ESCALATION <> 0 Then
                '' wenn CategoryID1 nicht 0 und CategoryID2 nicht 0 dann aus beiden IDs ermitteln wenn gesetzt, sonst nur aus einer

                If CategoryID1 > 0 And CategoryID2 > 0 Then

                    ' Both allowances are fetched first, because choosing between them needs each
                    ' one's deadline, not its text.
                    desire1 = getDesireTime4CatID(CategoryID1)
                    desire2 = getDesireTime4CatID(CategoryID2)

                    ' The two allowances are compared by the deadlines they produce from the same
                    ' nowDate, since "minutes,days" strings cannot be ordered as text. With the
                    ' test calendar, from Monday 08:00 "660,0" ends Tuesday 10:00 while "0,1" ends
                    ' Tuesday 08:00, so "660,0" would win. The later deadline is kept.
                    If CDate(GetDesireTimeWithSupportTimes(desire1, nowDate)) <= CDate(GetDesireTimeWithSupportTimes(desire2, nowDate)) Then
                        ' On equal deadlines the second category's allowance is taken.
                        gTimeStr = desire2
                    Else
                        gTimeStr = desire1
                    End If

                ElseIf CategoryID1 > 0 Then

                    ' Only the first category is set, so its allowance is used unchanged.
                    gTimeStr = getDesireTime4CatID(CategoryID1)

                ElseIf CategoryID2 > 0 Then

                    ' Only the second category is set.
                    gTimeStr = getDesireTime4CatID(CategoryID2)

                Else
                    ' DEFAULT_DESIRE is taken as minutes with zero days, the same "minutes,days"
                    ' shape that getDesireTime4CatID delivers.
                    gTimeStr = DEFAULT_DESIRE.ToString & ",0"
                End If
            Else
                ' Escalation by category switched off: the default allowance in minutes with zero
                ' days.
                gTimeStr = DEFAULT_DESIRE.ToString & ",0"
            End If

            ' Logs the chosen allowance before it is turned into a date.
            If (DEBUG_MODE And DEBUG) Then
                WriteLog("getDesireWorktime DEBUG - Desiretime:[" & gTimeStr.ToString & "]")
            End If

            ' Converts the chosen allowance into the deadline date string from nowDate. In the
            ' two-category case this repeats one of the two calculations made for the comparison.
            gTimeStr = GetDesireTimeWithSupportTimes(gTimeStr, nowDate)

            If (DEBUG_MODE And DEBUG) Then
                WriteLog("getDesireWorktime DEBUG - Desiretime:[" & gTimeStr.ToString & "]")
            End If

            ' The deadline leaves as text produced by CStr; callers must parse it with CDate under
            ' the same culture.
            Return gTimeStr

        Catch ex As Exception
            ' Any failure, such as an unparsable date string from the comparison, is logged with
            ' its message.
            WriteLog("Fehler in <getDesireWorktime>: " & ex.Message)
            Return DEFAULT_DESIRE.ToString & ",0"
        End Try

    End Function
    ' ------------------------------------------------------------------------------------------------------
    ' END: getDesireWorktime
    ' ------------------------------------------------------------------------------------------------------

    '
    ' ------------------------------------------------------------------------------------------------------
    ' testGetDesireTimeWithSupportTimes - Selbsttest für GetDesireTimeWithSupportTimes
    ' ------------------------------------------------------------------------------------------------------
    ' 
    ' ------------------------------------------------------------------------------------------------------ 
    Public Function testGetDesireTimeWithSupportTimes() As Boolean

        ' Snapshot of the five shared settings strings the test overwrites; they are written back
        ' on both exit paths so the live configuration returns afterwards.
        Dim tmpESCALATION_START As String = ESCALATION_START
        Dim tmpESCALATION_STOP As String = ESCALATION_STOP
        Dim tmpESCALATION_START3 As String = ESCALATION_START3
        Dim tmpESCALATION_STOP3 As String = ESCALATION_STOP3
        Dim tmpESCALATION_DAYS As String = ESCALATION_DAYS

        ' The debug output of GetDesireTimeWithSupportTimes is turned off for the run, because it
        ' would write many lines per case; the flag is restored with the settings.
        Dim tmpDEBUG_MODE As Boolean = DEBUG_MODE
        DEBUG_MODE = False

        '# Set Testvalues
        ESCALATION_START = "08:00,08:00,08:00,08:00,08:00,08:00,08:00"
        ' Test calendar: 08:00–18:00 on every position, but only the first five positions enabled
        ' in ESCALATION_DAYS. The expectations below treat the first position as Monday and imply
        ' a 12:00–13:00 break on Monday (the 11:30 + 60 case ends 13:30).
        ESCALATION_STOP = "18:00,18:00,18:00,18:00,18:00,18:00,18:00"
        ESCALATION_START3 = "13:00,,,13:00,,,"
        ESCALATION_STOP3 = "12:00,,,12:00,,,"
        ESCALATION_DAYS = "1,1,1,1,1,0,0"

        ' Each failing case logs and clears this flag, and the remaining cases still run, so one
        ' log lists every mismatch.
        Dim allPassed As Boolean = True

        Try

            ' Simple Tests
            Dim fromDate As DateTime
            Dim expectedDate As DateTime
            Dim outOfDate As DateTime

            ' Dates are written day-first (dd.MM.yyyy) and only parse as meant under such a
            ' culture; 04.08.2014 is a Monday.
            fromDate = CDate("04.08.2014 08:00")
            expectedDate = CDate("04.08.2014 10:00")
            ' "120,0" means 120 minutes and no days: Monday 08:00 plus two support hours.
            outOfDate = CDate(GetDesireTimeWithSupportTimes("120,0", fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [2 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime1 As String
            testtime1 = "660,0"
            ' 660 minutes from Monday 08:00 end Tuesday 10:00, not 09:00. The expectation implies
            ' Monday offers 540 minutes, 08:00–18:00 minus the break, leaving 120 minutes for
            ' Tuesday.
            expectedDate = CDate("05.08.2014 10:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime1, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [11 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime2 As String
            testtime2 = "0,1"
            ' One support day moves the date by one day and keeps the time of day.
            expectedDate = CDate("05.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime2, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [1 Tag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime3 As String
            testtime3 = "0,6"
            ' Six support days from Monday 04.08 count Tue 5, Wed 6, Thu 7, Fri 8, skip Sat 9 and
            ' Sun 10, then Mon 11 and Tue 12, giving 12.08 08:00.
            expectedDate = CDate("12.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime3, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [6 Tage] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime4 As String
            testtime4 = "300,2"
            ' Days are spent before minutes: two support days reach Wednesday 08:00, then 300
            ' minutes reach 13:00; Wednesday has no break in these settings.
            expectedDate = CDate("06.08.2014 13:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime4, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [5 Stunden,2 Tage] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime5 As String
            testtime5 = "1200,10"
            ' Ten support days reach Monday 18.08 08:00. Of 1200 minutes, Monday takes 540 (break
            ' excluded) and Tuesday 600, and the remaining 60 end Wednesday 20.08 09:00.
            expectedDate = CDate("20.08.2014 09:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime5, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [10 Tage 20 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            Dim testtime6 As String
            testtime6 = "0,0"
            ' A zero allowance inside support hours leaves the start time unchanged.
            expectedDate = CDate("04.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime6, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [0 Stunden,0 Tage] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' NON - Support Zeiten

            fromDate = CDate("04.08.2014 05:00")
            ' Starting before support hours: the start moves to 08:00, then 180 minutes give
            ' 11:00, still before the Monday break.
            Dim testtime7 As String
            testtime7 = "180,0"
            expectedDate = CDate("04.08.2014 11:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime7, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Vor Begin der Supportzeit  + 3 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Starting after 18:00: counting starts the next morning at 08:00, so 180 minutes end
            ' Tuesday 11:00.
            fromDate = CDate("04.08.2014 20:00")
            Dim testtime8 As String
            testtime8 = "180,0"
            expectedDate = CDate("05.08.2014 11:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime8, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Nach Ende der Supportzeit  + 3 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Saturday with a zero allowance is moved to the next support moment, Monday 08:00.
            fromDate = CDate("02.08.2014 15:00")
            Dim testtime9 As String
            testtime9 = "0,0"
            expectedDate = CDate("04.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime9, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Am WE + 0 Stunden ] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Sunday start: Monday 08:00 plus 180 minutes.
            fromDate = CDate("03.08.2014 15:00")
            Dim testtime10 As String
            testtime10 = "180,0"
            expectedDate = CDate("04.08.2014 11:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime10, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Am WE + 3 Stunden ] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Sunday start with one day: Monday 08:00, then one support day to Tuesday 08:00, then
            ' 180 minutes to 11:00.
            fromDate = CDate("03.08.2014 15:00")
            Dim testtime11 As String
            testtime11 = "180,1"
            expectedDate = CDate("05.08.2014 11:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime11, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Am WE + 3 Stunden + 1 Tag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Saturday start with one day: first moved to Monday 08:00, then one support day to
            ' Tuesday 08:00.
            fromDate = CDate("02.08.2014 15:00")
            Dim testtime12 As String
            testtime12 = "0,1"
            expectedDate = CDate("05.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime12, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Am WE + 1 Tag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If


            '
            ' Alle Tage testen
            '

            Dim testtime13 As String

            ' Montag
            fromDate = CDate("04.08.2014 15:00")
            ' For every weekday, a zero allowance at 15:00, inside support hours, must come back
            ' unchanged; both weekend days must move to Monday 08:00.
            testtime13 = "0,0"
            expectedDate = CDate("04.08.2014 15:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Montag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Dienstag
            fromDate = CDate("05.08.2014 15:00")
            testtime13 = "0,0"
            expectedDate = CDate("05.08.2014 15:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Dienstag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Mittwoch
            fromDate = CDate("06.08.2014 15:00")
            testtime13 = "0,0"
            expectedDate = CDate("06.08.2014 15:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Mittwoch] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Donnerstag
            fromDate = CDate("07.08.2014 15:00")
            testtime13 = "0,0"
            expectedDate = CDate("07.08.2014 15:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Donnerstag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Freitag
            fromDate = CDate("08.08.2014 15:00")
            testtime13 = "0,0"
            expectedDate = CDate("08.08.2014 15:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Freitag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Samstag
            fromDate = CDate("09.08.2014 15:00")
            testtime13 = "0,0"
            ' Saturday is not a support day in these settings, so the result is the following
            ' Monday at support start.
            expectedDate = CDate("11.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Samstag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Sonntag
            fromDate = CDate("10.08.2014 15:00")
            testtime13 = "0,0"
            expectedDate = CDate("11.08.2014 08:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime13, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Sonntag] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' END Alle Tage testen
            ' 
            ESCALATION_START = "08:00,08:00,08:00,08:00,08:00,,"
            ' Second calendar: 08:00–17:00 on the first four positions, 08:00–15:00 on the fifth,
            ' weekend positions empty. The break settings are kept from the first calendar.
            ESCALATION_STOP = "17:00,17:00,17:00,17:00,15:00,,"
            ESCALATION_DAYS = "1,1,1,1,1,0,0"

            ' 19.02.2013 - BUG - Eigedichteter Bug
            fromDate = CDate("18.02.2013 17:30")
            ' Monday 17:30 is after the 17:00 stop, so the hour is counted from Tuesday 08:00 and
            ' ends at 09:00.
            Dim testtime14 As String
            testtime14 = "60,0"
            expectedDate = CDate("19.02.2013 09:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime14, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [BHS 1] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' andersrum
            fromDate = CDate("19.02.2013 07:30")
            ' Tuesday 07:30 is before support start, so the hour again runs 08:00–09:00.
            Dim testtime15 As String
            testtime15 = "60,0"
            expectedDate = CDate("19.02.2013 09:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime15, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [BHS 2] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' Vor der Pause + 1 Stunde
            fromDate = CDate("04.08.2014 11:30")
            ' Monday 11:30 plus 60 minutes would pass the 12:00 break start, so the one-hour break
            ' is added and the result is 13:30.
            Dim testtime20 As String
            testtime20 = "60,0"
            expectedDate = CDate("04.08.2014 13:30")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime20, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [Vor der Pause + 1 Stunde] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

            ' In der Pause + 0 stunden
            fromDate = CDate("04.08.2014 12:30")
            ' A start inside the break with no allowance is moved to the break end, 13:00.
            Dim testtime21 As String
            testtime21 = "0,0"
            expectedDate = CDate("04.08.2014 13:00")
            outOfDate = CDate(GetDesireTimeWithSupportTimes(testtime21, fromDate))

            If expectedDate <> outOfDate Then
                WriteLog("TEST: GetDesireTimeWithSupportTimes - [In der Pause 0 Stunden] wurde nicht korrekt geprüft [" & fromDate.ToString & "] => [" & outOfDate.ToString & "] (erwartet [" & expectedDate.ToString & "] )")
                allPassed = False
            End If

        Catch ex As Exception
            ' An exception, for example from CDate on a result string, skips all remaining cases;
            ' the settings are restored and the whole test reports False.
            WriteLog("Fehler in <testGetDesireTimeWithSupportTimes>: " & ex.Message)

            ESCALATION_START = tmpESCALATION_START
            ESCALATION_STOP = tmpESCALATION_STOP
            ESCALATION_START3 = tmpESCALATION_START3
            ESCALATION_STOP3 = tmpESCALATION_STOP3
            ESCALATION_DAYS = tmpESCALATION_DAYS

            DEBUG_MODE = tmpDEBUG_MODE

            Return False
        End Try

        ' Normal exit: the saved settings and debug flag are written back before the result is
        ' returned.
        ESCALATION_START = tmpESCALATION_START
        ESCALATION_STOP = tmpESCALATION_STOP
        ESCALATION_START3 = tmpESCALATION_START3
        ESCALATION_STOP3 = tmpESCALATION_STOP3
        ESCALATION_DAYS = tmpESCALATION_DAYS

        DEBUG_MODE = tmpDEBUG_MODE
        ' True only if every case above matched its expected date.
        Return allPassed


    End Function
    ' ------------------------------------------------------------------------------------------------------
    ' END: testGetDesireTimeWithSupportTimes
    ' ------------------------------------------------------------------------------------------------------   


    '
    ' ------------------------------------------------------------------------------------------------------
    ' GetDesireTimeWithSupportTimes - Zielzeitpunkt für eine Frist innerhalb der Supportzeiten ermitteln
    ' ------------------------------------------------------------------------------------------------------
    ' Parameter DesireTime als string in der Form [Minuten,Tage], das Ausgangsdatum - Rückgabe der Zielzeitpunkt als string
    ' Die Tage werden nur an Supporttagen, die Minuten nur innerhalb der Supportzeiten (ohne Pause) verrechnet.
    ' ------------------------------------------------------------------------------------------------------ 
    Public Function GetDesireTimeWithSupportTimes(ByVal DesireTime As String, ByVal nowDate As DateTime) As String

        ' Starts as the default DateTime and is set from nowDate only after DesireTime has been
        ' parsed, so a parse failure returns that default value.
        Dim tmpDate As DateTime ' Zielzeitpunkt nach Verrechnung aller Zeiten innerhalb der Supportzeit
        ' Nothing in the loop clears this flag, so every pass through the minutes branch first
        ' normalises tmpDate with checkSupportTime.
        Dim timeStart As Boolean = True ' flag, ob vom Beginn des Tages aus gerechnet werden soll
        ' Support minutes that getSupportMinutesToday reports for tmpDate's day; this is the most
        ' that one pass can spend.
        Dim minutesToday As Integer
        '
        Dim DEBUG_THIS_FUNCTION As Boolean = True

        ' Every exception inside is only logged, and the function then returns tmpDate as it
        ' stands.
        Try

            ' DesireTime must be "minutes,days". A missing second part or a non-integer part
            ' throws here and ends in the catch.
            Dim results As Array = Split(DesireTime, ",")
            Dim desireMinutes As Integer = CInt(results(0))
            Dim desireDays As Integer = CInt(results(1))

            ' From here on tmpDate is the moving cursor that is advanced through support time.
            tmpDate = nowDate
            Dim tmpString As String
            ' Set after each day step so the next minutes pass re-normalises the cursor.
            Dim isNewDay As Boolean = False

            ' Only this exact text counts as "no support days". Without this exit the loop could
            ' never find a support day and would run to its pass limit.
            If ESCALATION_DAYS = "0,0,0,0,0,0,0" Then
                WriteLog("INFO - Keine Supporttage definiert! - Es sind keine Supporttage in den Einstellungen aktiviert. Als Datum wird [" & tmpDate.ToString & "] zurückgeliefert.")
                Return CStr(tmpDate)

            End If

            ' The start is normalised once before counting. For "0,0" this call alone is the
            ' result: the tests expect Saturday 15:00 to become Monday 08:00 and Monday 12:30 to
            ' become 13:00.
            tmpDate = checkSupportTime(tmpDate)

            ' Zero or negative parts skip the loop, so the normalised start is returned.
            If (desireMinutes > 0) Or (desireDays > 0) Then

                ' Counts loop passes so that settings that never yield support time cannot loop
                ' forever.
                Dim checkLoopBreak As Integer = 0

                Dim tmpInt As Integer = 0
                Dim tmpString2 As String = "|"

                ' Each pass either steps one calendar day (while days remain) or spends one day's
                ' share of minutes, so all days are counted before any minutes.
                Do While ((desireMinutes > 0) Or (desireDays > 0)) And (checkLoopBreak < 1000)
                    ' Tage
                    If (desireDays > 0) Then

                        If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                            WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife... Tage(1) Es gibt noch [" & desireDays.ToString & "] zu verrechnende Tage - tmpDate:[" & tmpDate.ToString & "]")
                        End If

                        ' Adds one calendar day and keeps the time of day; only support days
                        ' reduce the count. From Friday 08:00, "0,1" takes three passes (Saturday,
                        ' Sunday, Monday) and ends Monday 08:00.
                        tmpDate = DateAdd(DateInterval.Day, 1, tmpDate)
                        '
                        tmpString2 &= CStr(tmpDate.Day)
                        If IsSupportDay(tmpDate) Then
                            desireDays = desireDays - 1
                            tmpInt = tmpInt + 1
                            tmpString2 &= " + |"
                            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                WriteLog("GetDesireTimeWithSupportTimes DEBUG - [" & tmpDate.ToString & "] ist Supporttag -  es gibt noch [" & desireDays.ToString & "] zu verrechnen")
                            End If
                        Else
                            tmpString2 &= " - |"
                            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                WriteLog("GetDesireTimeWithSupportTimes DEBUG - [" & tmpDate.ToString & "] ist KEIN Supporttag -  es gibt noch [" & desireDays.ToString & "] zu verrechnen")
                            End If
                        End If

                        If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                            WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife...Tage(2): DesireDays: [" & desireDays.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")

                        End If

                        ' Makes the first minutes pass after the day steps run checkSupportTime on
                        ' the reached date.
                        isNewDay = True

                    Else ' minuten
                        ' Moves the cursor into support time, for example out of the break or from
                        ' before start, before minutes are spent.
                        If timeStart Or isNewDay Then
                            tmpDate = checkSupportTime(tmpDate)
                            isNewDay = False
                        End If

                        If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                            WriteLog("GetDesireTimeWithSupportTimes DEBUG - Minuten werden verteilt (Schleife): DesireMinutes [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")
                        End If
                        ' A date that is not a support day spends no minutes; the cursor jumps to
                        ' the next day's support start instead.
                        If IsSupportDay(tmpDate) Then

                            ' Minutes available on this day as reported by getSupportMinutesToday;
                            ' the 660-minute test expects 540 for Monday 08:00 with the
                            ' 12:00–13:00 break.
                            minutesToday = getSupportMinutesToday(tmpDate)

                            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife... 1: DesireMinutes: [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "] - minutesToday: [" & minutesToday.ToString & "]")
                            End If

                            ' A support day with no minutes left moves on to the next morning
                            ' without reducing the allowance.
                            If minutesToday > 0 Then

                                ' If the rest does not fit today, the cursor moves to tomorrow's
                                ' start; otherwise it is advanced by the rest. In both cases
                                ' minutesToday is then subtracted, which brings a fitting rest to
                                ' zero or below and ends the loop. Example: 1200 minus 540 leaves
                                ' 660, then 660 minus 600 leaves 60.
                                If desireMinutes > minutesToday Then

                                    ' The time is dropped by formatting as a short date and
                                    ' parsing back, then the support start of that day is
                                    ' appended. The new day need not be a support day; the next
                                    ' pass checks it.
                                    tmpDate = DateAdd(DateInterval.Day, 1, tmpDate)
                                    tmpDate = CDate(tmpDate.ToString("d"))
                                    tmpString = getSupportTimeStart(tmpDate)
                                    tmpDate = CDate(tmpDate & " " & tmpString)

                                Else

                                    ' NEU um Pause rechnen
                                    If Not ("" = getPauseTimeStart(tmpDate)) Then
                                        ' Pause definiert => wenn die Zeit nach Herunterrechnen der Minuten IN die Pause reichen würde, muss eine Extraverrechung stattfinden
                                        Dim tmpPauseStart As DateTime = CDate(tmpDate.ToString("d") & " " & getPauseTimeStart(tmpDate))
                                        ' Break start and end are built for the cursor's own date
                                        ' from the day-specific break times.
                                        Dim tmpPauseEnd As DateTime = CDate(tmpDate.ToString("d") & " " & getPauseTimeEnd(tmpDate))
                                        ' Wenn die Pause angebrochen würde..., dann die Pause drauf rechnen
                                        If (tmpPauseStart > tmpDate) AndAlso (DateAdd(DateInterval.Minute, desireMinutes, tmpDate) > tmpPauseStart) Then
                                            ' The break length is added only when the break lies
                                            ' ahead and the unextended end would pass its start.
                                            ' Example: 11:30 + 60 passes 12:00, so 60 + 60 = 120
                                            ' minutes give 13:30.
                                            desireMinutes = desireMinutes + DateDiff(DateInterval.Minute, tmpPauseStart, tmpPauseEnd)
                                        End If
                                    End If

                                    ' Advances the cursor by the remaining minutes, including any
                                    ' break added above.
                                    tmpDate = DateAdd(DateInterval.Minute, desireMinutes, tmpDate) ' verrechnen der minuten- und prüfen ob ein neues Datum erreicht wird

                                End If

                                ' Parameter desireMinutes bereinigen, um kleinere Zeiten und weiter rechnen zu können nach dem neuen Datum
                                desireMinutes = desireMinutes - minutesToday

                                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                    WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife...2: DesireMinutes: [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")
                                End If

                                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                    WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife...3: DesireMinutes: [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")
                                End If

                            Else

                                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                    WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife...1a: Heute keine minuten... DesireMinutes: [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")
                                End If
                                ' Same move to the next day's support start as above, used when
                                ' today offers no minutes.
                                tmpDate = DateAdd(DateInterval.Day, 1, tmpDate)
                                tmpDate = CDate(tmpDate.ToString("d"))
                                tmpString = getSupportTimeStart(tmpDate)
                                tmpDate = CDate(tmpDate & " " & tmpString)

                                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                    WriteLog("GetDesireTimeWithSupportTimes DEBUG - Schleife...2a: Heute keine minuten 2... DesireMinutes: [" & desireMinutes.ToString & "] - tmpDate:[" & tmpDate.ToString & "]")
                                End If

                            End If
                        Else

                            ' Non-support day: the time is dropped and the cursor is set to the
                            ' next day's support start, so no minutes are spent on this date.
                            tmpDate = DateAdd(DateInterval.Day, 1, tmpDate)
                            tmpDate = CDate(tmpDate.ToString("d"))
                            tmpString = getSupportTimeStart(tmpDate)
                            tmpDate = CDate(tmpDate & " " & tmpString)
                            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                                WriteLog("GetDesireTimeWithSupportTimes DEBUG - Da das ermittelte Datum kein Supporttag war, Morgen des nächsten Tages wählen - neues ermitteltes Datum: [" & tmpDate.ToString & "]")
                            End If

                        End If
                    End If

                    ' Once nothing is left, the final point goes through checkSupportTime again,
                    ' as at the start.
                    If Not ((desireMinutes > 0) Or (desireDays > 0)) Then
                        tmpDate = checkSupportTime(tmpDate)
                    End If

                    '
                    ' Keine Endlos Schleife, Max Durchlaufzahl = 1000!!!!
                    checkLoopBreak = checkLoopBreak + 1

                    ' On the last allowed pass the configuration is logged; the loop condition
                    ' then stops and the cursor as reached is returned.
                    If checkLoopBreak = 1000 Then
                        WriteLog("Fehler in <GetDesireTimeWithSupportTimes>: Keinen Zeitpunkt ermittelt.")
                        WriteLog("Supporttage: " & ESCALATION_DAYS.ToString)
                        WriteLog("Start: " & ESCALATION_START.ToString)
                        WriteLog("Stop: " & ESCALATION_STOP.ToString)
                    End If

                    ' ENDE Ziel rechnen. Kontrolle ob Zeitpunkt passt.
                Loop

            End If

        Catch ex As Exception
            ' Only the message is logged; no error value is returned, so callers get tmpDate as it
            ' stood when the exception occurred.
            WriteLog("Fehler in <GetDesireTimeWithSupportTimes>: " & ex.Message)

        End Try

        ' The deadline is returned as text formatted by CStr in the current culture; callers parse
        ' it back with CDate.
        Return CStr(tmpDate)

    End Function
    ' ------------------------------------------------------------------------------------------------------
    ' END: GetDesireTimeWithSupportTimes
    ' ------------------------------------------------------------------------------------------------------ 


End Module
