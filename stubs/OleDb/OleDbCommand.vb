' Stand-in for the OLE DB provider and SQL Server: this file is compiled into ElroRix in place of
' System.Data.OleDb and hands the SQL to MariaDB through MySqlConnector (see TSqlToMariaDb.vb).
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Runs one T-SQL statement: binds the ? markers by position, rewrites the T-SQL idioms for
    ''' MariaDB and runs it on a pooled connection.
    ''' </summary>
    ''' <remarks>
    ''' ExecuteReader reads the whole result into memory before it returns, so any number of
    ''' readers can stay open on one OleDbConnection while other commands run, as the SQL Server
    ''' providers allow.
    ''' </remarks>
    Public Class OleDbCommand
        Implements IDisposable

        Private _commandText As String = ""
        Private _connection As OleDbConnection
        Private ReadOnly _parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            _connection = connection
        End Sub

        Public Property CommandText As String
            Get
                Return _commandText
            End Get
            Set(value As String)
                _commandText = If(value, "")
            End Set
        End Property

        Public Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>Returns the number of rows matched (not only changed), as SQL Server does.</summary>
        Public Function ExecuteNonQuery() As Integer
            Using conn As MySqlConnection = OpenFor("ExecuteNonQuery")
                Using cmd As New MySqlCommand(MariaDbText(), conn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        ''' <summary>
        ''' Runs the statement and returns its first result set, read into memory; with SingleRow
        ''' only its first row. A statement without a result set (the service runs a DELETE this way)
        ''' gives a reader without rows.
        ''' </summary>
        Public Function ExecuteReader(behavior As CommandBehavior) As OleDbDataReader
            Using conn As MySqlConnection = OpenFor("ExecuteReader")
                Using cmd As New MySqlCommand(MariaDbText(), conn)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then
                                Dim names(reader.FieldCount - 1) As String
                                For i As Integer = 0 To names.Length - 1
                                    names(i) = reader.GetName(i)
                                Next
                                Dim rows As New List(Of Object())
                                While reader.Read()
                                    Dim values(names.Length - 1) As Object
                                    reader.GetValues(values)
                                    rows.Add(values)
                                    If (behavior And CommandBehavior.SingleRow) <> 0 Then Exit While
                                End While
                                Return New OleDbDataReader(names, rows)
                            End If
                        Loop While reader.NextResult()
                    End Using
                End Using
            End Using
            Return New OleDbDataReader(New String() {}, New List(Of Object()))
        End Function

        ''' <summary>The first column of the first row; Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Dim reader As OleDbDataReader = ExecuteReader(CommandBehavior.SingleRow)
            Return reader.FirstValue()
        End Function

        ''' <summary>Nothing to free: may be called any number of times, with or without a connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function OpenFor(method As String) As MySqlConnection
            If _connection Is Nothing Then
                Throw New InvalidOperationException(method & ": Connection property has not been initialized.")
            End If
            If _connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException(method & " requires an open and available Connection. The connection's current state is closed.")
            End If
            Return _connection.OpenMariaDb()
        End Function

        Private Function MariaDbText() As String
            Return TSqlToMariaDb.Translate(_commandText, _parameters.Values())
        End Function

    End Class

End Namespace
