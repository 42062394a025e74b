' Stand-in for the OLE DB provider and SQL Server: this file is compiled into ElroRix in place of
' System.Data.OleDb and hands the SQL to MariaDB through MySqlConnector (see TSqlToMariaDb.vb).
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Takes the OLE DB connection string that CreateSQLConnection builds and opens MariaDB instead.
    ''' </summary>
    ''' <remarks>
    ''' The object holds no physical connection. Open only checks that the server can be reached,
    ''' and every command borrows a pooled connection for the time it runs (its results are read
    ''' into memory, see OleDbCommand). The service creates a new OleDbConnection for nearly every
    ''' call and never closes the old ones, and it runs commands while readers are still open, so
    ''' holding a connection here would leak them and clash with open readers. The service keeps
    ''' no session state (no transactions, temporary tables or @@IDENTITY), so nothing is lost.
    ''' </remarks>
    Public Class OleDbConnection

        Private _connectionString As String = ""
        Private _mariaDbConnectionString As String = ""
        Private _state As ConnectionState = ConnectionState.Closed

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = If(value, "")
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return _state
            End Get
        End Property

        Public Sub Open()
            If _state = ConnectionState.Open Then
                Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            End If
            _mariaDbConnectionString = ToMariaDbConnectionString(_connectionString)
            ' Fails here, as the provider would, when the server cannot be reached.
            Using probe As MySqlConnection = OpenMariaDb()
            End Using
            _state = ConnectionState.Open
        End Sub

        Public Sub Close()
            _state = ConnectionState.Closed
        End Sub

        ''' <summary>
        ''' A pooled MariaDB connection, opened, with the session settings the service needs.
        ''' The caller closes it.
        ''' </summary>
        Friend Function OpenMariaDb() As MySqlConnection
            Dim conn As New MySqlConnection(_mariaDbConnectionString)
            Try
                conn.Open()
                ' The service escapes its literals only by doubling ' (SQL Server rules), so a
                ' backslash must stay an ordinary character. GETDATE() (NOW()) must give the
                ' service's own clock, which it mixes with dates it makes from VB's Now. The pool
                ' resets each session when it is handed out again, so this runs for every command.
                Dim offset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now)
                Dim zone As String = If(offset < TimeSpan.Zero, "-", "+") & offset.Duration().ToString("hh\:mm")
                Using setSession As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@SESSION.sql_mode, ',NO_BACKSLASH_ESCAPES'), time_zone = '" & zone & "'", conn)
                    setSession.ExecuteNonQuery()
                End Using
            Catch
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function

        ''' <summary>
        ''' Maps Server/Data Source (host or host,port), Database/Initial Catalog, UID/User ID and
        ''' PWD/Password; every other key (the provider's name, encryption, ...) is ignored.
        ''' </summary>
        Friend Shared Function ToMariaDbConnectionString(oleDbConnectionString As String) As String
            Dim builder As New MySqlConnectionStringBuilder()
            Dim hasProvider As Boolean = False

            For Each part As String In oleDbConnectionString.Split(";"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq <= 0 Then Continue For
                Dim key As String = part.Substring(0, eq).Trim().ToLowerInvariant()
                Dim value As String = part.Substring(eq + 1).Trim()
                If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
                    value = value.Substring(1, value.Length - 2)
                End If

                Select Case key
                    Case "provider"
                        hasProvider = True
                    Case "server", "data source", "address", "addr"
                        If value.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase) Then value = value.Substring(4)
                        Dim comma As Integer = value.IndexOf(","c)
                        If comma >= 0 Then
                            builder.Port = CUInt(value.Substring(comma + 1).Trim())
                            value = value.Substring(0, comma).Trim()
                        End If
                        builder.Server = value
                    Case "database", "initial catalog"
                        builder.Database = value
                    Case "uid", "user id"
                        builder.UserID = value
                    Case "pwd", "password"
                        builder.Password = value
                End Select
            Next

            ' As with OLE DB, a string without a provider (the "odbc" setting builds one) is refused.
            If Not hasProvider Then
                Throw New ArgumentException("An OLE DB Provider was not specified in the ConnectionString.")
            End If

            builder.CharacterSet = "utf8mb4"
            builder.SslMode = MySqlSslMode.None
            ' Literals are sent as the service wrote them; a backslash is no escape character.
            builder.NoBackslashEscapes = True
            ' "@@SESSION.sql_mode" and the like must reach the server untouched.
            builder.AllowUserVariables = True
            ' SQL Server reports the rows matched by an UPDATE, not the rows changed.
            builder.UseAffectedRows = False
            ' Flags come back as numbers, never as Boolean; CHAR(36) columns stay strings.
            builder.TreatTinyAsBoolean = False
            builder.GuidFormat = MySqlGuidFormat.None
            ' A zero date comes back as DateTime.MinValue instead of throwing.
            builder.ConvertZeroDateTime = True

            Return builder.ConnectionString
        End Function

    End Class

End Namespace
