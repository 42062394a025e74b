' Stand-in for the OLE DB provider and SQL Server: this file is compiled into ElroRix in place of
' System.Data.OleDb and hands the SQL to MariaDB through MySqlConnector (see TSqlToMariaDb.vb).

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' A result set that OleDbCommand has already read into memory. It holds no connection, so
    ''' leaving it open (as the service often does) costs nothing.
    ''' </summary>
    Public Class OleDbDataReader

        Private ReadOnly _names As String()
        Private ReadOnly _rows As List(Of Object())
        Private _position As Integer = -1
        Private _closed As Boolean = False

        Friend Sub New(names As String(), rows As List(Of Object()))
            _names = names
            _rows = rows
        End Sub

        Public Function Read() As Boolean
            CheckOpen("Read")
            If _position < _rows.Count Then _position += 1
            Return _position < _rows.Count
        End Function

        ''' <summary>True when the statement produced a row, whatever Read has done since.</summary>
        Public ReadOnly Property HasRows As Boolean
            Get
                CheckOpen("HasRows")
                Return _rows.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' The value of a column of the current row, DBNull.Value for NULL. The name is matched
        ''' exactly first, then ignoring case. Throws when there is no current row (Read not called
        ''' or returned False): the service relies on that.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                CheckOpen("Item")
                Dim ordinal As Integer = Array.IndexOf(_names, name)
                If ordinal < 0 Then
                    ordinal = Array.FindIndex(_names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                End If
                If ordinal < 0 Then Throw New IndexOutOfRangeException(name)
                If _position < 0 OrElse _position >= _rows.Count Then
                    Throw New InvalidOperationException("No data exists for the row/column.")
                End If
                Return _rows(_position)(ordinal)
            End Get
        End Property

        ''' <summary>May be called more than once.</summary>
        Public Sub Close()
            _closed = True
        End Sub

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return _closed
            End Get
        End Property

        ''' <summary>For ExecuteScalar: the first column of the first row, or Nothing.</summary>
        Friend Function FirstValue() As Object
            If _rows.Count = 0 OrElse _names.Length = 0 Then Return Nothing
            Return _rows(0)(0)
        End Function

        Private Sub CheckOpen(member As String)
            If _closed Then
                Throw New InvalidOperationException("Invalid attempt to call " & member & " when reader is closed.")
            End If
        End Sub

    End Class

End Namespace
