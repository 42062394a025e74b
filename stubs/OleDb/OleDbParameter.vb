' Stand-in for the OLE DB provider and SQL Server: this file is compiled into ElroRix in place of
' System.Data.OleDb and hands the SQL to MariaDB through MySqlConnector (see TSqlToMariaDb.vb).

Namespace Global.System.Data.OleDb

    ''' <summary>The OLE DB types the service names (values as in System.Data.OleDb).</summary>
    Public Enum OleDbType
        VarWChar = 202
        LongVarWChar = 203
    End Enum

    ''' <summary>One value for a ? marker. Name, type and size are accepted and not used.</summary>
    Public Class OleDbParameter

        Private _value As Object

        Friend Sub New(value As Object)
            _value = value
        End Sub

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                _value = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The parameters of a command. As with OLE DB, they are bound to the ? markers by their
    ''' position; the names ("?", "@p1", duplicates) mean nothing.
    ''' </summary>
    Public Class OleDbParameterCollection

        Private ReadOnly _items As New List(Of OleDbParameter)

        Public Function Add(parameterName As String, oleDbType As OleDbType) As OleDbParameter
            Return AddWithValue(parameterName, Nothing)
        End Function

        Public Function Add(parameterName As String, oleDbType As OleDbType, size As Integer) As OleDbParameter
            Return AddWithValue(parameterName, Nothing)
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter(value)
            _items.Add(parameter)
            Return parameter
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Function Values() As List(Of Object)
            Return _items.ConvertAll(Function(p) p.Value)
        End Function

    End Class

End Namespace
