' Loads one help desk ticket from an OleDb database into public fields, together with its contact,
' supporter, group, category, client and location details, and works out which users should get
' mail about it. loadTicketID or loadTicketData runs one joined query, then fills the supporter,
' group, interest and category tables, the first and latest event texts and the contact's
' location. A DataLoaded flag makes later calls return at once until reloadTicketData clears it.
' loadSupportRecipients builds a recipient table from those tables and the global mail settings,
' and the two getSupportRecipients functions cache its result for the creation and the update
' case. Every query runs on the shared sqlConn, which has to be open already, because no method
' here opens it.
Imports System.Data.OleDb

''' <summary>
''' One instance holds one ticket. loadTicketData overwrites a field only when its column is not
''' null, so a field keeps its initializer, Nothing, or a value a caller set before loading whenever
''' the database has no value for it.
''' </summary>
Public Class newTicketClass
    ''' <summary>
    ''' Set to True only at the very end of a successful loadTicketData, so a load that fails part
    ''' way is tried again on the next call. reloadTicketData is the only method here that resets
    ''' it.
    ''' </summary>
    Private DataLoaded As Boolean = False

    ''' <summary>
    ''' Filled by loadLongDescription with the text of the ticket's earliest event, after relative
    ''' index.php image sources have been given the HTTPURL prefix.
    ''' </summary>
    Public ticketLongText As String = ""
    Public ticketShortText As String
    Public MailSubject As String = ""
    ''' <summary>
    ''' loadTicketData copies the contact's name here only while the field is still empty or
    ''' Nothing, so a name set before loading takes precedence.
    ''' </summary>
    Public ticketContactName As String
    ''' <summary>
    ''' When both ContactPrename and ContactSurname are still empty after the column reads,
    ''' loadTicketData fills them by splitting the contact name at a semicolon.
    ''' </summary>
    Public ContactPrename As String
    Public ContactSurname As String
    Public ContactSalutation As String
    Public ticketContactEmail As String
    Public ticketRealContactName As String
    Public ticketRealContactEmail As String
    Public ticketContactLang As String
    Public ticketPrio As String
    Public ticketPrioText As String
    Public ticketAttachments As String = ""
    Public ticketID As Int32
    Public ticketDesireDate As String
    Public isEmailResponse As Boolean
    Public isEmailDomainValid As Boolean
    Public answerTo As String
    Public ticketCreateDate As String
    Public ticketStatus As String
    Public ticketStatusText As String
    Public ticketCreateUserID As Int32
    Public ticketCreateUserName As String
    Public ticketImportStatus As String
    Public ticketIFrameID As String
    Public ticketSLAID As Int32
    Public ticketServiceID As Int32
    Public EscalationLevel As String
    ''' <summary>
    ''' LastEventID comes from GetLastTicketEventID. LastEventDescription comes from a separate
    ''' query that only looks at events with TicketStatusID 17, 2, 1 or 13, so the two values are
    ''' filled independently.
    ''' </summary>
    Public LastEventID As Integer
    Public LastEventDescription As String = ""

    ''' <summary>
    ''' Visual Basic array bounds are upper bounds, so each of these arrays has
    ''' MAX_MAILRECIPIENTS_NUMBER + 1 rows and two columns, with indexes 0 and 1.
    ''' </summary>
    Public RecipientsArray(MAX_MAILRECIPIENTS_NUMBER, 1) As String
    Public CCsArray(MAX_MAILRECIPIENTS_NUMBER, 1) As String
    Public addMailAsDokument As Boolean
    Public ActivityID As Integer = 0
    Public TicketTypeID As Integer = 0
    ''' <summary>
    ''' The default "Ticket" stays in place when the ticket has no TypeID or the type row is
    ''' missing.
    ''' </summary>
    Public TicketTypeName As String = "Ticket"

    Public Property IncidentUrgencyID As Integer = 0

    Public Property IncidentImpactID As Integer = 0

    ''' <summary>
    ''' Holds the GroupID column as text, set through implicit conversion when the ticket is loaded.
    ''' </summary>
    Public ticketGroupID As String
    Public ticketSupporterID As Int32
    Public ticketCategory1ID As Int32
    ''' <summary>
    ''' A category ID of zero counts as no category in the recipient rules of loadSupportRecipients.
    ''' </summary>
    Public ticketCategory2ID As Int32 = 0
    Public ticketPrioID As Int32
    Public ticketUniqID As String
    Public ticketContactID As Int32
    Public ticketIsSerial As Boolean

    Public FormularID As Int32
    Public TicketTemplateID As Int32

    ''' <summary>
    ''' SupporterName and SupporterEMail are first set from the supporter joined on the ticket's
    ''' SupporterID. loadTicketData can then replace them from the Supporters table.
    ''' </summary>
    Public SupporterName As String = ""
    Public SupporterEMail As String = ""
    Public SupporterSendmail As String = ""
    Public GroupName As String = ""
    Public CreateUserName As String = ""
    Public UpdateUserName As String = ""
    Public Category1Name As String = ""
    Public Category2Name As String = ""
    Public UpdateDate As String = ""

    Public ImportantContact As String = ""
    Public ContactCompany As String = ""
    Public ContactStreet As String = ""
    Public ContactZip As String = ""
    Public ContactCity As String = ""
    Public ContactPhone As String = ""
    ''' <summary>
    ''' The Contact location fields are filled only by setLocationDataForContact, and only for
    ''' levels whose ID is above zero. A level that is zero or null keeps its earlier value, which
    ''' is 0 for a new instance.
    ''' </summary>
    Public ContactRoomID As Integer = 0
    Public ContactFloorID As Integer = 0
    Public ContactBuildingID As Integer = 0
    Public ContactLocationID As Integer = 0
    Public ContactLogGroupID As Integer = 0
    Public ContactLocationStructureID As Integer = 0

    Public UserCompany As String = ""
    Public UserStreet As String = ""
    Public UserZip As String = ""
    Public UserCity As String = ""
    Public UserPhone As String = ""

    ''' <summary>
    ''' The three client fields come from the hm_TicketMandant link that has Active = 1. They keep
    ''' their defaults when the ticket has no such link.
    ''' </summary>
    Public MandantenID As Int32 = 0
    Public Mandant As String = ""
    Public MandantenSendFromAdress As String = ""

    Public Created As Boolean = True

    Public isProblem As Integer = TICKETDEFAULT_ISPROBLEM

    ''' <summary>
    ''' Keyed by user ID. Each value is a user object that the code reads through .Name and .Email.
    ''' loadTicketData and setSupporters replace the whole table; they do not merge into it.
    ''' </summary>
    Public Supporters As New Hashtable
    ''' <summary>
    ''' Each value here is itself a Hashtable of supporters keyed by user ID. loadSupportRecipients
    ''' casts these values and walks them.
    ''' </summary>
    Public Groups As New Hashtable
    ''' <summary>
    ''' Filled only when NOTIFYINTERESTUSERS is True. Otherwise it stays the empty table created
    ''' here.
    ''' </summary>
    Public InterestUsers As New Hashtable
    ''' <summary>
    ''' An empty string means the names have not been fetched yet. If a lookup returns "", the next
    ''' getter call queries again.
    ''' </summary>
    Private GroupNames As String = ""
    Private SupporterNames As String = ""

    ''' <summary>
    ''' Filled by GetSupporterForCategories from both category IDs. loadTicketData fills it even
    ''' when both IDs are 0.
    ''' </summary>
    Public CategorySupporters As New Hashtable

    ''' <summary>
    ''' Each flag pairs with the table declared below it. Once a flag is set, its table is returned
    ''' as it stands. reloadTicketData does not clear these flags, so recipients worked out before a
    ''' reload are still returned after it.
    ''' </summary>
    Private SupportRecipientsForNewTicketLoaded As Boolean = False
    Private SupportRecipientsForNewTicket As Hashtable
    Private SupportRecipientsForUpdatedTicketLoaded As Boolean = False
    Private SupportRecipientsForUpdatedTicket As New Hashtable


    ''' <summary>
    ''' Sets the ID and then loads. loadTicketData returns at once when DataLoaded is already True,
    ''' so on an instance that already holds a ticket this only changes ticketID, and every other
    ''' field keeps the earlier ticket's data. reloadTicketData forces a fresh read.
    ''' </summary>
    Public Function loadTicketID(ByVal newTicketID As Int32) As Boolean
        ticketID = newTicketID

        loadTicketID = loadTicketData()
    End Function

    ''' <summary>
    ''' Works out the creation recipients once per instance. Later calls return the same Hashtable
    ''' object, so any change a caller makes to it shows up in later calls too.
    ''' </summary>
    Public Function getSupportRecipientsForNewTicket() As Hashtable
        If SupportRecipientsForNewTicketLoaded = False Then
            SupportRecipientsForNewTicket = loadSupportRecipients(True)
            SupportRecipientsForNewTicketLoaded = True
        End If

        getSupportRecipientsForNewTicket = SupportRecipientsForNewTicket
    End Function

    ''' <summary>
    ''' Same caching for the update case, with its own flag. The creation list and the update list
    ''' are built independently and can contain the same users.
    ''' </summary>
    Public Function getSupportRecipientsForUpdatedTicket() As Hashtable
        If SupportRecipientsForUpdatedTicketLoaded = False Then
            SupportRecipientsForUpdatedTicket = loadSupportRecipients(False)
            SupportRecipientsForUpdatedTicketLoaded = True
        End If

        getSupportRecipientsForUpdatedTicket = SupportRecipientsForUpdatedTicket
    End Function

    Public Function getGroupNames() As String
        If GroupNames = "" Then
            ' The lookup runs with whatever ticketID holds at the time. It needs no loaded ticket
            ' data, only the ID.
            GroupNames = getTicketGroupNames(ticketID)
        End If
        getGroupNames = GroupNames
    End Function

    Public Function getSupporterNames() As String
        If SupporterNames = "" Then
            ' Same caching rule as getGroupNames: an empty result is fetched again on every call.
            SupporterNames = getTicketSupporterNames(ticketID)
        End If
        getSupporterNames = SupporterNames
    End Function

    ''' <summary>
    ''' Returns True at once when the ticket is already loaded, and returns False without a query
    ''' when ticketID is zero or negative. Otherwise one joined query fills the scalar fields, and
    ''' several follow-up queries fill the tables and texts. Any exception is logged, the function
    ''' returns its default False and DataLoaded stays False. Fields filled before the failure keep
    ''' their new values.
    ''' </summary>
    Public Function loadTicketData() As Boolean
        If DataLoaded = True Then
            loadTicketData = True
            Exit Function
        End If
        Dim ticketDataCommand As New OleDbCommand
        Dim ticketDataReader As OleDbDataReader
        Try
            If ticketID > 0 Then
                ' Every join is a LEFT join, so a row comes back whenever the ticket exists, and a
                ' missing contact, supporter, category, group, client or type only produces nulls
                ' that the IsDBNull checks below skip. If a join matches several rows, for example
                ' several workflow activities for the ticket, only the first row returned is read.
                ' ticketID is an Int32, so the WHERE clause always ends in a plain number.
                Dim ticketDataSQL As String = "SELECT hm_Ticket.ID, hm_Ticket.ContactID, hm_Ticket.EscalationLevel, " & _
                    " hm_Ticket.TicketDescr, hm_Ticket.UpdateDate, " & _
                    " hm_Ticket.CategoryID1, hm_Ticket.CategoryID2, Cat1.name Category1Name, Cat2.name Category2Name, hm_Ticket.CreateDate,hm_Ticket.UpdateDate, hm_Ticket.CreateUserID, CreateUser.name CreateUserName, hm_Ticket.UpdateUserID, UpdateUser.name UpdateUserName, " & _
                    " hm_Ticket.SupporterID, Supporter.name SupporterName, Supporter.email SupporterMail, Supporter.sendEmail, " & _
                    " hm_TicketStatus.Descr StatusText, hm_TicketPrio.Descr PrioText, " & _
                    " hm_Groups.name GroupName, hm_Ticket.GroupID, " & _
                    " hm_Contacts.name ContactName, hm_Contacts.phone ContactPhone, hm_Company.company ContactCompany, " & _
                    " hm_Contacts.Surname ContactSurname, hm_Contacts.Prename ContactPrename, hm_Contacts.Salutation ContactSalutation, " & _
                    " hm_Contacts.street ContactStreet, hm_Contacts.important ImportantContact, hm_Contacts.plz ContactZip, hm_Contacts.city ContactCity , hm_Contacts.email ContactEmail, hm_Contacts.sendEmails ContactSendEmails, " & _
                    " UserContact.phone UserPhone, UserCompanyTable.company UserCompany, " & _
                    " UserContact.street UserStreet, UserContact.plz UserZip, UserContact.city UserCity, hm_Ticket.SLAID, hm_Ticket.ServiceID, Activity.ActivityID, " & _
                    " hm_Mandant.ID MandantenID, hm_Mandant.Mandant, hm_Mandant.SendFromAdress MandantenSendFromAdress, hm_TicketType.type_name TicketTypeName" & _
                    " FROM hm_Ticket " & _
                    " LEFT JOIN hm_Contacts ON hm_Ticket.ContactID = hm_Contacts.contact_id " & _
                    " LEFT JOIN hm_Company ON hm_Contacts.CompanyID = hm_Company.CompanyID " & _
                    " LEFT JOIN hm_Users Supporter ON hm_Ticket.SupporterID = Supporter.user_id " & _
                    " LEFT JOIN hm_Contacts UserContact ON Supporter.user_id = UserContact.user_id " & _
                    " LEFT JOIN hm_Company UserCompanyTable ON UserContact.CompanyID = UserCompanyTable.CompanyID " & _
                    " LEFT JOIN hm_TicketPrio ON hm_Ticket.TicketPrioID = hm_TicketPrio.TicketPrioID " & _
                    " LEFT JOIN hm_TicketStatus ON hm_Ticket.TicketStatusID = hm_TicketStatus.ID " & _
                    " LEFT JOIN hm_Categories Cat1 ON hm_Ticket.CategoryID1 = Cat1.id " & _
                    " LEFT JOIN hm_Categories Cat2 ON hm_Ticket.CategoryID2 = Cat2.id " & _
                    " LEFT JOIN hm_Groups ON hm_Ticket.GroupID = hm_Groups.group_id " & _
                    " LEFT JOIN hm_Users CreateUser ON CreateUser.user_id = hm_Ticket.CreateUserID " & _
                    " LEFT JOIN hm_Users UpdateUser ON UpdateUser.user_id = hm_Ticket.UpdateUserID " & _
                    " LEFT JOIN hm_WF_Activity Activity ON Activity.TicketID = hm_Ticket.ID " & _
                    " LEFT JOIN hm_TicketMandant ON hm_TicketMandant.TicketID = hm_Ticket.ID AND Active = 1 " & _
                    " LEFT JOIN hm_Mandant ON hm_Mandant.ID = hm_TicketMandant.MandantenID  " & _
                    " LEFT JOIN hm_TicketType ON hm_TicketType.type_id = hm_Ticket.TypeID " & _
                    " WHERE hm_Ticket.id = " & ticketID

                ticketDataCommand = New OleDbCommand(ticketDataSQL, sqlConn)
                ' SingleRow tells the provider that only one row is needed, which matches the
                ' single Read below.
                ticketDataReader = ticketDataCommand.ExecuteReader(CommandBehavior.SingleRow)
                ' The Read result is not checked. For a ticket ID with no row, the first column
                ' access throws and the outer handler logs it, closes the reader, and the function
                ' returns False.
                ticketDataReader.Read()
                ' Each column is copied only when it is not null. The copies rely on implicit
                ' conversion, so a column type that does not fit its field throws into the outer
                ' handler and fails the whole load.
                If Not IsDBNull(ticketDataReader("SupporterName")) Then
                    SupporterName = ticketDataReader("SupporterName")
                End If
                If Not IsDBNull(ticketDataReader("EscalationLevel")) Then
                    EscalationLevel = ticketDataReader("EscalationLevel")
                End If
                If Not IsDBNull(ticketDataReader("TicketDescr")) Then
                    ticketShortText = ticketDataReader("TicketDescr")
                End If
                If Not IsDBNull(ticketDataReader("SupporterID")) Then
                    ticketSupporterID = ticketDataReader("SupporterID")
                End If
                If Not IsDBNull(ticketDataReader("ContactID")) Then
                    ticketContactID = ticketDataReader("ContactID")
                End If

                ' The category names come from the two hm_Categories joins. They stay empty when
                ' the ticket's category ID does not match a category row.
                If Not IsDBNull(ticketDataReader("Category1Name")) Then
                    Category1Name = ticketDataReader("Category1Name")
                End If
                If Not IsDBNull(ticketDataReader("Category2Name")) Then
                    Category2Name = ticketDataReader("Category2Name")
                End If
                If Not IsDBNull(ticketDataReader("CategoryID1")) Then
                    ticketCategory1ID = ticketDataReader("CategoryID1")
                End If
                If Not IsDBNull(ticketDataReader("CategoryID2")) Then
                    ticketCategory2ID = ticketDataReader("CategoryID2")
                End If

                If Not IsDBNull(ticketDataReader("GroupName")) Then
                    GroupName = ticketDataReader("GroupName")
                End If
                If Not IsDBNull(ticketDataReader("GroupID")) Then
                    ticketGroupID = ticketDataReader("GroupID")
                End If

                ' The status and priority texts come from their lookup tables, not from the ticket
                ' row. An unknown status or priority ID leaves these fields unchanged.
                If Not IsDBNull(ticketDataReader("StatusText")) Then
                    ticketStatusText = ticketDataReader("StatusText")
                End If

                If Not IsDBNull(ticketDataReader("PrioText")) Then
                    ticketPrioText = ticketDataReader("PrioText")
                End If

                If Not IsDBNull(ticketDataReader("SupporterMail")) Then
                    SupporterEMail = ticketDataReader("SupporterMail")
                End If
                If Not IsDBNull(ticketDataReader("sendEmail")) Then
                    SupporterSendmail = ticketDataReader("sendEmail")
                End If

                If Not IsDBNull(ticketDataReader("ImportantContact")) Then
                    ImportantContact = ticketDataReader("ImportantContact")
                End If

                If Not IsDBNull(ticketDataReader("ContactCompany")) Then
                    ContactCompany = ticketDataReader("ContactCompany")
                End If

                If Not IsDBNull(ticketDataReader("ContactStreet")) Then
                    ContactStreet = ticketDataReader("ContactStreet")
                End If

                If Not IsDBNull(ticketDataReader("ContactZip")) Then
                    ContactZip = ticketDataReader("ContactZip")
                End If

                If Not IsDBNull(ticketDataReader("ContactCity")) Then
                    ContactCity = ticketDataReader("ContactCity")
                End If

                If Not IsDBNull(ticketDataReader("ContactPhone")) Then
                    ContactPhone = ticketDataReader("ContactPhone")
                End If
                If Not IsDBNull(ticketDataReader("ContactPrename")) Then
                    ContactPrename = ticketDataReader("ContactPrename")
                End If
                If Not IsDBNull(ticketDataReader("ContactSurname")) Then
                    ContactSurname = ticketDataReader("ContactSurname")
                End If
                If Not IsDBNull(ticketDataReader("ContactSalutation")) Then
                    ContactSalutation = ticketDataReader("ContactSalutation")
                End If
                If Not IsDBNull(ticketDataReader("ContactEmail")) Then
                    ' The contact's own address is used only when no contact email was set before
                    ' loading and the contact has sendEmails = 1. A value put in
                    ' ticketContactEmail by the caller therefore takes precedence. A null
                    ' ContactSendEmails counts as not 1.
                    If ticketContactEmail = "" Then
                        If Not IsDBNull(ticketDataReader("ContactSendEmails")) AndAlso Convert.ToInt32(ticketDataReader("ContactSendEmails")) = 1 Then
                            ticketContactEmail = ticketDataReader("ContactEmail")
                        End If
                    End If
                End If
                If Not IsDBNull(ticketDataReader("ContactName")) Then
                    If ticketContactName = "" Then
                        ticketContactName = ticketDataReader("ContactName")
                    End If
                End If
                ' Splits a name stored as "surname;prename". For "A;B", ContactSurname becomes "A"
                ' and ContactPrename becomes "B". A name with no semicolon yields a one-element
                ' array, so CName(1) throws, the empty Catch swallows the exception, and both
                ' fields stay as they were. Any text after a second semicolon is ignored.
                Try
                    ' Visual Basic string equality treats Nothing as equal to "", so fields that
                    ' were never set also count as empty here.
                    If ContactSurname = "" And ContactPrename = "" Then
                        If Not IsDBNull(ticketDataReader("ContactName")) Then
                            Dim CName As String()
                            CName = ticketDataReader("ContactName").Split(";")
                            ContactPrename = CName(1)
                            ContactSurname = CName(0)
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' The User fields come from the contact record linked to the assigned supporter's
                ' user ID, not from the ticket's own contact.
                If Not IsDBNull(ticketDataReader("UserCompany")) Then
                    UserCompany = ticketDataReader("UserCompany")
                End If

                If Not IsDBNull(ticketDataReader("UserStreet")) Then
                    UserStreet = ticketDataReader("UserStreet")
                End If

                If Not IsDBNull(ticketDataReader("UserZip")) Then
                    UserZip = ticketDataReader("UserZip")
                End If

                If Not IsDBNull(ticketDataReader("UserCity")) Then
                    UserCity = ticketDataReader("UserCity")
                End If

                If Not IsDBNull(ticketDataReader("UserPhone")) Then
                    UserPhone = ticketDataReader("UserPhone")
                End If

                ' SLAID and ServiceID stay 0 in a new instance when the ticket row has nulls in
                ' these columns.
                If Not IsDBNull(ticketDataReader("SLAID")) Then
                    ticketSLAID = ticketDataReader("SLAID")
                End If
                If Not IsDBNull(ticketDataReader("ServiceID")) Then
                    ticketServiceID = ticketDataReader("ServiceID")
                End If

                ' Stays 0 when no hm_WF_Activity row references this ticket.
                If Not IsDBNull(ticketDataReader("ActivityID")) Then
                    ActivityID = ticketDataReader("ActivityID")
                End If

                If Not IsDBNull(ticketDataReader("MandantenID")) Then
                    MandantenID = ticketDataReader("MandantenID")
                End If
                If Not IsDBNull(ticketDataReader("Mandant")) Then
                    Mandant = ticketDataReader("Mandant")
                End If
                If Not IsDBNull(ticketDataReader("MandantenSendFromAdress")) Then
                    MandantenSendFromAdress = ticketDataReader("MandantenSendFromAdress")
                End If
                ' The date is stored as text through implicit conversion of the column value.
                If Not IsDBNull(ticketDataReader("CreateDate")) Then
                    ticketCreateDate = ticketDataReader("CreateDate")
                End If
                If Not IsDBNull(ticketDataReader("TicketTypeName")) Then
                    TicketTypeName = ticketDataReader("TicketTypeName")
                End If

                ' The reader is closed before the follow-up calls below, so that those calls can
                ' run their own commands and readers on the same sqlConn.
                ticketDataReader.Close()
                ticketDataCommand.Dispose()


                ' Replaces the table loaded by any earlier call. setSupporters does the same
                ' outside a full load.
                Supporters = getTicketSupporter(ticketID)
                ' When the setting is off, InterestUsers is left as it was. loadSupportRecipients
                ' checks the same setting again before it uses the table.
                If NOTIFYINTERESTUSERS = True Then InterestUsers = getTicketInterestUser(ticketID)
                If Supporters.Count > 0 Then
                    ' Each iteration overwrites both fields, so with several supporters the entry
                    ' enumerated last wins. Hashtable enumeration order is not insertion order, so
                    ' which supporter that is cannot be predicted from the data.
                    For Each supporterEntry As DictionaryEntry In Supporters
                        SupporterName = supporterEntry.Value.Name
                        SupporterEMail = supporterEntry.Value.Email
                    Next
                End If
                Groups = getTicketGroups(ticketID)

                ' Runs with both IDs even when they are 0. The recipient rules decide later
                ' whether the result is used.
                CategorySupporters = GetSupporterForCategories(ticketCategory1ID, ticketCategory2ID)

                ' loadLongDescription also writes ticketLongText itself, and this assignment
                ' stores the same value again. A ticket without a matching event makes this call
                ' throw, which fails the whole load.
                ticketLongText = loadLongDescription()

                LastEventID = GetLastTicketEventID(ticketID)
                ' Like the long text, this throws when no event with a listed status exists, and
                ' the exception reaches the handler below.
                LastEventDescription = loadLastTicketEventDescription()

                ' Runs last. Its own failures are caught inside it and reported only through its
                ' return value, which is ignored here, so a location problem never fails the
                ' ticket load.
                setLocationDataForContact(ticketContactID)

                loadTicketData = True
                ' Reached only when every step above has finished without an exception.
                DataLoaded = True
            Else
                ' For ticketID 0 or below nothing is read, DataLoaded stays False and the other
                ' fields keep their values.
                loadTicketData = False
            End If

        Catch ex As Exception
            ' Only the exception text reaches the log. Callers see nothing but the False return
            ' value.
            WriteLog("Fehler in <Ticket.loadTicketData>: " & ex.Message)
            If ticketDataReader IsNot Nothing Then ticketDataReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears the flag and loads again. Scalar fields whose columns are now null keep their
    ''' previous values. The cached group names, supporter names and recipient tables are not reset.
    ''' </summary>
    Public Function reloadTicketData() As Boolean
        DataLoaded = False
        reloadTicketData = loadTicketData()
    End Function

    ''' <summary>
    ''' Refreshes Supporters from the database without a full reload and returns that same table.
    ''' SupporterName and SupporterEMail are not updated here.
    ''' </summary>
    Public Function setSupporters() As Hashtable
        Supporters = getTicketSupporter(ticketID)
        setSupporters = Supporters
    End Function

    ''' <summary>
    ''' Refreshes Groups the same way, without touching the other fields or the cached recipient
    ''' tables.
    ''' </summary>
    Public Function setGroups() As Hashtable
        Groups = getTicketGroups(ticketID)
        setGroups = Groups
    End Function


    ''' <summary>
    ''' Reads the text of the ticket's earliest event by CreateDate and adds the HTTPURL prefix to
    ''' relative index.php image sources. Both branches concatenate the Int32 ticketID into the SQL.
    ''' </summary>
    Private Function loadLongDescription() As String
        Dim ticketDescriptionCommand As New OleDbCommand
        Dim ticketDescriptionReader As OleDbDataReader
        Dim LongText As String

        Dim SqlStr As String
        ' The oci8 branch limits the sorted rows with rownum and only takes events with
        ' TicketStatusID 1 or 17. The other branch uses TOP 1 over all events of the ticket. Both
        ' take the earliest event by CreateDate.
        If DB_TYPE = "oci8" Then
            SqlStr = "SELECT EventDescr FROM (SELECT EventDescr FROM hm_TicketEvent WHERE TicketID = " & ticketID & " AND (TicketStatusID = 1 OR TicketStatusID = 17) ORDER BY CreateDate ASC) WHERE rownum < 2"
        Else
            SqlStr = "SELECT TOP 1 EventDescr FROM hm_TicketEvent WHERE TicketID = " & ticketID & " ORDER BY CreateDate ASC"
        End If

        ' Runs on the shared connection. loadTicketData has already closed its own reader before
        ' it calls this method.
        ticketDescriptionCommand = New OleDbCommand(SqlStr, sqlConn)
        ticketDescriptionReader = ticketDescriptionCommand.ExecuteReader(CommandBehavior.SingleRow)

        ' With no matching event the reader is closed and the column access throws. This method
        ' is called inside loadTicketData's Try, so the whole ticket load fails and is retried on
        ' the next call.
        If Not ticketDescriptionReader.Read() Then ticketDescriptionReader.Close()

        If Not IsDBNull(ticketDescriptionReader("EventDescr")) Then
            LongText = ticketDescriptionReader("EventDescr")
        Else
            LongText = ""
        End If


        ticketDescriptionReader.Close()

        ' Only the exact, case-sensitive text src="index.php is rewritten. With HTTPURL set to
        ' "X/", src="index.php?id=5" becomes src="X/index.php?id=5". Sources in single quotes and
        ' sources with other paths are left unchanged. No separator is added, so HTTPURL has to
        ' end with whatever the link needs.
        LongText = LongText.Replace("src=""index.php", "src=""" & HTTPURL & "index.php")

        ' The field is written here as well as returned, so it is set even when a caller ignores
        ' the return value.
        ticketLongText = LongText

        Return LongText

    End Function

    ''' <summary>
    ''' Takes the event with the highest ID among those with TicketStatusID 17, 2, 1 or 13, which is
    ''' the newest by ID rather than by CreateDate. The query has no row limit; SingleRow and the
    ''' single Read take only the first row of the descending order.
    ''' </summary>
    Private Function loadLastTicketEventDescription() As String
        Dim ticketDescriptionCommand As New OleDbCommand
        Dim ticketDescriptionReader As OleDbDataReader
        Dim Description As String

        Dim SqlStr As String = "SELECT EventDescr FROM hm_TicketEvent WHERE (TicketStatusID = 17 OR TicketStatusID = 2 OR TicketStatusID = 1 OR TicketStatusID = 13) AND TicketID = " & ticketID & " ORDER BY ID DESC"

        ticketDescriptionCommand = New OleDbCommand(SqlStr, sqlConn)
        ticketDescriptionReader = ticketDescriptionCommand.ExecuteReader(CommandBehavior.SingleRow)

        ' As in loadLongDescription, when no event matches, the reader is closed and the column
        ' read below throws. The exception reaches loadTicketData's handler.
        If Not ticketDescriptionReader.Read() Then ticketDescriptionReader.Close()

        If Not IsDBNull(ticketDescriptionReader("EventDescr")) Then
            Description = ticketDescriptionReader("EventDescr")
        Else
            Description = ""
        End If

        ticketDescriptionReader.Close()

        ' The field is set here as well as returned, which matches the assignment in
        ' loadTicketData.
        LastEventDescription = Description

        Return Description
    End Function

    ''' <summary>
    ''' Builds a Hashtable of mail recipients keyed by user ID, for a new ticket when TicketCreated
    ''' is True and for an edit otherwise. Each branch first tries one source from a fixed cascade:
    ''' assigned supporters, else group members, else category supporters, else a configured
    ''' fallback list. It then adds the always-notify sources. Duplicate keys are skipped, so a user
    ''' found by an earlier step keeps the entry from that step. On an exception the error is logged
    ''' and the recipients gathered so far are returned.
    ''' </summary>
    Public Function loadSupportRecipients(TicketCreated As Boolean) As Hashtable
        Dim currentUser As New User
        Dim Recipients As New Hashtable
        Dim defaultSupporters As Hashtable

        Try
            ' Fills the tables that the rules below read. If this load fails, the tables keep
            ' their earlier contents. With ticketID 0, for example, Supporters, Groups and
            ' CategorySupporters stay empty and both category IDs stay 0, so only the fallback
            ' list and the default list can add anyone.
            loadTicketData()
            ' für eine Ticketerstellung
            If TicketCreated = True Then
                ' An die Supporter
                If Me.Supporters.Count > 0 Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: " & Me.Supporters.Count & " Supporter zugewiesen ")

                    If MAILSUPPORTCREATESUPPORTER = "1" Then

                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Mailversand an Supporter aktiviert ")

                        For Each supporterID As DictionaryEntry In Me.Supporters
                            ' The key is the user ID from Supporters, so the same user can never
                            ' be added twice by the later steps.
                            If Not Recipients.ContainsKey(supporterID.Key) Then
                                Recipients.Add(supporterID.Key, supporterID.Value)
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]   als Empfängern zugefügt... ")
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                            End If
                        Next
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Mailversand an Supporter nicht aktiviert ")
                    End If
                Else
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Keine Supporter zugewiesen...")
                    ' | aber Gruppe
                    If Me.Groups.Count > 0 Then

                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ... aber Gruppe(n) ")

                        ' The value 1 uses group members only when no supporter is assigned. The
                        ' value 2, handled further down, adds them in every case. With 2 this step
                        ' is skipped, so a ticket with groups but no supporters gets its group
                        ' members only from that later block.
                        If MAILSUPPORTCREATEGROUP = 1 Then

                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Keine Supporter zugewiesen, aber Gruppe(n) ")

                            ' An Supporter der Gruppen
                            For Each groupID As DictionaryEntry In Me.Groups
                                ' A supporter who belongs to two groups is added once, under
                                ' whichever group is enumerated first.
                                For Each supporterID As DictionaryEntry In CType(groupID.Value, Hashtable)
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Aus Gruppe [" & groupID.Key & "] Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter aus Gruppe [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next

                            Next
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Mailversand an Gruppe(wenn kein Supporter) nicht aktiviert ")
                        End If
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ...und keine Gruppe(n)")
                        ' Either category ID above zero is enough. CategorySupporters was already
                        ' loaded for both IDs in loadTicketData.
                        If ticketCategory1ID > 0 Or ticketCategory2ID > 0 Then
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Es sind Kategorien zugewiesen...")

                            If MAILSUPPORTCREATECATEGORY = "1" Then
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ... Supporter über Kategorien werden ermittelt")

                                ' An Supporter der Kategorie
                                For Each supporterID As DictionaryEntry In Me.CategorySupporters
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Aus Kategorie Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter aus Kategorie [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Mailversand an Kategorie(wenn kein Supporter) nicht aktiviert ")
                            End If
                        Else
                            ' Keine Supporter eingetragen, wer wird dann vom Ticket benachrichtigt???
                            ' An Standard Empfänger(e) aus der Config senden
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Keine Supporter, Grppen oder Kategorien zugewiesen... ")

                            If MAILSUPPORTCREATEFALLBACK <> "" Then
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> ... versand an Standardempfänger... ")

                                ' The setting is passed unchanged to GetSupporterForUserIDs. Only
                                ' an empty setting turns this step off.
                                defaultSupporters = GetSupporterForUserIDs(MAILSUPPORTCREATEFALLBACK)
                                For Each supporterID As DictionaryEntry In defaultSupporters
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Standardempfänger [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Standardempfänger [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next

                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ... kein versand an Standardempfänger. ")
                            End If

                        End If ' Category
                    End If
                End If


                ' An die Gruppe immer
                ' setting MAILSUPPORTCREATEGROUP
                ' = "" => Nicht zusätzl. Empf. hinzufügen
                ' = 2 => Benachrichtigung risk. anschliessend immer an die zugewiesene Gruppe schicken (Supporter kommen aus Gruppe wenn noch nicht zugewiesen)
                If MAILSUPPORTCREATEGROUP = "2" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Empfänger aus Gruppe(immer) werden ermittelt, " & Me.Groups.Count & " Gruppen gesetzt  ")
                    If Me.Groups.Count > 0 Then

                        ' An Supporter der Gruppen
                        For Each groupID As DictionaryEntry In Me.Groups
                            For Each supporterID As DictionaryEntry In CType(groupID.Value, Hashtable)
                                If Not Recipients.ContainsKey(supporterID.Key) Then
                                    Recipients.Add(supporterID.Key, supporterID.Value)
                                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Aus Gruppe [" & groupID.Key & "] Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                Else
                                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter aus Gruppe [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                End If
                            Next
                        Next

                    End If ' Group.count
                End If

                ' MAILSUPPORTCREATECATEGORY follows the same pattern: "1" applies only inside the
                ' cascade, and "2" applies here in every case where a category ID is above zero.
                If MAILSUPPORTCREATECATEGORY = "2" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Empfänger aus Kategorie immer benachrichtigen...  ")
                    If ticketCategory1ID > 0 Or ticketCategory2ID > 0 Then
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ...es sind Kategorien gesetzt  ")


                        ' An Supporter der Kategorie
                        For Each supporterID As DictionaryEntry In Me.CategorySupporters
                            If Not Recipients.ContainsKey(supporterID.Key) Then
                                Recipients.Add(supporterID.Key, supporterID.Value)
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Aus Kategorien Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Supporter aus Kategorien [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                            End If
                        Next

                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: ...es sind keine Kategorien gesetzt  ")
                    End If
                End If

                ' Grundsätzlich notifizieren
                If MAILSUPPORTCREATEDEFAULT <> "" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Standardempfänger immer benachrichtigen  ")

                    defaultSupporters = GetSupporterForUserIDs(MAILSUPPORTCREATEDEFAULT)
                    For Each supporterID As DictionaryEntry In defaultSupporters
                        If Not Recipients.ContainsKey(supporterID.Key) Then
                            Recipients.Add(supporterID.Key, supporterID.Value)
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Standardempfänger [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerstellung: Standardempfänger [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                        End If
                    Next

                End If

            Else
                ' Eine Ticketbearbeitung

                'An alle Supporter
                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketbearbeitung: " & Me.Supporters.Count & " Supporter zugewiesen ")
                ' The edit branch mirrors the creation cascade with the MAILSUPPORTEDIT settings,
                ' and then adds the user of the previous ticket event.
                If Me.Supporters.Count > 0 Then

                    If MAILSUPPORTEDITSUPPORTER = "1" Then
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Mailversand an Supporter aktiviert ")

                        For Each supporterID As DictionaryEntry In Me.Supporters
                            If Not Recipients.ContainsKey(supporterID.Key) Then
                                Recipients.Add(supporterID.Key, supporterID.Value)
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">] als Empfängern zugefügt... ")
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                            End If
                        Next
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Mailversand an Supporter nicht aktiviert ")
                    End If
                Else
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Keine Supporter zugewiesen, " & Me.Groups.Count & " Gruppen ")
                    ' | aber Gruppe
                    If Me.Groups.Count > 0 Then

                        ' As in creation, 1 means group members are used only when no supporter is
                        ' assigned, and 2 is handled in the always block below.
                        If MAILSUPPORTEDITGROUP = 1 Then
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Keine Supporter zugewiesen, aber Gruppe(n) ")

                            ' An Supporter der Gruppen
                            For Each groupID As DictionaryEntry In Me.Groups
                                For Each supporterID As DictionaryEntry In CType(groupID.Value, Hashtable)
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Aus Gruppe [" & groupID.Key & "] Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter aus Gruppe [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next

                            Next
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Mailversand an Gruppe(wenn kein Supporter) nicht aktiviert ")
                        End If
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: ...und keine Gruppe(n)")
                        If ticketCategory1ID > 0 Or ticketCategory2ID > 0 Then
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Es sind Kategorien zugewiesen...")

                            If MAILSUPPORTEDITCATEGORY = 1 Then
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: ... Supporter über Kategorien werden ermittelt")

                                ' An Supporter der Kategorie
                                For Each supporterID As DictionaryEntry In Me.CategorySupporters
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Aus Kategorie Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter aus Kategorie [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Mailversand an Kategorie(wenn kein Supporter) nicht aktiviert ")
                            End If
                        Else
                            ' Keine Supporter eingetragen, wer wird dann vom Ticket benachrichtigt???
                            ' An Standard Empfänger(e) aus der Config senden
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Keine Supporter, Grppen oder Kategorien zugewiesen... ")

                            ' Only reached when the ticket has no supporters, no groups and
                            ' neither category ID is above zero.
                            If MAILSUPPORTEDITFALLBACK <> "" Then
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> ... versand an Standardempfänger... ")

                                defaultSupporters = GetSupporterForUserIDs(MAILSUPPORTEDITFALLBACK)
                                For Each supporterID As DictionaryEntry In defaultSupporters
                                    If Not Recipients.ContainsKey(supporterID.Key) Then
                                        Recipients.Add(supporterID.Key, supporterID.Value)
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Standardempfänger [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                                    Else
                                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Standardempfänger [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                                    End If
                                Next

                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: ... kein versand an Standardempfänger. ")
                            End If

                        End If ' Category
                    End If
                End If
                ' An die Gruppe immer
                ' setting MAILSUPPORTEDITGROUP
                ' = "" => Nicht zusätzl. Empf. hinzufügen
                ' = 2 => Benachrichtigung risk. anschliessend immer an die zugewiesene Gruppe schicken (Supporter kommen aus Gruppe wenn noch nicht zugewiesen)
                If MAILSUPPORTEDITGROUP = "2" And Me.Groups.Count > 0 Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Empfänger aus Gruppe(immer) werden ermittelt, " & Me.Groups.Count & " Gruppen gesetzt  ")

                    ' An Supporter der Gruppen
                    For Each groupID As DictionaryEntry In Me.Groups
                        For Each supporterID As DictionaryEntry In CType(groupID.Value, Hashtable)
                            If Not Recipients.ContainsKey(supporterID.Key) Then
                                Recipients.Add(supporterID.Key, supporterID.Value)
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Aus Gruppe [" & groupID.Key & "] Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter aus Gruppe [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                            End If
                        Next
                    Next
                Else
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Empfänger aus Gruppe(immer) werden nicht ermittelt, " & Me.Groups.Count & " Gruppen gesetzt  ")
                End If

                If MAILSUPPORTEDITCATEGORY = "2" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Empfänger aus Kategorie immer benachrichtigen...  ")
                    ' The condition is the bitwise Or of the two IDs, so any nonzero result
                    ' counts: 5 Or 0 gives 5 and passes, 0 Or 0 gives 0 and fails. A negative ID
                    ' passes here, whereas the creation branch requires an ID above zero.
                    If ticketCategory1ID Or ticketCategory2ID Then
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: ...es sind Kategorien gesetzt  ")

                        ' An Supporter der Kategorie
                        For Each supporterID As DictionaryEntry In CategorySupporters
                            If Not Recipients.ContainsKey(supporterID.Key) Then
                                Recipients.Add(supporterID.Key, supporterID.Value)
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Aus Kategorien Supporter [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                            Else
                                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Supporter aus Kategorien [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                            End If
                        Next
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: ...es sind keine Kategorien gesetzt  ")
                    End If
                End If


                ' Grundsätzlich notifizieren
                If MAILSUPPORTEDITDEFAULT <> "" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Standardempfänger immer benachrichtigen  ")

                    ' Users listed in MAILSUPPORTEDITDEFAULT are added on every edit, after the
                    ' group and category blocks.
                    defaultSupporters = GetSupporterForUserIDs(MAILSUPPORTEDITDEFAULT)
                    For Each supporterID As DictionaryEntry In defaultSupporters
                        If Not Recipients.ContainsKey(supporterID.Key) Then
                            Recipients.Add(supporterID.Key, supporterID.Value)
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Standardempfänger [" & supporterID.Value.Name & " <" & supporterID.Value.Email & ">]  als Empfängern zugefügt...")
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Standardempfänger [" & supporterID.Value.Name & "] als Empfänger schon enthalten... ")
                        End If
                    Next
                End If

                ' letzten bearbeiter benachrichtigen
                If MAILSUPPORTEDITLASTUSER = "1" Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Benutzer der letzten Bearbeitung soll informiert werden...")
                    Dim preLastUser As New User
                    preLastUser = GetUserForPreLastTicketevent(ticketID)
                    If preLastUser.sendmail = True Then
                        If Not Recipients.ContainsKey(preLastUser.UserID) Then
                            Recipients.Add(preLastUser.UserID, preLastUser)
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Benutzer der letzten Bearbeitung [" & preLastUser.Name & "] als Empfängern zugefügt...")
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Benutzer der letzten Bearbeitung [" & preLastUser.Name & "] als Empfänger schon enthalten... ")
                        End If
                    Else
                        If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Ticketerbearbeitung: Mailversand an Benutzer der letzten Bearbeitung [" & preLastUser.Name & "] ist deaktiviert.")
                    End If
                End If
            End If

            ' Interest users are added in both cases after every other source. A user already
            ' present from another source keeps that entry and is not marked as an interest
            ' recipient.
            If NOTIFYINTERESTUSERS Then
                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients>  Mailversand an Interssierten Kreis aktiviert ")
                If InterestUsers.Count > 0 Then
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> In.Kreis: " & InterestUsers.Count & " Interssierte zugewiesen ")

                    For Each interestID As DictionaryEntry In InterestUsers
                        If Not Recipients.ContainsKey(interestID.Key) Then
                            ' SentToType is set only on users that this step actually adds.
                            interestID.Value.SentToType = "Interest"
                            Recipients.Add(interestID.Key, interestID.Value)
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Interssierter Benutzer [" & interestID.Value.Name & " <" & interestID.Value.Email & ">]   als Empfängern zugefügt... ")
                        Else
                            If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Interssierter Benutzer [" & interestID.Value.Name & "] als Empfänger schon enthalten... ")
                        End If
                    Next
                Else
                    If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Keine Benutzer im Interssierten Kreis ")
                End If
            Else
                If DEBUG_MODE Then WriteLog("DEBUG - <loadSupportRecipients> Mailversand an Interssierten Kreis nicht aktiviert ")
            End If
        Catch ex As Exception
            ' Err.Number and Err.Description describe the caught exception. The partial Recipients
            ' table is still returned below.
            lo = "[" & Now() & "] " & vbTab & "(ERROR,loadSupportRecipients): " & Err.Number & ", " & Err.Description
            WriteLog(lo)
        End Try

        ' Returns a new table on each call. The caching lives in the two getSupportRecipients
        ' functions.
        loadSupportRecipients = Recipients
    End Function

    ''' <summary>
    ''' Reads the employee record linked to the contact and stores its location, building, floor and
    ''' room IDs, together with the level and log group of the most specific level present. It does
    ''' nothing and returns False when ASSETDESK is off or ContactID is not above zero. It returns
    ''' True only after a complete read.
    ''' </summary>
    Public Function setLocationDataForContact(ByVal ContactID As Int32) As Boolean
        Dim LocationDataCmd As New OleDbCommand
        Dim LocationDataReader As OleDbDataReader
        Dim SqlStr As String
        Dim setData As Boolean = False

        If ASSETDESK = True AndAlso ContactID > 0 Then
            Try
                ' Each LogGroup join matches one level by RefType, and the same number is stored
                ' in ContactLocationStructureID below when that level is chosen. The contact ID is
                ' an Int32 concatenated into the WHERE clause.
                SqlStr = "SELECT E.RoomID, E.BuildingID, E.FloorID, E.LocationID, " & _
                        " LGRoom.LogGroupID RoomLogGroupID, LGFloor.LogGroupID FloorLogGroupID," & _
                        "LGBuilding.LogGroupID BuildingLogGroupID, LGLocation.LogGroupID LocationLogGroupID " & _
                        " FROM hm_Contacts C " & _
                        " LEFT JOIN hm_ContactToEmployee CTE ON CTE.ContactID = C.contact_id " & _
                        " LEFT JOIN Employee E ON CTE.EmployeeID = E.EmployeeID " & _
                        " LEFT JOIN LogGroup LGRoom ON LGRoom.RefID = E.RoomID AND LGRoom.RefType = 8 " & _
                        " LEFT JOIN LogGroup LGFloor ON LGFloor.RefID = E.FloorID AND LGFloor.RefType = 16 " & _
                        " LEFT JOIN LogGroup LGBuilding ON LGBuilding.RefID = E.BuildingID AND LGBuilding.RefType = 15 " & _
                        " LEFT JOIN LogGroup LGLocation ON LGLocation.RefID = E.LocationID AND LGLocation.RefType = 9 " & _
                        " WHERE c.contact_id = " & ContactID

                LocationDataCmd = New OleDbCommand(SqlStr, sqlConn)
                LocationDataReader = LocationDataCmd.ExecuteReader(CommandBehavior.SingleRow)
                ' The Read result is not checked. A contact ID with no row makes the first column
                ' access throw into the handler below.
                LocationDataReader.Read()

                ' The checks run from the widest level to the narrowest, and each one overwrites
                ' the structure ID and the log group, so the narrowest level present wins. For
                ' example, LocationID 4, BuildingID 7, FloorID 0 and RoomID null give
                ' ContactLocationID 4, ContactBuildingID 7, structure ID 15 and the building's log
                ' group.
                If Not IsDBNull(LocationDataReader("LocationID")) AndAlso Convert.ToInt32(LocationDataReader("LocationID")) > 0 Then
                    ContactLocationID = LocationDataReader("LocationID")
                    ContactLocationStructureID = 9
                    ContactLogGroupID = LocationDataReader("LocationLogGroupID")
                End If
                If Not IsDBNull(LocationDataReader("BuildingID")) AndAlso Convert.ToInt32(LocationDataReader("BuildingID")) > 0 Then
                    ContactBuildingID = LocationDataReader("BuildingID")
                    ContactLocationStructureID = 15
                    ContactLogGroupID = LocationDataReader("BuildingLogGroupID")
                End If
                If Not IsDBNull(LocationDataReader("FloorID")) AndAlso Convert.ToInt32(LocationDataReader("FloorID")) > 0 Then
                    ContactFloorID = LocationDataReader("FloorID")
                    ContactLocationStructureID = 16
                    ContactLogGroupID = LocationDataReader("FloorLogGroupID")
                End If
                If Not IsDBNull(LocationDataReader("RoomID")) AndAlso Convert.ToInt32(LocationDataReader("RoomID")) > 0 Then
                    ContactRoomID = LocationDataReader("RoomID")
                    ContactLocationStructureID = 8
                    ContactLogGroupID = LocationDataReader("RoomLogGroupID")
                End If
                LocationDataReader.Close()
                LocationDataCmd.Dispose()

                setData = True
                ' The SQL text is logged only in debug mode, after the fields have been set.
                If DEBUG_MODE Then WriteLog("DEBUG - <setLocationDataForContact> SQL:  " & SqlStr)
                If DEBUG_MODE Then WriteLog("DEBUG - <setLocationDataForContact> Standortdaten für Kontakt wurden gesetzt: RoomID [" & ContactRoomID & "] FloorID [" & ContactFloorID & "] BuildingID [" & ContactBuildingID & "] LocationID [" & ContactLocationID & "] ContactLocationStructureID [" & ContactLocationStructureID & "] ContactLogGroupID [" & ContactLogGroupID & "] ")

            Catch ex As Exception
                WriteLog("Fehler in <setLocationDataForContact>: " & ex.Message)
                ' The reader is closed and the command disposed here. The return value stays False.
                If LocationDataReader IsNot Nothing Then LocationDataReader.Close()
                LocationDataCmd.Dispose()
            End Try
        End If
        ' Also False when the method was skipped entirely, so callers cannot tell a skipped lookup
        ' from a failed one by the return value alone.
        Return setData
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The Hashtables and recipient arrays are shared with
    ''' the original, so adding to a clone's Supporters also changes the original, while assigning a
    ''' new table, as setSupporters does, affects only the copy. DataLoaded and the cache flags are
    ''' copied too, so a clone of a loaded ticket does not query again.
    ''' </summary>
    Public Function Clone() As newTicketClass
        Clone = Me.MemberwiseClone()
    End Function


End Class
