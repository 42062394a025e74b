Imports System.Data.OleDb
Imports System.IO

Partial Module sqlClientModule


    ''' <summary>
    ''' Writes one row into hm_TicketEvent for ticket tckID and returns True only when the INSERT
    ''' ran without an exception; any failure is logged together with the built SQL and yields
    ''' False. The SQL text is chosen by MainModule.DB_TYPE ("oci8" uses to_clob and SYSDATE, every
    ''' other value uses Convert(datetime, …, 104)) and by newTicket. When newTicket is True the
    ''' status column is the literal 1 and the passed TicketStatusID is ignored. NotPublic is only
    ''' written in the non-oci8 branch for an existing ticket, and MailSubject is written in every
    ''' branch except oci8 for an existing ticket.
    ''' </summary>
    Public Function InsertTicketIntoHistoryTbl(ByVal tckID As Integer, ByVal longDescr As String, ByVal newTicket As Boolean,
                                               ByVal userID As Integer,
                                               ByVal ticketCategory1ID As Integer,
                                               ByVal ticketCategory2ID As Integer,
                                               ByVal ticketIFrameID As String,
                                               ByVal TicketStatusID As Integer,
                                               Optional ByVal TicketShorttext As String = "") As Boolean
        Dim RetVal As Boolean = False
        Dim strSQL As String
        ' Computed once, so CreateDate, EventDate and UpdateDate get the same client-side
        ' timestamp in the non-oci8 statements; the oci8 statements ignore it and use the server's
        ' SYSDATE.
        Dim strDate As String = helpFunctions.getGermanyTime(Now())
        strSQL = ""

        ' Stays 0 unless the non-oci8, existing-ticket branch sees DEFAULTINTERN; it is only
        ' concatenated into that one statement.
        Dim TestNotPublic As Integer = 0

        Try
            Dim tmpCostCenter As New CostCenter
            ' Cost data is looked up by the first ticket category; its CostGroupID,
            ' CostRatePerMinute and Cat1IDForCostGroup are written as quoted string literals in
            ' all four INSERT variants.
            tmpCostCenter = fillCostCenter(ticketCategory1ID, 0)

            ' The VB = operator treats Nothing as equal to "", so a Nothing description also gets
            ' this placeholder text and EventDescr is never stored empty.
            If longDescr = "" Then
                longDescr = "[Der Benutzer hat keine Beschreibung des Problems eingegeben]"
            End If
            If MainModule.DEBUG_MODE = True Then
                Call helpFunctions.WriteLog(" DEBUG - <InsertTicketIntoHistoryTbl> longDescr: [" & longDescr & "]", True)
            End If
            ' Single quotes are turned into double-quote characters instead of being doubled, so
            ' the text cannot end the '…' literal early; a stored description therefore shows "
            ' wherever the user typed '. Trimming happens after this replacement.
            longDescr = longDescr.Replace("'", """")

            longDescr = longDescr.Trim
            ' Normalised to "" so the .Replace calls in the INSERT strings cannot throw;
            ' TicketShorttext has no such guard, so a Nothing passed explicitly throws there and
            ' the method returns False.
            If (IsNothing(ticketIFrameID) = True) Then
                ticketIFrameID = ""
            End If

            If (MainModule.DB_TYPE = "oci8") Then
                If (newTicket = False) Then 'Kein neues Ticket
                    ' Existing ticket on Oracle: the caller's TicketStatusID is used and the
                    ' description is wrapped in to_clob; no NotPublic or MailSubject column is
                    ' written.
                    strSQL = "INSERT INTO hm_TicketEvent " &
                                   "(TicketID, UserID, TicketStatusID, EventDescr, Expense, CreateDate, EventDate, CreateUserID, UpdateDate, UpdateUserID, CostGroupID, CostRatePerMinute, Cat1IDForCostGroup, IFrameID) " &
                                   "VALUES ( " & tckID.ToString() & ", " & userID.ToString() & ", " & CStr(TicketStatusID) & ", to_clob('" & longDescr & "'), " & CStr(DEF_EXPENSE) & ", SYSDATE, SYSDATE, " & userID.ToString() & ", SYSDATE, " & userID.ToString() & ", '" & tmpCostCenter.CostGroupID.ToString() & "', '" & tmpCostCenter.CostRatePerMinute.ToString() & "', '" & tmpCostCenter.Cat1IDForCostGroup.ToString() & "', '" & ticketIFrameID.Replace("'", "''") & "')"
                Else
                    ' New ticket on Oracle: status is fixed to 1 and the short text goes into
                    ' MailSubject.
                    strSQL = "INSERT INTO hm_TicketEvent " &
                                   "(TicketID, UserID, TicketStatusID, EventDescr, Expense, CreateDate, EventDate, CreateUserID, UpdateDate, UpdateUserID, CostGroupID, CostRatePerMinute, Cat1IDForCostGroup, IFrameID, MailSubject) " &
                                   "VALUES ( " & tckID.ToString() & ", " & userID.ToString() & ", 1, to_clob('" & longDescr & "'), " & CStr(DEF_EXPENSE) & ", SYSDATE, SYSDATE, " & userID.ToString() & ", SYSDATE, " & userID.ToString() & ", '" & tmpCostCenter.CostGroupID.ToString() & "', '" & tmpCostCenter.CostRatePerMinute.ToString() & "', '" & tmpCostCenter.Cat1IDForCostGroup.ToString() & "', '" & ticketIFrameID.Replace("'", "''") & "', '" & TicketShorttext.Replace("'", "''") & "')"
                End If
            Else
                If (newTicket = False) Then 'Kein neues Ticket
                    'Bei Submit von internen DEF-Kategorien wird als Default NICHT-ÖFFENTLICH gesetzt:
                    If MainModule.DEFAULTINTERN = True Then
                        ' Only reached for an existing ticket on a non-oci8 database; new tickets
                        ' and Oracle rows never set NotPublic here.
                        TestNotPublic = 1
                    End If

                    strSQL = "INSERT INTO hm_TicketEvent " &
                                   "(TicketID, UserID, TicketStatusID, EventDescr, Expense, CreateDate, EventDate, CreateUserID, UpdateDate, UpdateUserID, CostGroupID, CostRatePerMinute, Cat1IDForCostGroup, IFrameID, NotPublic, MailSubject) " &
                                   "VALUES ( " & tckID.ToString() & ", " & userID.ToString() & ", " & CStr(TicketStatusID) & ", '" & longDescr & "', " & CStr(DEF_EXPENSE) & ", Convert (datetime,  '" & strDate & "', 104), Convert (datetime,  '" & strDate & "', 104), " & userID.ToString() & ", Convert (datetime,  '" & strDate & "', 104), " & userID.ToString() & ", '" & tmpCostCenter.CostGroupID.ToString() & "', '" & tmpCostCenter.CostRatePerMinute.ToString() & "', '" & tmpCostCenter.Cat1IDForCostGroup.ToString() & "', '" & ticketIFrameID.Replace("'", "''") & "', " & TestNotPublic.ToString() & ", '" & TicketShorttext.Replace("'", "''") & "')"

                Else
                    ' New ticket on a non-oci8 database: same as the branch above, but with status
                    ' 1 and without the NotPublic column.
                    strSQL = "INSERT INTO hm_TicketEvent " &
                                   "(TicketID, UserID, TicketStatusID, EventDescr, Expense, CreateDate, EventDate, CreateUserID, UpdateDate, UpdateUserID, CostGroupID, CostRatePerMinute, Cat1IDForCostGroup, IFrameID, MailSubject) " &
                                   "VALUES ( " & tckID.ToString() & ", " & userID.ToString() & ", 1, '" & longDescr & "', " & CStr(DEF_EXPENSE) & ", Convert (datetime,  '" & strDate & "', 104), Convert (datetime,  '" & strDate & "', 104), " & userID.ToString() & ", Convert (datetime,  '" & strDate & "', 104), " & userID.ToString() & ", '" & tmpCostCenter.CostGroupID.ToString() & "', '" & tmpCostCenter.CostRatePerMinute.ToString() & "', '" & tmpCostCenter.Cat1IDForCostGroup.ToString() & "', '" & ticketIFrameID.Replace("'", "''") & "', '" & TicketShorttext.Replace("'", "''") & "')"
                End If
            End If

            ' Runs on the module-level sqlConn, which must already be open; ExecuteNonQuery throws
            ' otherwise and the Catch below turns that into False.
            Dim tmpSqlCmd As New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
            tmpSqlCmd.ExecuteNonQuery()
            RetVal = True

            tmpSqlCmd.Dispose()
        Catch ex As Exception
            ' The second log line records the exact statement so a failed INSERT can be reproduced
            ' from the log.
            Call helpFunctions.WriteLog("Fehler in <InsertTicketIntoHistoryTbl>: " & ex.Message())
            Call helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Adds one recipient row for an existing hm_TicketEvent row identified by TicketEventID and
    ''' returns True only if the INSERT succeeded. Single quotes are removed completely from Name
    ''' and eMail but doubled in Type, so the stored name or address can differ from the input.
    ''' </summary>
    Public Function AddRecipients(ByVal TicketEventID As Integer, Type As String, Name As String, eMail As String) As Boolean
        Dim RetVal As Boolean = False
        Dim strSQL As String = ""

        Try
            ' Only Name is defaulted; a Nothing eMail or Type throws in the Replace calls, is
            ' logged, and the method returns False.
            If Name Is Nothing Then Name = ""
            Name = Name.Replace("'", "")
            eMail = eMail.Replace("'", "")
            strSQL = "INSERT INTO hm_MailRecipientsForEvent (TicketEventID, eMail, RealName, RecipientType) " &
                         "VALUES ( " & TicketEventID.ToString() & ", '" & eMail & "', '" & Name & "', '" & Type.Replace("'", "''") & "')"
            Dim tmpSqlCmd As New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
            tmpSqlCmd.ExecuteNonQuery()
            RetVal = True
            tmpSqlCmd.Dispose()
        Catch ex As Exception
            Call helpFunctions.WriteLog("Fehler in <AddRecipients>: " & ex.Message())
            Call helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Processes every file named in the "|"-separated attachList: locates the source file, skips
    ''' it when its hash is blacklisted, copies it into HM_UPLOAD_DIR_2, inserts an hm_Attachment
    ''' row, reads back its id and links it to ticket tckID in hm_TicketAttachment. RetVal is never
    ''' reset inside the loop, so the result is True as soon as one file was linked or skipped as
    ''' blacklisted, even if later files fail. An exception in any step leaves the loop through the
    ''' outer Catch, so the remaining files are not processed.
    ''' </summary>
    Public Function AddAttachments(ByVal tckID As Integer, ByVal attachList As String, ByVal createUserID As Integer, ByVal createUserName As String, Optional ByVal FromUploadDir As Boolean = False, Optional ByVal RealeFilename As String = "") As Boolean
        Dim RetVal As Boolean = False
        Dim sqlCmd As OleDbCommand
        Dim strSQL As String = ""
        Dim GesendetAm As String
        Dim ReadUrsprungsDateiname As String()
        Dim tmpFileInfo As Hashtable
        Dim CurrentAttachmentID As Integer
        Dim UploadDir As String
        Dim targetPath As String


        Try
            ' TicketAttachmentsFilenames is module-level state shared with other code; clearing it
            ' here means that after the call it only holds the target paths copied by this call,
            ' and only when SENDATTACHMENTS is on.
            If TicketAttachmentsFilenames.Count > 0 Then
                TicketAttachmentsFilenames.Clear()
            End If
            ' Empty parts are skipped further down, e.g. "a.pdf||b.pdf" splits into three entries
            ' and only a.pdf and b.pdf are handled.
            ReadUrsprungsDateiname = attachList.Split("|")
            ' The copy target is always HM_UPLOAD_DIR_2; only the source folder (QuellDir) depends
            ' on FromUploadDir.
            UploadDir = HM_UPLOAD_DIR_2 'Verwenden wir in beiden Fällen.
            Dim QuellDir As String
            If FromUploadDir Then
                QuellDir = HM_UPLOAD_DIR_2
            Else
                'Verzeichnis des Programms + \Attachments
                QuellDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Attachments")
            End If


            ' Without the upload folder nothing is copied or inserted and the method returns
            ' False.
            If Directory.Exists(UploadDir) Then
                ' The loop variable is declared As Object, so the comparisons and calls on it
                ' below are late-bound on the string values produced by Split.
                For Each UrsprungsDateiname As Object In ReadUrsprungsDateiname
                    If UrsprungsDateiname <> "" Then
                        Dim sourceFile As String
                        Dim tmpUploadFile As String = ""

                        ' The upload-folder lookup below follows the same three steps as
                        ' FindUploadFile: the direct path, then the year folder guessed from the
                        ' name, then a recursive search. Unlike FindUploadFile, search errors are
                        ' logged here.
                        If FromUploadDir Then
                            ' Prüfen, ob die Datei direkt im Upload-Verzeichnis liegt:
                            tmpUploadFile = Path.Combine(HM_UPLOAD_DIR_2, UrsprungsDateiname.ToString())
                            If Not File.Exists(tmpUploadFile) Then
                                ' Aus dem Datum im Dateinamen das Jahr extrahieren
                                Dim uploadDirYear As String = GuessFileDate(UrsprungsDateiname.ToString())

                                ' Wenn wir ein Jahr erraten haben, prüfen wir "HM_UPLOAD_DIR_2\yyyy\UrsprungsDateiname"
                                If uploadDirYear <> "" Then
                                    Dim backupPath As String = Path.Combine(HM_UPLOAD_DIR_2, uploadDirYear, UrsprungsDateiname.ToString())
                                    If File.Exists(backupPath) Then
                                        tmpUploadFile = backupPath
                                    End If
                                End If
                            End If

                            ' Rekursive Suche in allen Unterverzeichnissen des Upload-Verzeichnisses:
                            If Not File.Exists(tmpUploadFile) Then
                                Try
                                    ' The file name acts as the search pattern for GetFiles; if
                                    ' several subfolders contain it, the first entry of the
                                    ' returned array is taken.
                                    Dim foundFiles As String() = Directory.GetFiles(HM_UPLOAD_DIR_2, UrsprungsDateiname.ToString(), SearchOption.AllDirectories)
                                    If foundFiles.Length > 0 Then
                                        tmpUploadFile = foundFiles(0)
                                    End If
                                Catch ex As Exception
                                    ' A failed search only logs; the File.Exists check below then
                                    ' skips this entry.
                                    helpFunctions.WriteLog("Fehler bei der Suche nach Attachment [" & UrsprungsDateiname.ToString() & "] im Upload-Verzeichnis: " & ex.Message)
                                End Try
                            End If

                            ' Prüfung: Sollte die Datei nicht gefunden werden, mit Logging abbrechen
                            If Not File.Exists(tmpUploadFile) Then
                                WriteLog(" FEHLER - Attachment [" & UrsprungsDateiname.ToString() & "] wurde im Upload-Verzeichnis nicht gefunden.")
                                ' A missing source file skips only this entry; RetVal keeps any
                                ' True set by an earlier entry.
                                Continue For
                            End If
                        End If

                        ' The returned Hashtable supplies the FileName, ChangedFileName,
                        ' Extension, FileSize and FileHash values read below. When FromUploadDir
                        ' is False, tmpUploadFile is still "" at this point.
                        tmpFileInfo = helpFunctions.GetFileInfo(UrsprungsDateiname.ToString(), FromUploadDir, tmpUploadFile)
                        ' RealeFilename replaces the display name of every entry in attachList, so
                        ' all files of one call get the same FileName.
                        If RealeFilename <> "" Then tmpFileInfo("FileName") = RealeFilename
                        ' Der Name des Anhanges ist in RealFilename. Wird nur bei Usern übergeben. Über Mail ist dort keiner zu finden.
                        If tmpFileInfo("ChangedFileName") <> "" Then 'Hier wird der geänderte Dateiname verwendet.
                            ' The blacklist is checked by file hash; a lookup error counts as not
                            ' blacklisted, so the file is still added.
                            If Not IsFileOnBlacklist(tmpFileInfo) Then
                                helpFunctions.WriteLog(" INFO - Die Datei [" & tmpFileInfo("FileName") & "] wird als Attachment zum Ticket mit ID=[" & tckID.ToString() & "] angelegt ...")

                                If FromUploadDir Then
                                    sourceFile = tmpUploadFile
                                Else
                                    sourceFile = Path.Combine(QuellDir, UrsprungsDateiname.ToString())
                                End If

                                ' With GROUPUPLOADDIR, a year guessed from ChangedFileName selects
                                ' a subfolder, e.g. HM_UPLOAD_DIR_2\<year>. If no year can be
                                ' guessed, the root folder is used.
                                Dim extDir = HM_UPLOAD_DIR_2
                                If GROUPUPLOADDIR = True Then
                                    ' Jahr aus dem Dateinamen ermitteln
                                    Dim yearFromFile As String = GuessFileDate(tmpFileInfo("ChangedFileName").ToString())

                                    ' Ziel-Pfad bauen
                                    If yearFromFile <> "" Then
                                        extDir = Path.Combine(HM_UPLOAD_DIR_2, yearFromFile)
                                    End If
                                End If

                                ' The year folder is only used for files coming from the upload
                                ' folder; files from the program's Attachments folder always go to
                                ' the upload root, even when GROUPUPLOADDIR is on.
                                If (FromUploadDir = True) Then
                                    ' Jahresordner anlegen, falls nicht vorhanden
                                    If Not Directory.Exists(extDir) Then
                                        Directory.CreateDirectory(extDir)
                                    End If

                                    targetPath = Path.Combine(extDir, tmpFileInfo("ChangedFileName").ToString())

                                Else
                                    ' Kopieren in den Upload-Root-Ordner.
                                    targetPath = Path.Combine(UploadDir, tmpFileInfo("ChangedFileName").ToString())
                                End If

                                helpFunctions.WriteLog(" INFO - Datei wird ins HM-Upload-Verzeichnis kopiert ...")

                                ' Fertige Datei kopieren
                                File.Copy(sourceFile, targetPath, True)
                                ' The list receives the copied target paths, not the source paths.
                                If SENDATTACHMENTS = True Then
                                    TicketAttachmentsFilenames.Add(targetPath)
                                End If

                                helpFunctions.WriteLog(" INFO - Starte INSERT in hm_Attachments")
                                GesendetAm = helpFunctions.getGermanyTime(Now())

                                ' FileSize is concatenated without quotes as a numeric literal,
                                ' and AttachmentTypID is always 1. The two statements differ only
                                ' in how CreateDate and UpdateDate are produced.
                                If (MainModule.DB_TYPE = "oci8") Then
                                    strSQL = "INSERT INTO hm_Attachment (FileName, ChangedFileName, FileExtension, FileSize, CreateDate, CreateUser, CreateUserID, UpdateDate, UpdateUser, AttachmentTypID) " &
                                                  "VALUES ('" & Replace(CStr(tmpFileInfo("FileName")), "'", "''") & "', '" & Replace(CStr(tmpFileInfo("ChangedFileName")), "'", "''") & "', '" & Replace(CStr(tmpFileInfo("Extension")), "'", "''") & "', " & tmpFileInfo("FileSize") & ", SYSDATE" & ", '" & Replace(createUserName, "'", "''") & "', " & createUserID.ToString() & ", SYSDATE, '" & Replace(createUserName, "'", "''") & "', 1)"
                                Else
                                    'Ermittlung der CreateUserID:
                                    strSQL = "INSERT INTO hm_Attachment (FileName, ChangedFileName, FileExtension, FileSize, CreateDate, CreateUser, CreateUserID, UpdateDate, UpdateUser, AttachmentTypID) " &
                                                 "VALUES ('" & Replace(CStr(tmpFileInfo("FileName")), "'", "''") & "', '" & Replace(CStr(tmpFileInfo("ChangedFileName")), "'", "''") & "', '" & Replace(CStr(tmpFileInfo("Extension")), "'", "''") & "', " & tmpFileInfo("FileSize") & ", Convert (datetime,  '" & GesendetAm & "', 104), '" & Replace(createUserName, "'", "''") & "', " & createUserID.ToString() & ", Convert (datetime,  '" & GesendetAm & "', 104), '" & Replace(createUserName, "'", "''") & "', 1)"
                                End If

                                If DEBUG_MODE = True Then
                                    helpFunctions.WriteLog(" DEBUG - <AddAttachments>: strSQL [" & strSQL & "] ", True)
                                End If

                                sqlCmd = New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
                                sqlCmd.ExecuteNonQuery()
                                Dim nextAttID As Integer = 0
                                Try
                                    ' The id of the row just inserted is taken as the highest
                                    ' AttachmentID in hm_Attachment.
                                    strSQL = "SELECT MAX(AttachmentID) as AttachmentID FROM hm_Attachment"
                                    Dim tmpDataReader As System.Data.OleDb.OleDbDataReader
                                    Dim tmpSqlCmd As New System.Data.OleDb.OleDbCommand
                                    tmpSqlCmd = New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
                                    tmpDataReader = tmpSqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                                    tmpDataReader.Read()
                                    ' MAX returns NULL on an empty table, which leaves nextAttID
                                    ' at 0 and triggers the fallback below.
                                    If Not (IsDBNull(tmpDataReader.Item("AttachmentID")) = True) Then
                                        nextAttID = CInt(tmpDataReader.Item("AttachmentID")) 'Die Attachment-ID des Events
                                    End If
                                    tmpDataReader.Close()
                                    If DEBUG_MODE = True Then
                                        helpFunctions.WriteLog(" DEBUG - <AddAttachments>: TEST: Neuer Versuch, die letzte ID zu ermitteln: [" & nextAttID.ToString() & "] ... ", True)
                                    End If
                                Catch ex As Exception
                                    Call helpFunctions.WriteLog("Fehler in <AddAttachments>: " & ex.Message())
                                    Call helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
                                    ' Any error while reading the id also leads to the
                                    ' GetLastAttachID fallback instead of aborting the file.
                                    nextAttID = 0
                                End Try
                                ' This disposes the hm_Attachment INSERT command; the reader
                                ' command created above is not disposed here.
                                sqlCmd.Dispose()

                                helpFunctions.WriteLog(" INFO - AttachmentID aus hm_Attachments wird ermittelt ...")
                                If nextAttID = 0 Then
                                    If DEBUG_MODE = True Then
                                        helpFunctions.WriteLog(" DEBUG - <AddAttachments>: Aufruf der Funktion 'GetLastAttachID' mit UserID [" & createUserID.ToString() & "] ... ", True)
                                    End If
                                    ' The fallback is called with the creating user's id.
                                    CurrentAttachmentID = GetLastAttachID(createUserID)
                                Else
                                    CurrentAttachmentID = nextAttID
                                    If DEBUG_MODE = True Then
                                        helpFunctions.WriteLog(" DEBUG - <AddAttachments>: ...die Attachment-ID wurde mit der neuen Methode ermittelt. AttID: [" & CurrentAttachmentID.ToString() & "] ... ", True)
                                    End If
                                End If
                                If DEBUG_MODE = True Then
                                    helpFunctions.WriteLog(" DEBUG - <AddAttachments>: ...als AttID wurde ermittelt: [" & CurrentAttachmentID.ToString() & "] ", True)
                                End If
                                ' If no positive id is found, the file is already copied and its
                                ' hm_Attachment row exists, but it is not linked to the ticket and
                                ' RetVal stays as it was.
                                If (CurrentAttachmentID > 0) Then
                                    'Ticket-Attachments updaten:
                                    helpFunctions.WriteLog(" INFO - Starte INSERT in hm_TicketAttachments. AttachmentID:[" & CurrentAttachmentID.ToString() & "]")
                                    strSQL = "INSERT INTO hm_TicketAttachment (TicketID, AttachmentID) VALUES (" & tckID.ToString() & ", " & CurrentAttachmentID.ToString & ")"
                                    sqlCmd = New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
                                    sqlCmd.ExecuteNonQuery()
                                    sqlCmd.Dispose()
                                    helpFunctions.WriteLog(" INFO - Attachment wurde ohne Fehler angelegt.")
                                    RetVal = True
                                End If
                            Else
                                helpFunctions.WriteLog(" INFO - Der Anhang [" & tmpFileInfo("FileName") & "] wird nicht verarbeitet, da er in der Blacklist enthalten ist.")
                                ' A blacklisted file counts as handled, so the call can return
                                ' True without any attachment being stored.
                                RetVal = True
                            End If
                        End If
                    End If
                Next
            Else
                ' Both log lines state that the upload folder is missing and that the attachments
                ' are not written to the database.
                helpFunctions.WriteLog(" INFO - Es ist kein Brivafen-UPLOAD-Verzeichnis vorhanden!: [" & UploadDir & "]")
                helpFunctions.WriteLog(" INFO - Obwohl Anhänge in Email vorhanden sind, werden diese nicht in der DB angelegt.")
            End If
        Catch ex As Exception
            ' Catches failures from Split on a Nothing attachList, from file copying, folder
            ' creation and the INSERT statements; RetVal reflects only the entries finished before
            ' the failure.
            Call helpFunctions.WriteLog("Fehler in <AddAttachments>: " & ex.Message())
            Call helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Versucht, zu einem Upload-Dateinamen die tatsächliche Datei inkl.
    ''' Backup/Archivstruktur zu finden.
    ''' </summary>
    ''' <param name="uploadDirectory">Upload- oder Attachment-Verzeichnis, das alle Dateien enthält.</param>
    ''' <param name="fileName">Gewünschter Dateiname (inkl. Erweiterung).</param>
    ''' <returns>
    ''' Voller Pfad zur Datei oder Leerstring, wenn nichts gefunden wurde.
    ''' </returns>
    ''' <remarks>
    ''' Umsetzung als Audit-Trail:
    ''' <list type="number">
    '''   <item><description>
    ''' Zunächst wird der Dateiname direkt im übergebenen Verzeichnis gesucht.
    '''   </description></item>
    '''   <item><description>
    ''' Wenn nicht auffindbar, wird versucht aus dem Dateinamen ein Datum
    ''' abzuleiten und gezielt dem passenden Jahresordner nachgegangen.
    '''   </description></item>
    '''   <item><description>
    ''' Im letzten Schritt erfolgt eine rekursive Suche über alle
    ''' Unterverzeichnisse des Upload-Verzeichnisses.
    '''   </description></item>
    ''' </list>
    ''' </remarks>
    Public Function FindUploadFile(uploadDirectory As String, fileName As String) As String
        ' Blank input returns "" at once; this also keeps a Nothing fileName away from
        ' GuessFileDate, which would throw on it.
        If String.IsNullOrWhiteSpace(uploadDirectory) Then Return String.Empty
        If String.IsNullOrWhiteSpace(fileName) Then Return String.Empty

        Dim directPath As String = IO.Path.Combine(uploadDirectory, fileName)
        If IO.File.Exists(directPath) Then
            Return directPath
        End If

        Dim dateAsString As String = GuessFileDate(fileName)
        If Not String.IsNullOrEmpty(dateAsString) Then
            ' GuessFileDate returns only a four-digit year, so this checks
            ' uploadDirectory\<year>\fileName.
            Dim datedPath As String = IO.Path.Combine(uploadDirectory, dateAsString, fileName)
            If IO.File.Exists(datedPath) Then
                Return datedPath
            End If
        End If

        Try
            ' Only access and I/O errors are swallowed; a missing uploadDirectory raises
            ' DirectoryNotFoundException, which derives from IOException, and so also ends in "".
            ' An ArgumentException, e.g. for invalid characters in the pattern, reaches the
            ' caller.
            Dim matches() As String = IO.Directory.GetFiles(uploadDirectory, fileName, IO.SearchOption.AllDirectories)
            If matches.Length > 0 Then
                Return matches(0)
            End If
        Catch ex As UnauthorizedAccessException
        Catch ex As IO.IOException
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Ermittelt anhand der Datei-Namenskonventionen ein Jahr, das zur
    ''' Auffindung innerhalb der Archive genutzt werden kann.
    ''' </summary>
    ''' <param name="fileName">Der zu prüfende Dateiname.</param>
    ''' <returns>
    ''' Ein Jahr als String (z.B. "2025") oder ein Leerstring, wenn kein Datum
    ''' eindeutig ableitbar ist.
    ''' </returns>
    Public Function GuessFileDate(fileName As String) As String
        Dim result As String = String.Empty
        ' The base name ends at the first dot, so "report.v2.pdf" gives "report". Only this length
        ' chooses the probe offsets; the probes themselves read the full fileName. A Nothing
        ' fileName throws here.
        Dim dotIndex As Integer = fileName.IndexOf("."c)
        Dim baseName As String

        If dotIndex >= 0 Then
            baseName = fileName.Substring(0, dotIndex)
        Else
            baseName = fileName
        End If

        Dim fileLength As Integer = baseName.Length
        ' Years later than the current year are rejected by TryGetYear, so the accepted range
        ' grows each calendar year.
        Dim currentYear As Integer = DateTime.Now.Year

        ' Base-name lengths 31 to 34 probe the offsets in the order 7, 8, 6, 4, 3, 2 and return
        ' the first match. Probes whose result is ignored repeat offsets that have already failed
        ' and so leave result empty. Only the final offset-0 probe can still supply a year.
        If fileLength >= 31 AndAlso fileLength <= 34 Then
            If TryGetYear(fileName, 7, currentYear, result) Then Return result
            If TryGetYear(fileName, 8, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            If TryGetYear(fileName, 7, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            TryGetYear(fileName, 7, currentYear, result)
            If TryGetYear(fileName, 2, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            TryGetYear(fileName, 4, currentYear, result)
            Dim plainYear As String = String.Empty
            ' plainYear keeps a failed offset-0 probe from touching result; on a match it replaces
            ' whatever result holds.
            If TryGetYear(fileName, 0, currentYear, plainYear) Then result = plainYear
            Return result
        End If

        ' Length 30 uses the same pattern, starting at offset 4: 4, 6, 7, 3, 2, then offset 0 as
        ' the last fallback.
        If fileLength = 30 Then
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            If TryGetYear(fileName, 7, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            TryGetYear(fileName, 7, currentYear, result)
            If TryGetYear(fileName, 2, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            TryGetYear(fileName, 4, currentYear, result)
            Dim plainYear As String = String.Empty
            If TryGetYear(fileName, 0, currentYear, plainYear) Then result = plainYear
            Return result
        End If

        ' Length 29 tries offsets 3, 4, 6, 7, 2, then offset 0.
        If fileLength = 29 Then
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            If TryGetYear(fileName, 6, currentYear, result) Then Return result
            TryGetYear(fileName, 7, currentYear, result)
            If TryGetYear(fileName, 2, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            TryGetYear(fileName, 4, currentYear, result)
            Dim plainYear As String = String.Empty
            If TryGetYear(fileName, 0, currentYear, plainYear) Then result = plainYear
            Return result
        End If

        ' Lengths 23 to 28, 14 and 13 try offsets 2, 3, 4 and finally offset 0.
        If (fileLength >= 23 AndAlso fileLength <= 28) OrElse fileLength = 14 OrElse fileLength = 13 Then
            If TryGetYear(fileName, 2, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            If TryGetYear(fileName, 4, currentYear, result) Then Return result
            TryGetYear(fileName, 4, currentYear, result)
            Dim plainYear As String = String.Empty
            If TryGetYear(fileName, 0, currentYear, plainYear) Then result = plainYear
            Return result
        End If

        ' For 19 to 22 characters offset 4 is tried first, but a year at offset 0 overrides it;
        ' e.g. if offset 0 reads "2019" and offset 4 reads "2020", the result is "2019".
        If fileLength >= 19 AndAlso fileLength <= 22 Then
            TryGetYear(fileName, 4, currentYear, result)
            Dim plainYear As String = String.Empty
            If TryGetYear(fileName, 0, currentYear, plainYear) Then result = plainYear
            Return result
        End If

        ' For 17 and 18 the order is reversed: offset 0 first, then a match at offset 4 overrides
        ' it.
        If fileLength = 18 OrElse fileLength = 17 Then
            TryGetYear(fileName, 0, currentYear, result)
            Dim extendedYear As String = String.Empty
            If TryGetYear(fileName, 4, currentYear, extendedYear) Then result = extendedYear
            Return result
        End If

        ' Length 16 returns the first match in the order 0, 3, 4.
        If fileLength = 16 Then
            If TryGetYear(fileName, 0, currentYear, result) Then Return result
            If TryGetYear(fileName, 3, currentYear, result) Then Return result
            TryGetYear(fileName, 4, currentYear, result)
            Return result
        End If

        ' Length 15 probes offsets 0, 2, 3 and 4 in turn, each match overriding the previous one,
        ' so the match at the highest offset wins.
        If fileLength = 15 Then
            TryGetYear(fileName, 0, currentYear, result)
            Dim extendedYear As String = String.Empty
            If TryGetYear(fileName, 2, currentYear, extendedYear) Then result = extendedYear
            extendedYear = String.Empty
            If TryGetYear(fileName, 3, currentYear, extendedYear) Then result = extendedYear
            extendedYear = String.Empty
            If TryGetYear(fileName, 4, currentYear, extendedYear) Then result = extendedYear
            Return result
        End If

        ' Any other base-name length, including very short or very long names, yields no year.
        Return String.Empty
    End Function

    Private Function TryGetYear(fileName As String, startPosition As Integer, currentYear As Integer, ByRef result As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        ' Guards Substring: a probe needs four characters starting at startPosition, e.g. offset 7
        ' on a 10-character name (7 + 4 = 11 > 10) is rejected.
        If startPosition < 0 OrElse startPosition + 4 > fileName.Length Then Return False

        Dim candidate As String = fileName.Substring(startPosition, 4)

        Dim parsedYear As Integer
        If Integer.TryParse(candidate, parsedYear) Then
            ' The bounds are exclusive at 2000: "2000" and "1999" are rejected, while "2001" up to
            ' the current year are accepted. result is only written on success, so a failed probe
            ' leaves the caller's value unchanged.
            If parsedYear > 2000 AndAlso parsedYear <= currentYear Then
                result = parsedYear.ToString()
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Looks up the file's FileHash in hm_DocumentBlacklist and returns True only when a matching
    ''' row has a non-null, non-empty DocumentName. Any database error is logged and reported as
    ''' False, so the file is treated as not blacklisted.
    ''' </summary>
    Private Function IsFileOnBlacklist(ByVal tmpFileInfo As Hashtable) As Boolean
        Dim tmpSqlCmd As New System.Data.OleDb.OleDbCommand
        Dim RetVal As Boolean = False
        Dim strSQL As String
        strSQL = "SELECT DocumentName FROM hm_DocumentBlacklist WHERE DocumentHash = '" & tmpFileInfo("FileHash") & "'"
        Try
            tmpSqlCmd = New System.Data.OleDb.OleDbCommand(strSQL, sqlConn)
            Dim objResult As System.Data.OleDb.OleDbDataReader
            objResult = tmpSqlCmd.ExecuteReader(CommandBehavior.SingleRow)
            objResult.Read()
            ' HasRows decides whether a matching row exists; when none is found, the DocumentName
            ' column is never read.
            If (objResult.HasRows = True) Then
                If Not (IsDBNull(objResult.Item("DocumentName")) = True) Then
                    If Not (objResult.Item("DocumentName") = "") Then
                        RetVal = True
                    End If
                End If
            End If
            objResult.Close()
        Catch ex As Exception
            Call helpFunctions.WriteLog("Fehler in <IsFileOnBlacklist>: " & ex.Message())
            Call helpFunctions.WriteLog(" SQL-CMD:[" & strSQL & "]")
        End Try
        Return RetVal
    End Function


End Module
