Imports System.Data.OleDb

Partial Module sqlClientModule

#Region "Help - Functions"

    ''' <summary>
    ''' Moves a due date into support time in a fixed order: to the day's support start if too
    ''' early, to the pause end if inside the pause, to the next day's start if no support minutes
    ''' are left, then forward to the next support day.
    ''' </summary>
    Public Function checkSupportTime(ByVal CalcDesireDate As DateTime) As DateTime
        ' Prüfen ob das ermittelte Datum innerhalb der definierten Supportzeit liegt

        Dim DEBUG_THIS_FUNCTION As Boolean = True

        If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
            WriteLog("checkSupportTime DEBUG - Prüfen ob das ermittelte Datum innerhalb der definierten Supportzeit liegt CalcDesireDate:[" & CalcDesireDate.ToString & "] ")
        End If

        ' The comparison is exact, so only this precise spelling counts as "no support days"; any
        ' other form falls through to the day loop below.
        If ESCALATION_DAYS = "0,0,0,0,0,0,0" Then
            WriteLog("INFO - Keine Supporttage definiert! - Es sind keine Supporttage in den Einstellungen aktiviert. Als Datum wird [" & CalcDesireDate.ToString & "] zurückgeliefert.")
            Return CalcDesireDate
        End If

        ' Zeit ermitteln aus dem aktuellen Datum (Tag | Woche | Monat) 
        ' - Ist diese Zeit zu früh, wird fällig auf die Support - Zeit gesetzt
        ' - Liegt das Datum in der Pause (Mittagessen) -> Fällig auf Ende der Pause setzen

        Dim SupportBegin As String = getSupportTimeStart(CalcDesireDate)

        ' CDate parses the short date text with the current culture, dropping the time; appending
        ' the start text gives, e.g., the same day at 08:00.
        Dim SupportBeginToday As DateTime = CDate(CalcDesireDate.ToString("d"))
        SupportBeginToday = SupportBeginToday.Date & " " & SupportBegin

        ' Strictly earlier only; a due time exactly at support start stays.
        If CalcDesireDate < SupportBeginToday Then
            ' Wenn die “erwartete Fälligkeit” Datum VOR dem Beginn der Supportzeit liegt ...
            CalcDesireDate = CDate(CalcDesireDate.ToString("d"))
            CalcDesireDate = CalcDesireDate & " " & SupportBegin
            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                WriteLog("checkSupportTime DEBUG - Die ermittelte Fälligkeitszeit liegt VOR dem Beginn der Supportzeit, also wurde folgendes Datum neu ermittelt: CalcDesireDate:[" & CalcDesireDate.ToString & "] ")
            End If
        End If

        ' Start + Ende der Pause (Mittagessen, Rapport, etc.) für den Tag ermitteln

        Dim PauseBegin As String = getPauseTimeStart(CalcDesireDate)
        Dim PauseEnd As String

        ' Nur wenn die Pause definiert wurde, ansonsten mache nichts weiter !!

        If "" <> PauseBegin Then
            Dim PauseBeginToday As DateTime = CDate(CalcDesireDate.ToString("d"))
            ' SupportBeginToday holds the same calendar day as CalcDesireDate, since only its time can have
            ' changed.
            PauseBeginToday = SupportBeginToday.Date & " " & PauseBegin

            Dim PauseEndToday As DateTime = CDate(CalcDesireDate.ToString("d"))
            PauseEnd = getPauseTimeEnd(CalcDesireDate)
            PauseEndToday = SupportBeginToday.Date & " " & PauseEnd

            ' Strict bounds, so a due time exactly at pause begin or end is not moved.
            If PauseBeginToday < CalcDesireDate And CalcDesireDate < PauseEndToday Then
                ' Die CalcDesireDate liegt in der Pause ...
                CalcDesireDate = CDate(CalcDesireDate.ToString("d"))
                CalcDesireDate = CalcDesireDate & " " & PauseEnd
                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                    WriteLog("checkSupportTime DEBUG - Die ermittelte Fälligkeitszeit liegt in der Pause. Neue Zeit vom Ende der Pause: CalcDesireDate:[" & CalcDesireDate.ToString & "] ")
                End If
            End If
        End If

        ' 1.) Sind noch Minuten übrig geblieben? Wenn Ja, wurde die Zeit des "Tages(-ende)" 
        ' überschritten und es muss auf den Beginn der Supportzeit des nächsten Tages 
        ' gesetzt werden.
        ' 2.) Ist es ein Supporttag? ... Falls NEIN, ermittle passenden Wochentag

        Dim SupportMinutes As Integer = getSupportMinutesToday(CalcDesireDate)

        ' Zero keeps the date on today; only a negative value, past the day's end, moves it to the
        ' next day.
        If 0 > SupportMinutes Then
            ' Das Fälligkeitsende des Tages wurde überschritten, darum wird der 
            ' Termin auf den nächsten Tag gelegt und zwar an den Anfang der 
            ' Supportzeit

            CalcDesireDate = DateAdd(DateInterval.Day, 1, CalcDesireDate)
            CalcDesireDate = CDate(CalcDesireDate.ToString("d"))
            ' Start time is read again for the new weekday.
            SupportBegin = getSupportTimeStart(CalcDesireDate)
            CalcDesireDate = CalcDesireDate & " " & SupportBegin
            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                WriteLog("checkSupportTime DEBUG - Die ermittelte Fälligkeitszeit liegt NACH dem Beginn der Supportzeit, also wurde folgendes Datum neu ermittelt: CalcDesireDate:[" & CalcDesireDate.ToString & "] ")
            End If
        End If

        ' Prüfen ob das neu ermittelte Fälligkeitsdatum auf einen Supporttag fällt

        If Not IsSupportDay(CalcDesireDate) Then
            ' Der Tag ist nicht mehr OK. Datum neu Ermitteln
            ' Wechsle auf den nächsten Tag
            Dim Counter As Integer = 0
            ' Counter caps the search at 9 steps, more than a week, so flags that are never true
            ' still end the loop, and the last date tried is returned even though it is not a
            ' support day.
            While Not IsSupportDay(CalcDesireDate) And Counter < 9
                CalcDesireDate = DateAdd(DateInterval.Day, 1, CalcDesireDate)
                CalcDesireDate = CDate(CalcDesireDate.ToString("d"))
                SupportBegin = getSupportTimeStart(CalcDesireDate)
                ' Each step resets the time to that weekday's own support start, because start
                ' times can differ per weekday.
                CalcDesireDate = CalcDesireDate & " " & SupportBegin
                Counter += 1
                If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                    WriteLog("checkSupportTime DEBUG - Das ermittelte Fälligkeitsdatum ist KEIN Supporttag. Daher wurde das Datum auf den Beginn der Supportzeit des nächsten Tages gesetzt: [" & CalcDesireDate.ToString & "] ")
                End If
            End While
        End If


        Return CalcDesireDate
    End Function

    ''' <summary>
    ''' ESCALATION_START holds seven comma-separated times, Monday first. A list with fewer entries
    ''' throws, is logged, and "" is returned.
    ''' </summary>
    Public Function getSupportTimeStart(ByVal tmpDate As DateTime) As String
        ' Über ein Datum den Beginn der Supportzeit des Wochentages ermitteln

        Dim DEBUG_THIS_FUNCTION As Boolean = False

        Dim SupportDays As Array
        Dim WeekDay As Integer

        Try
            SupportDays = Split(ESCALATION_START, ",")

            ' DayOfWeek runs Sunday=0 to Saturday=6; settings lists start with Monday. Example:
            ' Sunday 0 becomes 6, Wednesday 3 becomes 2.
            WeekDay = tmpDate.DayOfWeek
            ' Der 1. Wochentag ist in den Einstellungen Montag und nicht Sonntag. Darauf Rücksicht nehmen!
            If DayOfWeek.Sunday = WeekDay Then
                WeekDay = 6
            Else
                WeekDay -= 1
            End If

            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                WriteLog("getSupportTimeStart DEBUG -  Date: [" & tmpDate.ToString & "] - DayOfWeek:[" & WeekDay.ToString & "] - Start [" & SupportDays(WeekDay).ToString & "]")
            End If
            Return SupportDays(WeekDay)
        Catch ex As Exception
            WriteLog("Fehler in <getSupportTimeStart>: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Pause length in minutes, e.g. "12:00" to "13:00" gives 60; 0 when no pause is set for that
    ''' weekday.
    ''' </summary>
    Public Function getPauseMinutes(ByVal tmpDate As DateTime) As Integer
        ' Über ein Datum ermitteln, wieviel Minuten die Pause des Tages beträgt?

        ' Ist die Pause nicht definiert, gib einfach eine "0" zurück

        Dim dummyDay As DateTime = CDate(tmpDate.ToString("d"))
        Dim PauseStart As String = getPauseTimeStart(tmpDate)

        If "" <> PauseStart Then
            Return DateDiff(DateInterval.Minute, CDate(dummyDay & " " & PauseStart), CDate(dummyDay & " " & getPauseTimeEnd(tmpDate)))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' An empty entry means the weekday has no pause; callers test for "" to skip pause handling,
    ''' and errors also return "".
    ''' </summary>
    Public Function getPauseTimeStart(ByVal tmpDate As DateTime) As String
        ' Über ein Datum den Beginn der Pause des Wochentages ermitteln

        Try
            Dim SupportDays() As String = Split(ESCALATION_STOP3, ",")
            Dim WeekDay As Integer

            WeekDay = tmpDate.DayOfWeek
            ' Der 1. Wochentag ist in den Einstellungen Montag und nicht Sonntag. Darauf Rücksicht nehmen!
            If DayOfWeek.Sunday = WeekDay Then
                WeekDay = 6
            Else
                WeekDay -= 1
            End If
            Return SupportDays(WeekDay)
        Catch ex As Exception
            WriteLog("Fehler in <getPauseTimeStart>: " & ex.Message)
        End Try
        Return ""
    End Function

    Public Function getPauseTimeEnd(ByVal tmpDate As DateTime) As String
        ' Über ein Datum das Ende der Pause des Wochentages ermitteln

        Try
            Dim SupportDays() As String = Split(ESCALATION_START3, ",")
            Dim WeekDay As Integer

            WeekDay = tmpDate.DayOfWeek
            ' Der 1. Wochentag ist in den Einstellungen Montag und nicht Sonntag. Darauf Rücksicht nehmen!
            If DayOfWeek.Sunday = WeekDay Then
                WeekDay = 6
            Else
                WeekDay -= 1
            End If
            Return SupportDays(WeekDay)
        Catch ex As Exception
            WriteLog("Fehler in <getPauseTimeStart>: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The flag text becomes Boolean through VB conversion, so "1" gives True and "0" gives False.
    ''' On an exception no Return is reached and False is returned.
    ''' </summary>
    Public Function IsSupportDay(ByVal tmpDate As DateTime) As Boolean
        ' Über ein Datum (nicht nicht "ToString("d") - nur Tag) ermitteln, ob es sich um einen 
        ' gültigen Supporttag handelt

        Dim DEBUG_THIS_FUNCTION As Boolean = True
        Dim SupportDays As Array
        Dim WeekDay As Integer

        Try
            SupportDays = Split(ESCALATION_DAYS, ",")

            WeekDay = tmpDate.DayOfWeek
            ' Der 1. Wochentag ist in den Einstellungen Montag und nicht Sonntag. Darauf Rücksicht nehmen!
            If DayOfWeek.Sunday = WeekDay Then
                WeekDay = 6
            Else
                WeekDay -= 1
            End If

            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                WriteLog("IsSupportDay DEBUG - Date: [" & tmpDate.ToString & "] - DayOfWeek:[" & WeekDay.ToString & "] - IstArbeitstag [" & SupportDays(WeekDay).ToString & "]")
            End If
            Return SupportDays(WeekDay)

        Catch ex As Exception
            WriteLog("Fehler in <IsSupportDay>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Minutes of support time left from tmpDate to the day's end, without the pause. Example:
    ''' 10:00, pause 12:00-13:00, end 17:00 gives 120 + 240 = 360. A negative result means the day's
    ''' end is already past; on an exception the function ends without Return and yields 0.
    ''' </summary>
    Public Function getSupportMinutesToday(ByVal tmpDate As DateTime) As Integer
        ' Über ein Datum ermitteln, wieviele Minuten von diesem Datum noch "verbraucht" werden 
        ' dürfen?

        ' 1. Schritt: Prüfen ob Pause ist und wenn ja, dann zurück liefern wie viele Minuten bis dahin
        ' 2. Schritt: Zurücksetzen der Zeit auf das Pausen Ende, wenn die Zeit vor oder in der Pause liegt
        ' 3. Schritt: Berechnen bis auf Tages-Ende

        Dim DEBUG_THIS_FUNCTION As Boolean = False
        Dim SupportDesTimeBuffer As DateTime

        Try
            Dim WeekDay As Integer
            Dim SupportEnd As String
            Dim PauseBegin As String
            Dim PauseEnd As String

            WeekDay = tmpDate.DayOfWeek
            ' Der 1. Wochentag ist in den Einstellungen Montag und nicht Sonntag. Darauf Rücksicht nehmen!
            If DayOfWeek.Sunday = WeekDay Then
                WeekDay = 6
            Else
                WeekDay -= 1
            End If

            SupportEnd = Split(ESCALATION_STOP, ",")(WeekDay)
            PauseEnd = Split(ESCALATION_START3, ",")(WeekDay)
            PauseBegin = Split(ESCALATION_STOP3, ",")(WeekDay)

            SupportDesTimeBuffer = tmpDate

            tmpDate = CDate(tmpDate.ToString("d"))

            ' Start + Ende für die Pause (Mittagessen, Rapport, etc.) des Tages ermitteln
            Dim pause_beginn As String = getPauseTimeStart(SupportDesTimeBuffer)

            Dim minuten_vor_der_Pause As Integer = 0

            If "" <> pause_beginn Then
                Dim pause_beginn_Heute As DateTime = CDate(tmpDate & " " & pause_beginn)
                Dim pause_end_Heute As DateTime = CDate(tmpDate & " " & getPauseTimeEnd(SupportDesTimeBuffer))

                ' Compare returns 1 when the pause starts later than the due time; the minutes up
                ' to the pause are kept, and counting goes on from the pause end.
                If 1 = DateTime.Compare(pause_beginn_Heute, SupportDesTimeBuffer) Then
                    ' Das "Fälligkeitsdatum" liegt VOR der definierten Pausenzeit. Die Minuten bis zur 
                    ' Pause werden gemerkt und weiter wird ab dem Ende der Pause gerechnet.
                    minuten_vor_der_Pause = DateDiff(DateInterval.Minute, SupportDesTimeBuffer, pause_beginn_Heute)
                    SupportDesTimeBuffer = pause_end_Heute
                End If

                ' Strict bounds, so after the move above this test is false, since the pause end
                ' is not earlier than itself.
                If -1 = DateTime.Compare(pause_beginn_Heute, SupportDesTimeBuffer) And -1 = DateTime.Compare(SupportDesTimeBuffer, pause_end_Heute) Then
                    ' Wenn die "Fälligkeit" WÄHREND der Pause liegt!
                    SupportDesTimeBuffer = pause_end_Heute
                End If
            End If

            Dim CalcDateSupportsDayDate As DateTime = CDate(tmpDate & " " & SupportEnd)

            ' DateDiff with Minute counts minute boundaries crossed, not rounded elapsed time.
            Dim SupportMinutes As Integer = DateDiff(DateInterval.Minute, SupportDesTimeBuffer, CalcDateSupportsDayDate)


            If DEBUG_MODE And DEBUG_THIS_FUNCTION Then
                WriteLog("getSupportMinutesToday DEBUG -  Date: [" & tmpDate.ToString & "] - vor der Pause [" & minuten_vor_der_Pause & "] Nach der Pause [" & SupportMinutes & "] => [" & SupportMinutes + minuten_vor_der_Pause & "] ")
            End If
            SupportMinutes += minuten_vor_der_Pause

            Return SupportMinutes
        Catch ex As Exception
            WriteLog("Fehler in <getSupportMinutesToday>: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns "minutes,days" with hours folded into minutes. Example: 30 minutes, 2 hours, 1 day
    ''' gives "150,1". A null column counts as 0; when no row exists, reading a column throws and ""
    ''' is returned.
    ''' </summary>
    Public Function getDesireTime4CatID(ByVal CatID As Integer) As String
        ' Standard - Return - Spanne für diese Serviceaufgabe
        Dim tmpMinutes As Integer = 0
        Dim tmpDays As Integer = 0
        Dim tmpValue As String = ""

        Dim command As New OleDbCommand
        Dim sqlReader As OleDbDataReader = Nothing

        Try
            ' CatID is an Integer, so only digits are added to the query text.
            Dim sql As String = "SELECT DESIRETIME_Minutes, DESIRETIME_Hours, DESIRETIME_Days FROM hm_Categories WHERE ID = " & CatID.ToString

            Dim sqlCommand As New OleDbCommand(sql, sqlConn)
            sqlReader = sqlCommand.ExecuteReader(CommandBehavior.SingleRow)
            sqlReader.Read()

            If Not (IsDBNull(sqlReader("DESIRETIME_Minutes"))) Then
                tmpMinutes = sqlReader("DESIRETIME_Minutes")
            End If
            If Not (IsDBNull(sqlReader("DESIRETIME_Hours"))) Then
                tmpMinutes += CInt(sqlReader("DESIRETIME_Hours")) * 60
            End If
            If Not (IsDBNull(sqlReader("DESIRETIME_Days"))) Then
                tmpDays = sqlReader("DESIRETIME_Days")
            End If

            tmpValue = tmpMinutes.ToString & "," & tmpDays.ToString

            If DEBUG_MODE Then
                WriteLog(" DEBUG  <getDesireTime4CatID> DEBUG - DesireTime: " & tmpValue.ToString)
            End If

            sqlReader.Close()
            sqlCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <getDesireTime4CatID>: " & ex.Message)
            If sqlReader IsNot Nothing Then sqlReader.Close()
        End Try

        Return tmpValue
    End Function

    ''' <summary>
    ''' Returns the configured reply subject, or REPLY_SUBJECT_DEFAULT when there is no row, the
    ''' value is null, or the query fails.
    ''' </summary>
    Public Function getReplaySubject() As String
        Dim command As New OleDbCommand
        Try
            Dim SQL As String = "SELECT Configuration FROM hm_configuration WHERE ConfigurationName = 'ReplySubject'"

            Dim SQLCommand As New OleDbCommand(SQL, sqlConn)
            Dim SQLReader As OleDbDataReader = SQLCommand.ExecuteReader(CommandBehavior.SingleRow)
            SQLReader.Read()

            If SQLReader.HasRows Then
                If Not (IsDBNull(SQLReader("Configuration"))) Then
                    ' Assigning to the function name sets the value returned at the end.
                    getReplaySubject = CType(SQLReader("Configuration"), String)
                Else
                    ' Neutral reply
                    getReplaySubject = REPLY_SUBJECT_DEFAULT
                End If
            Else
                ' Neutral reply
                getReplaySubject = REPLY_SUBJECT_DEFAULT
            End If
            SQLReader.Close()
            SQLCommand.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <getReplaySubject>: " & ex.Message)
            getReplaySubject = REPLY_SUBJECT_DEFAULT
        End Try
        Return getReplaySubject
    End Function

#End Region

End Module
