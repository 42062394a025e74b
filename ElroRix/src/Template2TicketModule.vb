''' <summary>
''' Each service round turns active ticket templates whose schedule falls in the current minute into
''' real tickets. CreateTicketsFromTemplates opens the shared sqlConn and loads every active
''' template into a fixed string grid through GetListOfTemplates, with one row per template and
''' fixed column positions. It then picks one time check per RepeatMode and collects a
''' newTicketClass for each row that is due. After the scan it creates each ticket with
''' createHMTicketFromTemplate and stamps LastCreation, which drives the next round's due values.
''' createHMTicketFromTemplate inserts the ticket row, copies the template's groups, supporters,
''' assets, interests, attachments and field values, writes the history entry, a recipient message
''' and mails. All helpers work on the one shared connection, which must be open before they run and
''' is closed at the end of the round.
''' </summary>
Module Template2TicketModule

    ''' <summary>
    ''' Upper bound, not a count. New String(300, 30) allocates indexes 0..300, so a grid holds 301
    ''' template rows.
    ''' </summary>
    Public Const MAX_TEMPLATES_NUMBER As Integer = 300
    ''' <summary>
    ''' Also an upper bound, so each row has columns 0..30. Column 30 itself holds MandantenID,
    ''' which is why the constant is used as an index in the reader and the creator.
    ''' </summary>
    Public Const MAX_COLUMNS_NUMBER As Integer = 30

    ''' <summary>
    ''' Reset to 0 at the start of each round. GetListOfTemplates then sets it to the index of the
    ''' last filled row, so 5 templates give 4. If no row was read, it keeps the 0 from the reset.
    ''' </summary>
    Public INDEX_REAL As Integer

    ''' <summary>
    ''' Runs in two phases. The scan phase decides, against one fixed timestamp, which templates are
    ''' due and builds their tickets in memory. The create phase writes them to the database one by
    ''' one. LastCreation is updated only for tickets whose creation succeeded.
    ''' </summary>
    Sub CreateTicketsFromTemplates()

        Dim i As Integer
        ' This allocation is replaced by the clone returned from GetListOfTemplates. Rows past the
        ' last template stay Nothing.
        Dim templates As String(,) = New String(MAX_TEMPLATES_NUMBER, MAX_COLUMNS_NUMBER) {}
        Dim RepeatMode As Integer
        Dim createTicket As Boolean

        ' Captured once per round, so every template is compared with the same minute even if the
        ' loop or logging takes several seconds.
        Dim nowForCreation As DateTime

        'Class für die Übergabe der neuen Ticketdaten
        Dim newTickets As newTicketClass() = New newTicketClass(1000) {}

        'Die Ermittlung der Ticketdaten
        Dim index_newTickets As Integer

        ' Any exception in the round is caught below. The connection is then closed on that path
        ' too, and tickets not yet created in this round are skipped.
        Try
            'Für das Servicemodul um im DEBUG_MODE zu sehen wie lange
            StartzeitDerServiceRunde = DateTime.Now()

            If DEBUG_MODE Then
                WriteLog(" INFO - Verbindung mit dem SQL-Server wird hergestellt ...")
            End If
            ' The round only runs when the connection helper reports success. Otherwise it only
            ' logs the failure and closes again.
            If sqlClientModule.CreateSQLConnection Then

                ' Cleared before GetListOfTemplates runs, so an empty result leaves 0 rather than
                ' last round's value.
                INDEX_REAL = 0

                index_newTickets = 0

                'Liste mit den aktiven Vorlagen abrufen
                templates = GetListOfTemplates().Clone

                ' Minute precision matters: the time checks below compare hour and minute only, so
                ' a round has to run inside the configured minute to match.
                nowForCreation = Now()

                ' Walks all 301 rows, including unfilled ones. Their Nothing in column 9 converts
                ' to 0 when assigned to the Integer RepeatMode, so the test below skips them.
                For i = templates.GetLowerBound(0) To templates.GetUpperBound(0)

                    'Wiederholungstyp setzen
                    RepeatMode = templates(i, 9)
                    ' The query already returns only RepeatMode > 0, so this test mainly filters
                    ' out the empty grid rows.
                    If RepeatMode > 0 Then

                        'RepeatModes {1:Einmalig,2:Taeglich,3:Woechentlich,4:Monatlich,5:JAehrlich,6:Alle X Tage}
                        createTicket = False

                        ' Doubles as a map of the grid columns that GetListOfTemplates fills.
                        ' These ToString calls are reached only for filled rows, because empty
                        ' rows fail the RepeatMode test above.
                        If DEBUG_MODE Then
                            WriteLog(" DEBUG - Element mit ID#0 (TicketTemplateID):[" & templates(i, 0).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#1 (ShortDescr):[" & templates(i, 1).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#4 (SupporterID):[" & templates(i, 4).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#8 (CreateUserID):[" & templates(i, 8).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#9 (RepeatMode):[" & templates(i, 9).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#10 (DaysOfWeek):[" & templates(i, 10).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#11 (DayOfMonth):[" & templates(i, 11).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#12 (StartTimePoint):[" & templates(i, 12).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#13 (OnetimePoint):[" & templates(i, 13).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#15 (MonthOfYear):[" & templates(i, 15).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#16 (ContactID):[" & templates(i, 16).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#17 (NextCreation):[" & templates(i, 17).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#19 (TicketTypeID):[" & templates(i, 19).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#30 (MandantenID):[" & templates(i, MAX_COLUMNS_NUMBER).ToString & "]")

                            WriteLog(" DEBUG - Element mit ID#20 (NextCreationOneTime):[" & templates(i, 20).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#21 (NextCreationDay):[" & templates(i, 21).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#22 (NextCreationWeek):[" & templates(i, 22).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#23 (NextCreationMonth):[" & templates(i, 23).ToString & "]")
                            WriteLog(" DEBUG - Element mit ID#24 (NextCreationYear):[" & templates(i, 24).ToString & "]")
                        End If

                        ' The Integer is compared with string literals through late-bound
                        ' conversion, so RepeatMode 3 matches "3". Each case reads different
                        ' columns: 13 for once; 12 for the time of day; 10 for weekdays; 11 for
                        ' day; 15 for month; 17 for every-X-days.
                        Select Case RepeatMode
                            Case "1"
                                ' Column 13 is the one-time point, parsed as a full date and time.
                                createTicket = checkTimePointOnce(templates(i, 13), nowForCreation)
                            Case "2"
                                createTicket = checkTimePointDaily(templates(i, 12), nowForCreation)
                            Case "3"
                                ' Column 10 is the weekday list. It is matched by digit against
                                ' the current weekday inside checkTimePointWeekly.
                                createTicket = checkTimePointWeekly(templates(i, 12), templates(i, 10), nowForCreation)
                            Case "4"
                                ' Column 11 is the day of month. "99" stands for the last day of
                                ' the current month.
                                createTicket = checkTimePointMonthly(templates(i, 12), templates(i, 11), nowForCreation)

                            Case "5"
                                ' The yearly case reuses the DayOfMonth column (11) together with
                                ' MonthOfYear (15).
                                createTicket = checkTimePointYearly(templates(i, 12), templates(i, 11), templates(i, 15), nowForCreation)
                            Case "6"
                                ' Column 17 is NextCreation. The query computes it as the time
                                ' left until LastCreation plus RepeatDays, in minutes on SQL
                                ' Server and in seconds on Oracle. Only its sign is used here.
                                createTicket = checkTimePointEveryXDays(templates(i, 17))
                            Case Else
                                ' createTicket stays False, so a template with an unknown mode is
                                ' skipped every round and logged each time.
                                WriteLog(" FEHLER - Für das Tickettemplate mit ID=[" & templates(i, 0).ToString & "] wurde ein fehlerhaftes RepeateMode=[" & RepeatMode.ToString & "] gesetzt !")
                        End Select

                        If createTicket Then
                            ' A fresh object per due template, so each list entry carries its own
                            ' data into the create phase.
                            Dim newTicket = New newTicketClass

                            'Aus derDB die passende DesireDate fuer den CreationTime holen

                            ''ReminderZeit (die DesireDate) neu berechnen

                            newTicket.ticketDesireDate = getGermanyTime(getDesireWorktime(templates(i, 5), templates(i, 6), nowForCreation))
                            ' Grid strings are converted implicitly to the ticket's fields. A
                            ' non-numeric value here throws and ends the whole round via the outer
                            ' Catch.
                            newTicket.ticketCategory1ID = templates(i, 5)
                            newTicket.ticketCategory2ID = templates(i, 6)
                            newTicket.ticketLongText = templates(i, 2)
                            newTicket.ticketShortText = templates(i, 1)
                            newTicket.ticketSupporterID = templates(i, 4)
                            newTicket.ticketCreateUserID = templates(i, 8)
                            newTicket.ticketGroupID = templates(i, 3)
                            newTicket.ticketPrioID = templates(i, 7)
                            ' The unique ID is drawn now, during the scan, not when the row is
                            ' later inserted.
                            newTicket.ticketUniqID = sqlClientModule.GetUniqueID
                            newTicket.ticketIsSerial = templates(i, 14)
                            newTicket.ticketContactID = templates(i, 16)
                            newTicket.FormularID = templates(i, 18)
                            newTicket.TicketTemplateID = templates(i, 0)
                            newTicket.TicketTypeID = templates(i, 19)
                            ' Val, unlike the implicit conversions above, never throws. It reads
                            ' the leading number and stops, so "3x" gives 3, and "" or Nothing
                            ' gives 0.
                            newTicket.IncidentImpactID = Val(templates(i, 28))
                            newTicket.IncidentUrgencyID = Val(templates(i, 29))
                            newTicket.MandantenID = Val(templates(i, MAX_COLUMNS_NUMBER))

                            ' The list has 1001 slots (0..1000) and receives at most one entry per
                            ' grid row, of which there are 301, so the index stays in range.
                            newTickets(index_newTickets) = newTicket
                            WriteLog(" INFO - Ein Ticket aus der Vorlage [" & templates(i, 1).ToString & "(TemplateID: " & templates(i, 0).ToString & " )] soll erstellt werden.")
                            index_newTickets = index_newTickets + 1
                        End If

                    End If
                Next

                'Jedes neue Ticket der Reihe nach erzeugen
                If index_newTickets > 0 Then

                    ' Tickets are created in grid order, and each is independent of the others'
                    ' success.
                    For i = 0 To (index_newTickets - 1)

                        ' A True result means the ticket row and its history entry exist. Mail or
                        ' link failures inside do not turn it False.
                        If createHMTicketFromTemplate(newTickets(i)) Then
                            WriteLog(" INFO - Das Ticket wurde erfolgreich aus dem Template erstellt.")

                            ' Stamping LastCreation pushes the template's NextCreation values
                            ' positive for the next round. A failed creation leaves it unchanged,
                            ' so an every-X-days template is tried again next round.
                            UpdateLastCreation(newTickets(i).TicketTemplateID)
                        Else
                            WriteLog("Fehler in <CreateTicketsFromTemplates>: - Das Ticket wurde nicht erstellt.")
                        End If
                    Next
                End If
            Else
                ' No templates are read in this case, and the close below still runs.
                WriteLog("Fehler in <CreateTicketsFromTemplates>: Die Verbindung zum DB-Server konnte nicht hergestellt werden!")
            End If

            ' Closes on the normal path. The Catch closes on the error path, so the connection
            ' never stays open between rounds.
            sqlClientModule.CloseSQLConnection
        Catch ex As Exception
            WriteLog("Fehler in <CreateTicketsFromTemplates>: " & ex.Message)
            sqlClientModule.CloseSQLConnection
        End Try
    End Sub

    ''' <summary>
    ''' Fires only when year, month, day, hour and minute all equal nowDate, so seconds are ignored.
    ''' A point at 08:30 matches any round started between 08:30:00 and 08:30:59 on that day and
    ''' never again.
    ''' </summary>
    Private Function checkTimePointOnce(ByVal time2check As String, ByVal nowDate As Date) As Boolean

        Dim returnValue As Boolean
        Dim time2checkDate As Date

        returnValue = False
        Try

            'Check time2check and actualTime in entire and not NULL
            If Not time2check = "" Then
                'Convert one to other DataTypes
                time2checkDate = time2check
                ' The string-to-Date conversion on the line before uses the current culture's
                ' parsing. An unparsable value throws and is logged below as False.
                If time2checkDate.Year = nowDate.Year Then
                    If time2checkDate.Month = nowDate.Month Then
                        If time2checkDate.Day = nowDate.Day Then
                            If time2checkDate.Hour = nowDate.Hour Then
                                If time2checkDate.Minute = nowDate.Minute Then
                                    returnValue = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Conversion errors end here, so a bad template only skips itself and the round
            ' continues.
            WriteLog("Fehler in <checkTimePointOnce>: " & ex.Message)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' time2check is "HH:MM". Split on ":" gives hour and minute, and only the first two parts are
    ''' read, so "08:30:00" also works. Example: "08:30" gives {"08","30"}, and CInt("08") = 8 is
    ''' compared with nowDate.Hour.
    ''' </summary>
    Private Function checkTimePointDaily(ByVal time2check As String, ByVal nowDate As Date) As Boolean

        Dim returnValue As Boolean
        Dim time2checkArray As String()

        returnValue = False

        Try

            'Check time2check and actualTime in entire and not NULL
            If (Not (time2check = "") Or Not IsDBNull(time2check)) And time2check.IndexOf(":") >= 1 Then
                'Convert one to other DataTypes
                time2checkArray = time2check.Split(":")

                ' A value without a minute part, such as "8:", gives an empty second element.
                ' CInt("") throws and is logged as False.
                If CInt(time2checkArray(0)) = nowDate.Hour Then
                    If CInt(time2checkArray(1)) = nowDate.Minute Then
                        returnValue = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any parse error yields False, so the template is simply not due this round.
            WriteLog("Fehler in <checkTimePointDaily>: " & ex.Message)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Same hour and minute test as the daily check, plus a weekday filter read from the template's
    ''' DaysOfWeek text.
    ''' </summary>
    Private Function checkTimePointWeekly(ByVal time2check As String, ByVal daysOfWeek As String, ByVal nowDate As Date) As Boolean
        Dim returnValue As Boolean
        Dim time2checkArray As String()

        returnValue = False

        Try

            'Check time2check and actualTime in entire and not NULL
            If (Not (time2check = "") Or Not IsDBNull(time2check)) And (Not (daysOfWeek = "") Or Not IsDBNull(daysOfWeek)) And time2check.IndexOf(":") >= 1 Then
                'Convert one to other DataTypes
                time2checkArray = time2check.Split(":")

                ' Assigning the DayOfWeek enum to a String gives its number, Sunday 0 through
                ' Saturday 6, not the day name.
                Dim strDayOfWeek As String = nowDate.DayOfWeek

                ' A plain substring test on that digit. DaysOfWeek "1,3,5" fires on Monday,
                ' Wednesday and Friday. Any character matching the digit counts, separators
                ' included.
                If (daysOfWeek.IndexOf(strDayOfWeek)) >= 0 Then
                    If CInt(time2checkArray(0)) = nowDate.Hour Then
                        If CInt(time2checkArray(1)) = nowDate.Minute Then
                            returnValue = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' As in the other checks, errors are logged and the template is treated as not due.
            WriteLog("Fehler in <checkTimePointWeekly>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Day-of-month schedule. The special value "99" is resolved per month before the comparison,
    ''' so it means the last day.
    ''' </summary>
    Private Function checkTimePointMonthly(ByVal time2check As String, ByVal dayOfMonth As String, ByVal nowDate As Date) As Boolean
        Dim returnValue As Boolean
        Dim time2checkArray As String()

        returnValue = False

        Try

            'Check time2check and actualTime in entire and not NULL
            If dayOfMonth = "99" Then
                ' Example: in a 30-day month "99" becomes "30", and in a leap-year February it
                ' becomes "29". The replacement affects only this call's local copy.
                dayOfMonth = Date.DaysInMonth(nowDate.Year, nowDate.Month).ToString
                If DEBUG_MODE Then WriteLog("DEBUG <checkTimePointMonthly>- Der Ausführungstag wurde auf den letzten des Monats festgelegt [" & Date.DaysInMonth(nowDate.Year, nowDate.Month).ToString & "]", True)
            End If
            If (Not (time2check = "") Or Not IsDBNull(time2check)) And (Not (dayOfMonth = "") Or Not IsDBNull(dayOfMonth)) And time2check.IndexOf(":") >= 1 Then
                'Convert one to other DataTypes
                time2checkArray = time2check.Split(":")

                ' A fixed day is compared literally, so 31 only fires in months that have 31 days.
                ' Use "99" for the last day of every month.
                If CInt(dayOfMonth) = nowDate.Day Then
                    If CInt(time2checkArray(0)) = nowDate.Hour Then
                        If CInt(time2checkArray(1)) = nowDate.Minute Then
                            returnValue = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A non-numeric day or time string lands here and the template is skipped this round.
            WriteLog("Fehler in <checkTimePointMonthly>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Month, day, hour and minute must all match. Day and month are compared as plain numbers: the
    ''' "99" last-day substitution of the monthly check is not applied here.
    ''' </summary>
    Private Function checkTimePointYearly(ByVal time2check As String, ByVal dayOfMonth As String, ByVal MonthOfYear As String, ByVal nowDate As Date) As Boolean


        Dim returnValue As Boolean
        Dim time2checkArray As String()

        returnValue = False

        Try

            'Check time2check and actualTime in entirely and not NULL
            If (Not (time2check = "") Or Not IsDBNull(time2check)) And (Not (MonthOfYear = "") Or Not IsDBNull(MonthOfYear)) And (Not (dayOfMonth = "") Or Not IsDBNull(dayOfMonth)) And time2check.IndexOf(":") >= 1 Then
                'Convert one to other DataTypes
                time2checkArray = time2check.Split(":")

                ' MonthOfYear comes from grid column 15, 1 to 12, against nowDate.Month.
                If CInt(MonthOfYear) = nowDate.Month Then
                    If CInt(dayOfMonth) = nowDate.Day Then
                        If CInt(time2checkArray(0)) = nowDate.Hour Then
                            If CInt(time2checkArray(1)) = nowDate.Minute Then
                                returnValue = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and yield False, as in the sibling checks.
            WriteLog("Fehler in <checkTimePointYearly>: " & ex.Message)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Due once NextCreation is zero or negative, that is, when LastCreation plus RepeatDays lies
    ''' at or before now. It stays due every round until UpdateLastCreation moves LastCreation
    ''' forward.
    ''' </summary>
    Private Function checkTimePointEveryXDays(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try


            ' The grid string is converted to Integer at the call, with rounding, so an Oracle
            ' value such as "-12.345" arrives as -12.
            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointEveryXDays>: " & ex.Message)
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Same zero-or-negative rule as checkTimePointEveryXDays. EventName only adds to the log text.
    ''' </summary>
    Private Function checkTimePoint(ByVal NextCreation As Integer, ByVal EventName As String, ByVal ContactName As String, ByVal ContactEmail As String, ByVal Title As String) As Boolean

        Dim returnValue As Boolean

        returnValue = False
        Try
            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception

            WriteLog("Fehler in checkTimePoint" & EventName & ": " & ex.Message)

        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Shares the zero-or-negative rule with checkTimePointEveryXDays, for a remaining-time value
    ''' given as an Integer.
    ''' </summary>
    Private Function checkTimePointOnceNew(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try
            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointOnceNew>: " & ex.Message)
        End Try
        Return returnValue

    End Function
    ''' <summary>
    ''' Same zero-or-negative rule as above.
    ''' </summary>
    Private Function checkTimePointDailyNew(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try
            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointEveryXDays>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Same zero-or-negative rule as above.
    ''' </summary>
    Private Function checkTimePointWeeklyNew(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try
            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointEveryXDays>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Same zero-or-negative rule as above.
    ''' </summary>
    Private Function checkTimePointMonthlyNew(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try

            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointEveryXDays>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Same zero-or-negative rule as above.
    ''' </summary>
    Private Function checkTimePointYearlyNew(ByVal NextCreation As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = False
        Try

            If 0 >= NextCreation Then
                returnValue = True
            End If
        Catch ex As Exception
            WriteLog("Fehler in <checkTimePointEveryXDays>: " & ex.Message)
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Sets LastCreation to the database server's current time, which the next GetListOfTemplates
    ''' uses to compute every NextCreation column.
    ''' </summary>
    Public Function UpdateLastCreation(ByVal TicketTemplateID As Integer) As Boolean

        Dim returnValue As Boolean = False
        Dim SQLCmd As String

        SQLCmd = ""

        Try
            ' With an ID of 0 or less, SQLCmd stays "". Running an empty OleDb command throws, so
            ' the result is False with a logged error.
            If 0 < TicketTemplateID Then
                ' DB_TYPE "oci8" selects Oracle syntax (SYSDATE). Any other value gets the SQL
                ' Server form (GetDate()).
                If DB_TYPE = "oci8" Then
                    SQLCmd = "UPDATE hm_TicketTemplate SET LastCreation = SYSDATE WHERE TicketTemplateID = " & TicketTemplateID.ToString
                Else
                    SQLCmd = "UPDATE hm_TicketTemplate SET LastCreation =  GetDate() WHERE TicketTemplateID = " & TicketTemplateID.ToString
                End If
            End If

            Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(SQLCmd, sqlConn)
            cmd.ExecuteNonQuery()

            ' True as soon as the statement runs, even if no template row matched the ID.
            returnValue = True

            cmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <UpdateLastCreation>: " & ex.Message)

        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Returns a 301 x 31 string grid. Rows 0..count-1 hold templates in reader order, and the rest
    ''' stay Nothing. The query is chosen by database type and by whether form tables exist, giving
    ''' four variants that expose the same computed column names.
    ''' </summary>
    Function GetListOfTemplates() As Array
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim templates As String(,)
        templates = New String(MAX_TEMPLATES_NUMBER, MAX_COLUMNS_NUMBER) {}
        Dim count As Integer
        Dim formWizzardTables As Boolean
        formWizzardTables = False
        count = 0

        Try
            ' Decides whether FormID can be joined in. Without form tables, column 18 is filled
            ' with 0 instead.
            formWizzardTables = exisitFormWizardTables()
            If formWizzardTables Then

                If DB_TYPE = "oci8" Then
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG <GetListOfTemplates> Abfrage mit Oracle MIT FormularWizard")
                    End If
                    ' Oracle date differences are in days. ×24×60 gives minutes for the
                    ' NextCreation* columns, and ×24×60×60 gives seconds for NextCreation.
                    ' Example: if LastCreation + 1 lies 90 minutes ahead, NextCreationDay is 90,
                    ' and it turns negative once that point passes.
                    strSQL = "SELECT hm_TicketTemplate.*, ROUND(((hm_TicketTemplate.LastCreation + hm_TicketTemplate.RepeatDays) - SYSDATE ) * 24 * 60 * 60, 3) AS NextCreation, hm_Contacts.name ContactName, hm_Contacts.email ContactEmail, ROUND((hm_TicketTemplate.OneTimePoint - SYSDATE) * 24 * 60) AS NextCreationOneTime, ROUND((hm_TicketTemplate.LastCreation + 1 - SYSDATE) * 24 * 60) AS NextCreationDay, ROUND((hm_TicketTemplate.LastCreation + 7 - SYSDATE) * 24 * 60) AS NextCreationWeek, ROUND((ADD_MONTHS(hm_TicketTemplate.LastCreation, 1) - SYSDATE) * 24 * 60) AS NextCreationMonth, ROUND((ADD_MONTHS(hm_TicketTemplate.LastCreation, 12) - SYSDATE) * 24 * 60) AS NextCreationYear, CF.FormID  FROM hm_TicketTemplate LEFT JOIN hm_CategoryForms CF ON CF.TicketTemplateID = hm_TicketTemplate.TicketTemplateID LEFT JOIN hm_Contacts ON hm_Contacts.contact_id = hm_TicketTemplate.ContactID WHERE  isActive = 1 AND RepeatMode > 0"
                Else
                    ' SQL Server variant. DATEDIFF(mi, now, target) is positive while the target
                    ' is ahead. FormID comes from a LEFT JOIN, so it is NULL when the template has
                    ' no form.
                    strSQL = "SELECT CF.FormID, hm_TicketTemplate.*, hm_Contacts.name ContactName, hm_Contacts.email ContactEmail, (DATEDiff(mi, GetDate(), hm_TicketTemplate.OneTimePoint )) AS  NextCreationOneTime, (DATEDiff(mi, GetDate(), DateAdd(d, hm_TicketTemplate.RepeatDays, hm_TicketTemplate.LastCreation)) ) AS  NextCreation, ( DATEDiff(mi, GetDate(), DateAdd(day, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationDay, ( DATEDiff(mi, GetDate(), DateAdd(week, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationWeek,  ( DATEDiff(mi, GetDate(), DateAdd(month, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationMonth, ( DATEDiff(mi, GetDate(), DateAdd(year, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationYear FROM hm_TicketTemplate LEFT JOIN hm_CategoryForms CF ON CF.TicketTemplateID = hm_TicketTemplate.TicketTemplateID LEFT JOIN hm_Contacts ON hm_Contacts.contact_id = hm_TicketTemplate.ContactID WHERE isActive = 1 AND RepeatMode > 0"
                End If
            Else
                If DB_TYPE = "oci8" Then
                    If DEBUG_MODE Then
                        WriteLog(" DEBUG <GetListOfTemplates> Abfrage mit Oracle OHNE FormularWizard")
                    End If
                    strSQL = "SELECT hm_TicketTemplate.*,ROUND(((hm_TicketTemplate.LastCreation + hm_TicketTemplate.RepeatDays) - SYSDATE ) * 24 * 60 * 60, 3) AS NextCreation, hm_Contacts.name ContactName, hm_Contacts.email ContactEmail, ROUND((hm_TicketTemplate.OneTimePoint - SYSDATE) * 24 * 60) AS NextCreationOneTime, ROUND((hm_TicketTemplate.LastCreation + 1 - SYSDATE) * 24 * 60) AS NextCreationDay, ROUND((hm_TicketTemplate.LastCreation + 7 - SYSDATE) * 24 * 60) AS NextCreationWeek, ROUND((ADD_MONTHS(hm_TicketTemplate.LastCreation, 1) - SYSDATE) * 24 * 60) AS NextCreationMonth, ROUND((ADD_MONTHS(hm_TicketTemplate.LastCreation, 12) - SYSDATE) * 24 * 60) AS NextCreationYear FROM hm_TicketTemplate LEFT JOIN hm_Contacts ON hm_Contacts.contact_id = hm_TicketTemplate.ContactID WHERE  isActive = 1 AND RepeatMode > 0"
                Else
                    strSQL = "SELECT hm_TicketTemplate.*, hm_Contacts.name ContactName, hm_Contacts.email ContactEmail, (DATEDiff(mi, GetDate(), hm_TicketTemplate.OneTimePoint )) AS  NextCreationOneTime, (DATEDiff(mi, GetDate(), DateAdd(d, hm_TicketTemplate.RepeatDays, hm_TicketTemplate.LastCreation)) ) AS  NextCreation, ( DATEDiff(mi, GetDate(), DateAdd(day, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationDay, ( DATEDiff(mi, GetDate(), DateAdd(week, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationWeek, ( DATEDiff(mi, GetDate(), DateAdd(month, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationMonth, ( DATEDiff(mi, GetDate(), DateAdd(year, 1, hm_TicketTemplate.LastCreation)) ) AS  NextCreationYear FROM hm_TicketTemplate LEFT JOIN hm_Contacts ON hm_Contacts.contact_id = hm_TicketTemplate.ContactID WHERE  isActive = 1 AND RepeatMode > 0"
                End If
            End If

            If DEBUG_MODE Then
                WriteLog(" DEBUG <GetListOfTemplates> CMD:[" & strSQL & "]")
            End If
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            ' Without rows, the grid is returned empty and count stays 0.
            If resultSet.HasRows Then
                While resultSet.Read()

                    ' Rows without a TicketTemplateID are neither stored nor counted, so the
                    ' filled rows stay contiguous.
                    If Not IsDBNull(resultSet.Item("TicketTemplateID")) Then
                        ' Every value lands in the grid as a string, and readers convert it back
                        ' when used. The column number is the contract with
                        ' CreateTicketsFromTemplates.
                        templates(count, 0) = CheckNullNumber(resultSet.Item("TicketTemplateID").ToString())
                        templates(count, 1) = CheckNullString(resultSet.Item("ShortDescr"))
                        templates(count, 2) = CheckNullString(resultSet.Item("LongDescr"))
                        templates(count, 3) = CheckNullNumber(resultSet.Item("GroupID"))
                        templates(count, 4) = CheckNullNumber(resultSet.Item("SupporterID"))
                        templates(count, 5) = CheckNullNumber(resultSet.Item("Category1ID"))
                        templates(count, 6) = CheckNullNumber(resultSet.Item("Category2ID"))
                        templates(count, 7) = CheckNullNumber(resultSet.Item("PrioID"))
                        templates(count, 8) = CheckNullNumber(resultSet.Item("CreateUserID"))
                        templates(count, 9) = CheckNullNumber(resultSet.Item("RepeatMode"))
                        templates(count, 10) = CheckNullString(resultSet.Item("DaysOfWeek"))
                        templates(count, 11) = CheckNullString(resultSet.Item("DayOfMonth"))
                        templates(count, 12) = CheckNullString(resultSet.Item("StartTimePoint"))
                        templates(count, 13) = CheckNullString(resultSet.Item("OnetimePoint"))
                        templates(count, 14) = CheckNullNumber(resultSet.Item("SerialTicket"))
                        templates(count, 15) = CheckNullNumber(resultSet.Item("MonthOfYear"))
                        templates(count, 16) = CheckNullNumber(resultSet.Item("ContactID"))
                        ' Column 17 feeds the every-X-days check. Its unit differs by database:
                        ' minutes on SQL Server, seconds on Oracle.
                        templates(count, 17) = CheckNullNumber(resultSet.Item("NextCreation"))

                        'Neue Auswertung für das Auslösen
                        templates(count, 20) = CheckNullNumber(resultSet.Item("NextCreationOneTime"))
                        ' Columns 21–24 hold minutes until one day, one week, one month or one
                        ' year after LastCreation.
                        templates(count, 21) = CheckNullNumber(resultSet.Item("NextCreationDay"))
                        templates(count, 22) = CheckNullNumber(resultSet.Item("NextCreationWeek"))
                        templates(count, 23) = CheckNullNumber(resultSet.Item("NextCreationMonth"))
                        templates(count, 24) = CheckNullNumber(resultSet.Item("NextCreationYear"))
                        templates(count, 25) = CheckNullString(resultSet.Item("ContactName"))
                        templates(count, 26) = CheckNullString(resultSet.Item("ContactEmail"))
                        ' Columns 25–27 come from the contact join and the template's title.
                        templates(count, 27) = CheckNullString(resultSet.Item("title"))

                        templates(count, 28) = CheckNullNumber(resultSet.Item("IncidentImpactID"))
                        templates(count, 29) = CheckNullNumber(resultSet.Item("IncidentUrgencyID"))

                        ' MandantenID is stored in the last column, index 30.
                        templates(count, MAX_COLUMNS_NUMBER) = CheckNullNumber(resultSet.Item("MandantenID"))

                        ' FormID exists only in the joined query variants. Reading it from the
                        ' others would throw, so a constant 0 is stored.
                        If formWizzardTables Then
                            templates(count, 18) = CheckNullNumber(resultSet.Item("FormID"))
                        Else
                            templates(count, 18) = 0
                        End If
                        ' Column 19 holds the template's TypeID, later used as the ticket's
                        ' TicketTypeID.
                        templates(count, 19) = CheckNullNumber(resultSet.Item("TypeID"))

                        ' A template without a contact gets DEFAULT_CONTACT, so the ticket insert
                        ' always has a contact ID.
                        If templates(count, 16) = 0 Then
                            templates(count, 16) = DEFAULT_CONTACT
                        End If

                        If IsDBNull(templates(count, 17)) Then
                            templates(count, 17) = 0
                        End If

                        If IsDBNull(templates(count, 19)) Then
                            templates(count, 19) = 0
                        End If

                        ' count is the next free row and, at the end, the number of templates
                        ' stored.
                        count = count + 1
                    End If
                End While
            End If

            ' Closing the reader here frees the shared connection for the next command.
            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception

            ' On error, the rows read so far are still returned and used by the caller.
            WriteLog("Fehler in <GetListOfTemplates>: " & ex.Message)
            sqlcmd.Dispose()

        End Try

        ' With 5 stored templates INDEX_REAL becomes 4. With none it keeps the caller's reset
        ' value.
        If count > 0 Then
            INDEX_REAL = count - 1
        End If

        GetListOfTemplates = templates

    End Function

    ''' <summary>
    ''' True only if hm_CategoryForms can be queried and has at least one row with Deleted = 0. A
    ''' missing table and an empty result both end in the Catch and give False.
    ''' </summary>
    Function exisitFormWizardTables() As Boolean
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim formWizzardTables As Boolean

        Dim strSQL As String

        Try

            strSQL = "SELECT TicketTemplateID FROM hm_CategoryForms WHERE Deleted = 0"

            If DEBUG_MODE Then
                WriteLog(" DEBUG <exisitFormWizardTables> SQL: [" & strSQL & "]")
            End If

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            ' Only the first row matters. With no row, Read returns False and the Item access
            ' below throws, which yields False.
            resultSet = sqlcmd.ExecuteReader(System.Data.CommandBehavior.SingleRow)
            resultSet.Read()

            If Not IsDBNull(resultSet.Item("TicketTemplateID")) Then
                formWizzardTables = True
            Else
                formWizzardTables = False
            End If

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            ' Any failure is read as "no form wizard", so the query variants without FormID are
            ' used.
            formWizzardTables = False
        End Try

        If DEBUG_MODE Then
            WriteLog(" DEBUG <exisitFormWizardTables> Result: [" & formWizzardTables.ToString & "]")
        End If

        exisitFormWizardTables = formWizzardTables

    End Function

    ''' <summary>
    ''' Returns True only when the hm_Ticket row, its new ID and its history entry all exist. Later
    ''' steps such as form link, message, mails and links are logged on failure but do not change
    ''' the result. A failed history insert triggers deletion of the just-inserted ticket.
    ''' </summary>
    Function createHMTicketFromTemplate(ByVal newTicket As ElroRix.newTicketClass) As Boolean

        Dim strSQL As String
        Dim newTicketID As Integer
        Dim newTickets As String(,) = New String(MAX_TEMPLATES_NUMBER, 2) {}
        Dim returnValue As Boolean

        returnValue = False

        'Abfang der Ticketx´de auf das ihnen etwas , ' vorkommt welches in SQL Server zu Fehlern führt

        newTicket.ticketShortText = newTicket.ticketShortText.Replace("'", "''")

        ' Any exception closes the shared sqlConn in the Catch below and returns False.
        Try

            ' Oracle parses the desire date with TO_DATE and the mask 'DD.MM.YYYY HH24:MI:SS'. SQL
            ' Server uses CONVERT style 104, also day.month.year. The Oracle insert has no
            ' IncidentImpactID or IncidentUrgencyID columns.
            If DB_TYPE = "oci8" Then
                ' The short text is embedded in quotes after its single quotes were doubled above,
                ' so "can't" is sent as 'can''t'.
                strSQL = "INSERT INTO hm_Ticket (ContactID, TicketDesireDate, OnHold, TicketDescr,TicketPrioID, TicketStatusID, TicketReferenzID, CategoryID1,CategoryID2, CreateDate, CreateUserID, UpdateDate, UpdateUserID,Expense, Published, UniqID, EditDate, TypeID, CreatedFromTemplateID, isProblem) VALUES (" & newTicket.ticketContactID.ToString & ", TO_DATE('" & newTicket.ticketDesireDate & "', 'DD.MM.YYYY HH24:MI:SS'), NULL, '" & newTicket.ticketShortText & "', " & newTicket.ticketPrioID.ToString & ", " & DEF_STATUS_ID & ", NULL, " & newTicket.ticketCategory1ID.ToString & ", " & newTicket.ticketCategory2ID.ToString & ", SYSDATE, " & newTicket.ticketCreateUserID.ToString & ", SYSDATE, " & newTicket.ticketCreateUserID.ToString & ", " & DEF_EXPENSE & ", " & DEF_PUBLISHED & ", '" & newTicket.ticketUniqID & "', SYSDATE , " & newTicket.TicketTypeID.ToString & ", " & newTicket.TicketTemplateID.ToString & ", " & newTicket.isProblem & ")"
            Else
                ' Same column order as the Oracle insert, plus IncidentImpactID and
                ' IncidentUrgencyID, which come from Val and so are 0 when empty.
                strSQL = "INSERT INTO hm_Ticket (ContactID, TicketDesireDate, OnHold, TicketDescr,TicketPrioID, TicketStatusID, TicketReferenzID, CategoryID1,CategoryID2, CreateDate, CreateUserID, UpdateDate, UpdateUserID,Expense, Published, UniqID, EditDate, TypeID, CreatedFromTemplateID, isProblem, IncidentImpactID,IncidentUrgencyID) VALUES (" & newTicket.ticketContactID.ToString & ", Convert (datetime,  '" & newTicket.ticketDesireDate & "', 104) , NULL, '" & newTicket.ticketShortText & "', " & newTicket.ticketPrioID.ToString & ", " & DEF_STATUS_ID & ", NULL, " & newTicket.ticketCategory1ID.ToString & ", " & newTicket.ticketCategory2ID.ToString & ", getdate(), " & newTicket.ticketCreateUserID.ToString & ", getdate(), " & newTicket.ticketCreateUserID.ToString & ", " & DEF_EXPENSE & ", " & DEF_PUBLISHED & ", '" & newTicket.ticketUniqID & "', getdate(), " & newTicket.TicketTypeID.ToString & ", " & newTicket.TicketTemplateID.ToString & ", " & newTicket.isProblem & ", " & newTicket.IncidentImpactID.ToString & ", " & newTicket.IncidentUrgencyID.ToString & " )"
            End If

            WriteLog(" INFO - Starte INSERT in hm_Ticket für Vorlage [" & newTicket.ticketShortText & "]...")

            If DEBUG_MODE Then
                WriteLog(" DEBUG INSERT CMD:[" & strSQL & "]")
            End If

            'Look for the created Ticket and save the value
            If ExecuteSQLCMD(strSQL) Then

                ' The insert has run. The new ticket's ID is looked up separately next.
                WriteLog(" INFO - INSERT ohne Fehler abgeschlossen. Ermittele TicketID ...")

                ' The new ID is looked up by the creating user's ID. Only a positive result
                ' continues.
                newTicketID = GetLastID(newTicket.ticketCreateUserID)

                If newTicketID > 0 Then

                    ' Later calls need the ticket ID on the object: the location data, the form
                    ' link, loadTicketData and GetInfo2ContactID.
                    newTicket.ticketID = newTicketID

                    ' Runs before the copy steps, with the contact already known from the template
                    ' or DEFAULT_CONTACT.
                    newTicket.setLocationDataForContact(newTicket.ticketContactID)

                    'Copy all new Ticket data ti others tables
                    'A) copy the Groups and Supporter
                    addTemplateGroupsAndSupporterToTicket(newTicket.TicketTemplateID, newTicketID)

                    'A2) MandantenID der Kontakts zuweisen
                    addMandantToTicketbyContactID(newTicketID, newTicket.ticketContactID)

                    'B) copy the Assets
                    addTemplateAssetsToTicket(newTicket.TicketTemplateID, newTicketID)

                    'C) Agreements (not used in FW)

                    'D) InterestTemplates (users and groups)
                    AddInterestUsersAndGroupsToTicket(newTicket.TicketTemplateID, newTicketID)

                    'E) TemplateAttachments
                    AddTemplateAttachmentsToTicket(newTicket.TicketTemplateID, newTicketID)

                    'F) Add to hm_DefFieldValue and  hm_UserDefFieldValueTicket (after INSERT INTO hm_TicketForm)
                    CopyTemplateValuesToTicket(newTicketID, newTicket.TicketTemplateID)
                    ' The two field copies each return False when the template has no entries.
                    ' Their results are ignored, so the ticket is created either way.
                    CopyUserDefFieldValuesToTicket(newTicketID, newTicket.TicketTemplateID)

                    'G) Mandant einfügen falls definiert
                    If newTicket.MandantenID > 0 Then
                        ' Runs after the contact-based assignment, so a template-defined value is
                        ' written last.
                        WriteLog(" INFO - Für das Ticket [#" & newTicketID & "] aus der Vorlage ist die MandantenID [" & newTicket.MandantenID & "] definiert. Diese wird nun eingetragen...")
                        addMandantToTicket(newTicketID, newTicket.MandantenID)
                    End If

                    'End of time copy

                    WriteLog(" INFO - Starte INSERT in hm_TicketEvent für TicketID=[" & newTicketID & "] ...")

                    ' The fallback takes the short text in its already quote-doubled form from
                    ' above.
                    If newTicket.ticketLongText = "" Then
                        newTicket.ticketLongText = newTicket.ticketShortText
                    End If

                    ' The history entry is the point of no return: success leads to the form link,
                    ' message and mails, and failure leads to the rollback below.
                    If InsertTicketIntoHistoryTbl(newTicketID, newTicket.ticketLongText, True, 0, newTicket.ticketCategory1ID, newTicket.ticketCategory2ID, newTicket.ticketIFrameID, 1, "") Then
                        'Wird das Ticket aus einem TicketTemplate erzeugt, muss das dazugehörige Formular zugeordnet werden
                        If newTicket.FormularID > 0 Then
                            ' FormularID comes from grid column 18. It is 0, so no link is made,
                            ' when there are no form tables or the template has no form.
                            strSQL = "INSERT INTO hm_TicketForm (TicketID, FormID) VALUES (" & newTicket.ticketID.ToString & ", " & newTicket.FormularID.ToString & ")"
                            If Not ExecuteSQLCMD(strSQL) Then
                                WriteLog(" FEHLER - Das Vorlagenformular für das Ticket [#" & newTicket.ticketID.ToString & "] (ID [" & newTicket.FormularID.ToString & "] ) konnte nicht angelegt werden")
                            End If
                        End If

                        'Erzeugen und eintragen der "Nachricht"
                        Dim msg As New MessageClass

                        ' Any language other than "en" gets the German text.
                        If DEFAULT_LANG = "en" Then
                            msg.Message = "A new Ticket (#" & newTicketID & ") was created from template"
                        Else
                            msg.Message = "Ein neues Ticket (#" & newTicketID & ") wurde aus einer Vorlage erstellt"
                        End If
                        msg.MessageTypeID = 1
                        ' forTicket adds each key of the new-ticket recipient list once through
                        ' toUser. save then stores the text, without apostrophes, and links one
                        ' hm_UserMessages row per recipient. With no recipients, save stores
                        ' nothing. Both results are ignored.
                        msg.forTicket(newTicket, True)
                        msg.save()

                        ' Mail errors are caught in this inner block, so they cannot undo or fail
                        ' the ticket creation.
                        Try

                            ' With SMTP off, neither contact nor supporters are mailed, but the
                            ' ticket still counts as created.
                            If SMTP_ACTIVE Then

                                Dim infotoContactID As String()
                                Dim returnedValue As String
                                'Send Mail to the Contact
                                newTicket.loadTicketData()

                                ' Expected as "name;email;lang;flag". Example: "n;e;de;1" sets
                                ' name n, email e, language de and allows mail. Fewer than four
                                ' fields makes the index access throw, which is logged by the
                                ' inner Catch.
                                returnedValue = GetInfo2ContactID(newTicket.ticketID)

                                If Not returnedValue = "" Then

                                    infotoContactID = returnedValue.Split(";")
                                    newTicket.ticketContactEmail = infotoContactID(1)
                                    newTicket.ticketContactName = infotoContactID(0)
                                    newTicket.ticketContactLang = infotoContactID(2)

                                    Dim SendMail2Contact As Boolean = False

                                    'Check if mail2contact is activated (per contact) 3=sendemail
                                    If infotoContactID(3) = 1 Then
                                        'Send Mail to Contact allowed
                                        SendMail2Contact = True
                                    Else
                                        WriteLog(" INFO - Der Mailempfang ist für den Kontakt [" & newTicket.ticketContactName & "] deaktiviert.")
                                    End If

                                    ' The contact gets mail only if both global settings pass and
                                    ' the contact's own flag (field 3) is 1.
                                    If (MAIL_CONTACT_ACTIVE And MAIL_CONTACT_ONOPEN_ACTIVE) <> 0 Then
                                        If SendMail2Contact Then
                                            If SendEmail2Contact(newTicket, True, True) Then
                                                WriteLog(" INFO - Kontakt wurde erfolgreich per Email benachrichtigt.")
                                            Else
                                                WriteLog(" ERROR - Das Versenden von Email an Kontakt schlug fehl!")
                                            End If
                                        End If

                                    Else
                                        WriteLog(" INFO - Es wird kein Kontakt per Email informiert!")
                                    End If

                                Else
                                    WriteLog(" FEHLER - Es konnten keine Infos (Name+Email) zum Kontact mit ID=[" & newTicket.ticketContactID & "] ermittelt werden!")
                                    WriteLog(" FEHLER - Es wird kein Kontact per Email informiert!")
                                End If

                                'Send Mail to the Supporter (Creation = True)
                                If MAIL_SUPPORT_ACTIVE Then
                                    ' This supporter path builds its recipient list from the
                                    ' ticket's group and first category. The second path further
                                    ' down uses sendMailToSupporter instead.
                                    If SendEmail2Supporter(newTicket, GetSupporterArray(newTicket.ticketGroupID, newTicket.ticketCategory1ID), True, True) Then
                                        WriteLog(" INFO - Supporter wurde(n) erfolgreich per Email benachrichtigt.")
                                    Else
                                        WriteLog(" ERROR - Das Versenden von Email an Supporter schlug fehl!")
                                    End If
                                ElseIf (MAILSUPPORTCREATEACTIVE = 1) Then
                                    ' Used only when MAIL_SUPPORT_ACTIVE is off but
                                    ' MAILSUPPORTCREATEACTIVE is 1.
                                    If sendMailToSupporter(newTicket, True) Then
                                        WriteLog(" INFO - Supporter wurde(n) erfolgreich benachrichtigt.")
                                    Else
                                        WriteLog(" ERROR - Das Versenden von Email an Supporter schlug fehl!")
                                    End If
                                Else
                                    WriteLog(" INFO - Es wird kein Supporter per Email informiert!")
                                End If
                            End If
                        Catch ex As Exception
                            WriteLog("Fehler in <CreateSQLConnection><SendEmail>: " & ex.Message)
                        End Try

                        Try
                            'Save the linked links to the table (SharePoint)
                            storePysicalPathToLocation(newTicket)

                        Catch ex As Exception
                            WriteLog("Fehler in <CreateSQLConnection><storePysicalPathToLocation>: " & ex.Message)
                        End Try

                        ' Reached once the history insert succeeded, whatever happened with the
                        ' form link, message, mails and links.
                        returnValue = True

                        WriteLog(" INFO - Das Ticket mit ID=[" & newTicketID & "] wurde erfolgreich erstellt.")

                    Else ' Could not insert a ticket into the history

                        WriteLog("Fehler in <createHMTicket>: Es konnte kein INSERT in hm_TicketEvent ausgeführt werden! Starte Rollback ... ")

                        ' The ticket whose history insert failed is deleted by its ID. The
                        ' function returns False whether or not the delete works.
                        If DeleteFailedTicket(newTicketID) Then
                            WriteLog(" INFO - Das Ticket mit ID=[" & newTicketID & "] wurde erfolgreich aus hm_Ticket gelöscht.")
                        Else
                            WriteLog("Fehler in <createHMTicket>: Das Ticket mit ID=[" & newTicketID & "] konnte aus hm_Ticket nicht gelöscht werden!")

                        End If
                    End If 'End of <'InsertTicketIntoHistoryTbl>

                Else ' Could not store the returned ID of created ticket

                    ' The insert ran but no positive ID came back, so no copy steps run for it.
                    WriteLog("Fehler in <createHMTicket>: Die ID des neu angelegten Tickets konnte nicht ermittelt werden!")
                End If 'End of <'GetLastID>
            Else ' Could not insert into the DB

                WriteLog("Fehler in <createHMTicket>: Das Erstellen vom Ticket schlug fehl!")
            End If 'End of <CreateTicket>

        Catch ex As Exception

            ' Closing the shared connection is wrapped in its own Try, so a failing close is only
            ' logged.
            WriteLog("Fehler in <CreateSQLConnection>: " & ex.Message)

            If Not IsNothing(sqlConn) Then

                Try

                    CloseSQLConnection()

                Catch ex2 As Exception
                    WriteLog("Fehler in <CreateSQLConnection><SQLCloseConnection>: " & ex2.Message)
                End Try

            End If

        End Try

        ' False unless the history step was reached and succeeded.
        createHMTicketFromTemplate = returnValue

    End Function

    ''' <summary>
    ''' Returns a 301 x 2 grid of name and email for users who accept mail, are not blocked and
    ''' belong to groups holding right 26. Those groups must be linked to any category sharing a
    ''' root with cat1 or cat2.
    ''' </summary>
    Function GetSupporter4Categories(ByVal cat1 As Integer, ByVal cat2 As Integer) As Array
        '
        ' Der Supporter des gesetzten Ticketz/templates initialisiert
        '
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim supporter As String(,)
        supporter = New String(MAX_TEMPLATES_NUMBER, 1) {}
        Dim count As Integer
        count = 0

        Try

            ' The CatA/CatB join on root_id widens the match. A group linked to any category under
            ' the same root as cat1 or cat2 qualifies. DISTINCT lists a user once even if several
            ' groups match.
            strSQL = "SELECT DISTINCT U.name, U.email FROM hm_Categories CatA INNER JOIN hm_Categories CatB ON CatA.root_id = CatB.root_id INNER JOIN hm_GroupCategory GC ON GC.category_id = CatB.id INNER JOIN hm_GroupRights GR ON GR.group_id = GC.group_id INNER JOIN hm_UserGroups UG ON UG.group_id = GR.group_id INNER JOIN hm_Users U ON U.user_id = UG.user_id WHERE (U.sendEmail = 1) AND (U.block = 0) AND (GR.right_id = 26) AND (CatA.id = " & cat1 & " OR CatA.id = " & cat2 & ")"
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            While resultSet.Read()

                ' Rows without a name are skipped, so filled rows stay contiguous from row 0.
                If Not IsDBNull(resultSet.Item("name")) Then
                    supporter(count, 0) = resultSet.Item("name").ToString()
                    supporter(count, 1) = resultSet.Item("email").ToString()
                    count = count + 1
                End If
            End While

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetSupporter4Categories>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        GetSupporter4Categories = supporter

    End Function

    ''' <summary>
    ''' Same 301 x 2 grid as GetSupporter4Categories, but with no category or block filter and no
    ''' DISTINCT. A user in two qualifying groups appears twice.
    ''' </summary>
    Function GetAllSupporter() As Array
        '
        ' Der Supporter des gesetzten Ticketz/templates initialisiert
        '
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim supporter As String(,)
        supporter = New String(MAX_TEMPLATES_NUMBER, 1) {}
        Dim count As Integer
        count = 0

        Try

            ' Nested join syntax: each ON clause closes the innermost open INNER JOIN, linking
            ' users to groups, groups to rights and rights to hm_Rights.
            strSQL = "SELECT hm_Users.name, hm_Users.email FROM hm_Rights INNER JOIN hm_GroupRights INNER JOIN hm_UserGroups INNER JOIN hm_Users ON hm_UserGroups.user_id = hm_Users.user_id ON hm_GroupRights.group_id = hm_UserGroups.group_id ON hm_Rights.RightID = hm_GroupRights.right_id WHERE (hm_GroupRights.right_id = 26 AND hm_Users.sendemail = 1)"
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            While resultSet.Read()

                If Not IsDBNull(resultSet.Item("name")) Then
                    supporter(count, 0) = resultSet.Item("name").ToString()
                    supporter(count, 1) = resultSet.Item("email").ToString()
                    count = count + 1
                End If
            End While

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetAllSupporter>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        GetAllSupporter = supporter

    End Function

    ''' <summary>
    ''' Copies the template's groups first and then its supporters onto the ticket. The return value
    ''' is the result of the last add call, or False when the template has neither.
    ''' </summary>
    Function addTemplateGroupsAndSupporterToTicket(ByVal TicketTemplateID As Integer, ByVal TicketID As Integer) As Boolean
        '
        ' Der Supporter des gesetzten Ticketz/templates initialisiert
        '
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim ReturnValue As Boolean

        '
        ' At first, copy all Groups from the template to ticket
        '
        Try
            strSQL = "SELECT GroupID FROM  hm_TicketTemplateGroup WHERE TicketTemplateID = " & TicketTemplateID

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            While resultSet.Read()

                If Not IsDBNull(resultSet.Item("GroupID")) Then

                    ' Each group found for the template is added to the ticket by its GroupID.
                    ReturnValue = addGroupToTicket(TicketID, resultSet.Item("GroupID"))

                End If
            End While

            '
            ' At second, copy the Supporter, if set to the Ticket
            '
            strSQL = "SELECT UserID FROM  hm_TicketTemplateSupporter WHERE TicketTemplateID = " & TicketTemplateID
            ' The supporter query reuses sqlcmd and resultSet. The group reader above is replaced
            ' without an explicit Close.
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            While resultSet.Read()

                If Not IsDBNull(resultSet.Item("UserID")) Then

                    ' Each supporter UserID found for the template is added to the ticket.
                    ReturnValue = addSupporterToTicket(TicketID, resultSet.Item("UserID"))

                End If
            End While

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <addTemplateGroupsAndSupporterToTicket>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        addTemplateGroupsAndSupporterToTicket = ReturnValue

    End Function

    ''' <summary>
    ''' Adds each DeviceID linked to the template to the ticket. Rows with NULL DeviceID are
    ''' skipped.
    ''' </summary>
    Function addTemplateAssetsToTicket(ByVal TicketTemplateID As Integer, ByVal TicketID As Integer) As Boolean
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim ReturnValue As Boolean

        '
        ' At first, copy all Assets from the template to ticket
        '
        Try
            strSQL = "SELECT DeviceID FROM hm_TicketTemplateAssets WHERE TicketTemplateID = " & TicketTemplateID

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            While resultSet.Read()

                If Not IsDBNull(resultSet.Item("DeviceID")) Then

                    addAssetToTicket(TicketID, resultSet.Item("DeviceID"))

                End If
            End While

            resultSet.Close()
            sqlcmd.Dispose()

        Catch ex As Exception
            WriteLog("Fehler in <addTemplateAssetsToTicket>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        addTemplateAssetsToTicket = ReturnValue

    End Function

    ''' <summary>
    ''' Looks up the contact's MandantenID and assigns it to the ticket, passing 0 when the column
    ''' is NULL. If the contact row is missing, the Item access throws, so addMandantToTicket is not
    ''' called.
    ''' </summary>
    Function addMandantToTicketbyContactID(ByVal TicketID As Integer, ByVal ContactID As Integer) As Boolean

        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim ReturnValue As Boolean
        Dim MandantenID As Integer

        MandantenID = 0

        Try
            '
            ' At first, look for the Mandant of the Contakt
            '
            strSQL = "SELECT MandantenID FROM  hm_Contacts WHERE contact_id = " & ContactID.ToString

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            ' SingleRow is used because one contact ID yields at most one relevant row.
            resultSet = sqlcmd.ExecuteReader(System.Data.CommandBehavior.SingleRow)
            resultSet.Read()
            If Not IsDBNull(resultSet.Item("MandantenID")) Then
                MandantenID = resultSet.Item("MandantenID")
            End If

            ' Called even when MandantenID is 0.
            addMandantToTicket(TicketID, MandantenID)

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <GetAllSupporter>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        addMandantToTicketbyContactID = ReturnValue

    End Function

    ''' <summary>
    ''' Copies the template's interested users and then its interested groups onto the ticket. Both
    ''' lists are read from their own template tables.
    ''' </summary>
    Function AddInterestUsersAndGroupsToTicket(ByVal TicketTemplateID As Integer, ByVal TicketID As Integer) As Boolean
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim ReturnValue As Boolean

        '
        ' At first, copy all Users from the template to ticket
        '
        Try
            strSQL = "SELECT UserID FROM hm_InterestTemplate WHERE TicketTemplateID = " & TicketTemplateID.ToString

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            If resultSet.HasRows Then
                While resultSet.Read()

                    If Not IsDBNull(resultSet.Item("UserID")) Then

                        ' One add call per non-null UserID from hm_InterestTemplate.
                        addUserToInteresst(TicketID, resultSet.Item("UserID"))

                    End If
                End While
            End If

            '
            ' At second, copy the Groups, if set to the Ticket
            '
            strSQL = "SELECT GroupID FROM hm_InterestTemplateGroup WHERE TicketTemplateID = " & TicketTemplateID.ToString
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            If resultSet.HasRows Then
                While resultSet.Read()

                    If Not IsDBNull(resultSet.Item("GroupID")) Then

                        ' One add call per non-null GroupID from hm_InterestTemplateGroup.
                        addGroupToInteresst(TicketID, resultSet.Item("GroupID"))

                    End If
                End While
            End If

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <addInterestUsersAndGroupsToTicket>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        AddInterestUsersAndGroupsToTicket = ReturnValue

    End Function

    ''' <summary>
    ''' Re-adds each template attachment to the ticket under the system account's user ID, labelled
    ''' "ServiceAccount".
    ''' </summary>
    Function AddTemplateAttachmentsToTicket(ByVal TicketTemplateID As Integer, ByVal TicketID As Integer) As Boolean
        Dim strSQL As String
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim resultSet As OleDb.OleDbDataReader
        Dim uploadedbyUserID As Integer
        Dim ReturnValue As Boolean

        ' Fetched once, before the query, so every attachment of this ticket gets the same
        ' uploader.
        uploadedbyUserID = getHMSystemAccountUserID()

        '
        ' Copy all Attachments from the template to ticket
        '
        Try
            ' LEFT JOIN: a template attachment row without a matching hm_Attachment yields NULL
            ' ChangedFileName and is skipped below.
            strSQL = "SELECT Filename, ChangedFileName FROM hm_TicketTemplateAttachment LEFT JOIN hm_Attachment ON hm_Attachment.AttachmentID = hm_TicketTemplateAttachment.AttachmentID WHERE TicketTemplateID =  " & TicketTemplateID.ToString

            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()

            If resultSet.HasRows Then
                While resultSet.Read()

                    If Not IsDBNull(resultSet.Item("ChangedFileName")) Then

                        ' Passes the stored file name (ChangedFileName) together with the
                        ' displayed Filename.
                        AddAttachments(TicketID, resultSet.Item("ChangedFileName"), uploadedbyUserID, "ServiceAccount", True, resultSet.Item("Filename"))

                    End If
                End While
            End If

            resultSet.Close()
            sqlcmd.Dispose()
        Catch ex As Exception
            WriteLog("Fehler in <AddTemplateAttachmentsToTicket>: " & ex.Message)
            sqlcmd.Dispose()
        End Try

        AddTemplateAttachmentsToTicket = ReturnValue

    End Function

    ''' <summary>
    ''' Copies the template's default field values into hm_DefFieldValue. The column list is read at
    ''' run time, so every column of hm_DefFieldValueTemplate except TicketTemplateID must exist
    ''' under the same name in hm_DefFieldValue. Returns False when there is nothing to copy or on
    ''' error.
    ''' </summary>
    Function CopyTemplateValuesToTicket(ByVal TicketID As Integer, ByVal TicketTemplateID As Integer) As Boolean
        Dim strSQL As String
        Dim sqlcmd As OleDb.OleDbCommand = Nothing
        Dim resultSet As OleDb.OleDbDataReader = Nothing
        Dim colNames As New List(Of String)

        Try
            ' Column discovery through INFORMATION_SCHEMA means that new template columns are
            ' copied without changing this code.
            strSQL = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'hm_DefFieldValueTemplate'"
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            resultSet = sqlcmd.ExecuteReader()
            While resultSet.Read()
                Dim colName As String = resultSet.Item("COLUMN_NAME").ToString
                If colName <> "TicketTemplateID" Then
                    colNames.Add(colName)
                End If
            End While
            resultSet.Close()
            sqlcmd.Dispose()
            ' A table without columns, or one not found, means there is nothing to insert.
            If colNames.Count = 0 Then
                Return False
            End If

            ' Prüfen ob Einträge in hm_DefFieldValueTemplate vorhanden sind
            strSQL = "SELECT COUNT(*) AS cnt FROM hm_DefFieldValueTemplate WHERE TicketTemplateID = " & TicketTemplateID.ToString
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            ' The count check avoids running the INSERT…SELECT for templates without default
            ' values.
            Dim result As Integer = Convert.ToInt32(sqlcmd.ExecuteScalar())
            sqlcmd.Dispose()
            If result = 0 Then
                Return False
            End If

            ' Insert
            Dim colList As String = String.Join(", ", colNames)
            ' Example: template columns TicketTemplateID, A and B with TicketID 42 give INSERT
            ' INTO hm_DefFieldValue (TicketID, A, B) SELECT 42, A, B FROM hm_DefFieldValueTemplate
            ' WHERE TicketTemplateID = the template's ID.
            strSQL = "INSERT INTO hm_DefFieldValue (TicketID, " & colList & ") " &
                          "SELECT " & TicketID.ToString & ", " & colList & " " &
                          "FROM hm_DefFieldValueTemplate WHERE TicketTemplateID = " & TicketTemplateID.ToString
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Dispose()

            Return True
        Catch ex As Exception
            WriteLog("Fehler in CopyTemplateValuesToTicket: " & ex.Message)
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
            If resultSet IsNot Nothing AndAlso Not resultSet.IsClosed Then resultSet.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies only the link rows. The ticket refers to the same UserDefFieldValueIDs as the
    ''' template, so no value rows are duplicated.
    ''' </summary>
    Function CopyUserDefFieldValuesToTicket(ByVal TicketID As Integer, ByVal TemplateID As Integer) As Boolean
        '
        ' Kopiert die Eintraege aus hm_UserDefFieldValueTemplate nach hm_UserDefFieldValueTicket.
        ' In hm_UserDefFieldValueTemplate steht die UserDefFieldValueID (Fremdschluessel zu hm_UserDefFiledValue).
        ' Es werden alle TemplateID-Eintraege fuer das Ticket neu angelegt.
        '
        Dim strSQL As String
        Dim sqlcmd As OleDb.OleDbCommand = Nothing
        Dim resultSet As OleDb.OleDbDataReader = Nothing

        Try
            ' Pruefen ob Eintraege in hm_UserDefFieldValueTemplate vorhanden sind
            strSQL = "SELECT COUNT(*) AS cnt FROM hm_UserDefFieldValueTemplate WHERE TemplateID = " & TemplateID.ToString
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            Dim result As Integer = Convert.ToInt32(sqlcmd.ExecuteScalar())
            sqlcmd.Dispose()
            ' Zero entries return False without touching hm_UserDefFieldValueTicket.
            If result = 0 Then
                Return False
            End If

            ' Insert: Alle UserDefFieldValueID (Fremdschluessel) aus hm_UserDefFieldValueTemplate uebernehmen
            strSQL = "INSERT INTO hm_UserDefFieldValueTicket (UserDefFieldValueID, TicketID) " &
                          "SELECT UserDefFieldValueID, " & TicketID.ToString & " " &
                          "FROM hm_UserDefFieldValueTemplate WHERE TemplateID = " & TemplateID.ToString
            ' Example: a template linked to value IDs 7 and 9 gives two rows for the ticket, (7,
            ' TicketID) and (9, TicketID).
            sqlcmd = New OleDb.OleDbCommand(strSQL, sqlConn)
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Dispose()

            Return True
        Catch ex As Exception
            WriteLog("Fehler in CopyUserDefFieldValuesToTicket: " & ex.Message)
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
            If resultSet IsNot Nothing AndAlso Not resultSet.IsClosed Then resultSet.Close()
            Return False
        End Try
    End Function

End Module
