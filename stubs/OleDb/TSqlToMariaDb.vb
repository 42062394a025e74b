' Stand-in for the OLE DB provider and SQL Server: this file is compiled into ElroRix in place of
' System.Data.OleDb and hands the SQL to MariaDB through MySqlConnector. It turns the service's
' T-SQL into MariaDB SQL.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Binds the ? markers of a T-SQL statement and rewrites the T-SQL idioms MariaDB does not
    ''' understand, working on tokens grouped by parentheses (never on the text inside literals).
    ''' </summary>
    ''' <remarks>
    ''' Rules (inner parentheses first):
    '''   GETDATE()                       -> NOW()
    '''   DATEDIFF(part, a, b)            -> TIMESTAMPDIFF(UNIT, a, b) on a and b cut to the part,
    '''                                      so boundaries are counted as in SQL Server
    '''   DATEADD(part, n, x)             -> DATE_ADD(x, INTERVAL n UNIT)
    '''   CONVERT(datetime, 'text', 104)  -> TIMESTAMP'yyyy-MM-dd HH:mm:ss' (parsed here by the style)
    '''   CHARINDEX(a, b)                 -> LOCATE(a, b);  ISNULL(a, b) -> IFNULL(a, b)
    '''   COL_LENGTH(table, column)       -> a lookup in information_schema.COLUMNS
    '''   INFORMATION_SCHEMA.COLUMNS      -> the same, limited to the current database
    '''   a + 'text' + b                  -> CONCAT(a, 'text', b) (a chain with a string literal)
    '''   LIKE 'pattern'                  -> [x] classes of one character and \ made literal
    '''   COLLATE Latin1_General_CI_AS    -> COLLATE utf8mb4_uca1400_as_ci
    '''   SELECT TOP n ...                -> SELECT ... LIMIT n
    '''   INSERT ... OUTPUT INSERTED.c .. -> INSERT ... RETURNING c
    '''   UPDATE t SET ... FROM t JOIN .. -> UPDATE t JOIN .. SET ...
    '''   [name], "name"                  -> `name`
    ''' The ? markers are replaced by literals first, so a value counts as the literal it stands for
    ''' and its text is never scanned for T-SQL. Literals are written with '' only: the session runs
    ''' with NO_BACKSLASH_ESCAPES.
    ''' </remarks>
    Friend NotInheritable Class TSqlToMariaDb

        Private Enum TokenKind
            Space       ' white space; a comment becomes one space
            Word        ' name, keyword or @@variable, dots included (hm_Ticket.ID)
            Quoted      ' [name] or "name": an identifier in T-SQL; Text is the name
            Str         ' 'text' or N'text'; Text is the value without quotes
            Num
            Marker      ' ?
            Symbol
            Group       ' ( Items )
            Made        ' written by a rule: Text, or Items when it wraps other nodes
        End Enum

        Private NotInheritable Class Node
            Public Kind As TokenKind
            Public Text As String
            Public Items As List(Of Node)
            Public Closed As Boolean = True

            Public Sub New(kind As TokenKind, text As String)
                Me.Kind = kind
                Me.Text = text
            End Sub

            Public Function IsWord(ParamArray names() As String) As Boolean
                If Kind <> TokenKind.Word Then Return False
                For Each name As String In names
                    If String.Equals(name, Text, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Function

            Public Function IsSymbol(symbol As String) As Boolean
                Return Kind = TokenKind.Symbol AndAlso Text = symbol
            End Function
        End Class

        ' T-SQL date part -> MariaDB unit and the DATE_FORMAT that cuts a date to that unit.
        Private Shared ReadOnly DateParts As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
            {"year", {"YEAR", "%Y-01-01"}}, {"yyyy", {"YEAR", "%Y-01-01"}}, {"yy", {"YEAR", "%Y-01-01"}},
            {"quarter", {"QUARTER", Nothing}}, {"qq", {"QUARTER", Nothing}}, {"q", {"QUARTER", Nothing}},
            {"month", {"MONTH", "%Y-%m-01"}}, {"mm", {"MONTH", "%Y-%m-01"}}, {"m", {"MONTH", "%Y-%m-01"}},
            {"week", {"WEEK", Nothing}}, {"wk", {"WEEK", Nothing}}, {"ww", {"WEEK", Nothing}},
            {"day", {"DAY", "%Y-%m-%d"}}, {"dd", {"DAY", "%Y-%m-%d"}}, {"d", {"DAY", "%Y-%m-%d"}},
            {"hour", {"HOUR", "%Y-%m-%d %H:00:00"}}, {"hh", {"HOUR", "%Y-%m-%d %H:00:00"}},
            {"minute", {"MINUTE", "%Y-%m-%d %H:%i:00"}}, {"mi", {"MINUTE", "%Y-%m-%d %H:%i:00"}}, {"n", {"MINUTE", "%Y-%m-%d %H:%i:00"}},
            {"second", {"SECOND", "%Y-%m-%d %H:%i:%s"}}, {"ss", {"SECOND", "%Y-%m-%d %H:%i:%s"}}, {"s", {"SECOND", "%Y-%m-%d %H:%i:%s"}}
        }

        ' Words that end an operand of + (and so are no operand themselves).
        Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "DISTINCT", "TOP", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "SET", "VALUES", "CASE", "WHEN",
            "THEN", "ELSE", "END", "IN", "IS", "LIKE", "AS", "BY", "JOIN", "EXISTS", "BETWEEN", "UNION", "ESCAPE"}

        ' Words that may follow a table name where no alias is given.
        Private Shared ReadOnly ClauseWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "ON", "ORDER", "GROUP", "HAVING", "UNION", "LIMIT"}

        ''' <summary>The MariaDB text for a T-SQL statement and the values of its ? markers.</summary>
        Public Shared Function Translate(sql As String, values As IList(Of Object)) As String
            Dim tokens As List(Of Node) = Tokenize(sql)
            Bind(tokens, values)

            ' Statements separated by ";" are rewritten one by one.
            Dim result As New List(Of Node)
            Dim statement As New List(Of Node)
            For Each n As Node In BuildTree(tokens)
                If n.IsSymbol(";") Then
                    result.AddRange(Rewrite(statement))
                    result.Add(n)
                    statement = New List(Of Node)
                Else
                    statement.Add(n)
                End If
            Next
            result.AddRange(Rewrite(statement))

            Dim sb As New StringBuilder()
            Render(result, sb)
            Return sb.ToString()
        End Function

        ' ------------------------------------------------------------------ tokens

        Private Shared Function Tokenize(sql As String) As List(Of Node)
            Dim tokens As New List(Of Node)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Dim nextChar As Char = If(i + 1 < sql.Length, sql(i + 1), ControlChars.NullChar)
                Dim start As Integer = i

                If Char.IsWhiteSpace(c) Then
                    While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                        i += 1
                    End While
                    tokens.Add(New Node(TokenKind.Space, sql.Substring(start, i - start)))
                ElseIf c = "-"c AndAlso nextChar = "-"c Then
                    i = sql.IndexOf(ControlChars.Lf, i)
                    If i < 0 Then i = sql.Length
                    tokens.Add(New Node(TokenKind.Space, " "))
                ElseIf c = "/"c AndAlso nextChar = "*"c Then
                    i = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(i < 0, sql.Length, i + 2)
                    tokens.Add(New Node(TokenKind.Space, " "))
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nextChar = "'"c) Then
                    If c <> "'"c Then i += 1
                    tokens.Add(New Node(TokenKind.Str, ReadQuoted(sql, i, "'"c)))
                ElseIf c = "["c Then
                    tokens.Add(New Node(TokenKind.Quoted, ReadQuoted(sql, i, "]"c)))
                ElseIf c = """"c OrElse c = "`"c Then
                    tokens.Add(New Node(TokenKind.Quoted, ReadQuoted(sql, i, c)))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nextChar)) Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c)
                        i += 1
                    End While
                    tokens.Add(New Node(TokenKind.Num, sql.Substring(start, i - start)))
                ElseIf Char.IsLetter(c) OrElse "_@#$".IndexOf(c) >= 0 Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$.".IndexOf(sql(i)) >= 0)
                        i += 1
                    End While
                    tokens.Add(New Node(TokenKind.Word, sql.Substring(start, i - start)))
                ElseIf c = "?"c Then
                    i += 1
                    tokens.Add(New Node(TokenKind.Marker, "?"))
                Else
                    Dim pair As String = c & nextChar
                    i += If(pair = "<=" OrElse pair = ">=" OrElse pair = "<>" OrElse pair = "!=", 2, 1)
                    tokens.Add(New Node(TokenKind.Symbol, sql.Substring(start, i - start)))
                End If
            End While
            Return tokens
        End Function

        ''' <summary>Reads a quoted token at i (its opening character); a doubled closer is one character.</summary>
        Private Shared Function ReadQuoted(sql As String, ByRef i As Integer, closer As Char) As String
            Dim sb As New StringBuilder()
            i += 1
            While i < sql.Length
                If sql(i) = closer Then
                    If i + 1 < sql.Length AndAlso sql(i + 1) = closer Then
                        sb.Append(closer)
                        i += 2
                        Continue While
                    End If
                    i += 1
                    Exit While
                End If
                sb.Append(sql(i))
                i += 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>Replaces the ? markers, in order, by literals of the parameter values.</summary>
        Private Shared Sub Bind(tokens As List(Of Node), values As IList(Of Object))
            Dim index As Integer = 0
            For i As Integer = 0 To tokens.Count - 1
                If tokens(i).Kind <> TokenKind.Marker Then Continue For
                If index >= values.Count Then
                    Throw New InvalidOperationException("No value given for one or more required parameters.")
                End If
                tokens(i) = Literal(values(index))
                index += 1
            Next
        End Sub

        Private Shared Function Literal(value As Object) As Node
            Select Case Convert.GetTypeCode(value)
                Case TypeCode.Empty, TypeCode.DBNull
                    Return New Node(TokenKind.Made, "NULL")
                Case TypeCode.Boolean
                    Return New Node(TokenKind.Num, If(CBool(value), "1", "0"))
                Case TypeCode.DateTime
                    Return New Node(TokenKind.Made, "TIMESTAMP'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture) & "'")
                ' A value of any other type is written as the string its ToString gives, so a Guid
                ' becomes its text, whereas the OLE DB provider binds such a value by its own
                ' type.
                Case TypeCode.String, TypeCode.Char, TypeCode.Object
                    Return New Node(TokenKind.Str, Convert.ToString(value, CultureInfo.InvariantCulture))
                Case Else
                    ' the numeric types
                    Return New Node(TokenKind.Num, Convert.ToString(value, CultureInfo.InvariantCulture))
            End Select
        End Function

        ''' <summary>Nests the tokens between ( and ) into Group nodes.</summary>
        Private Shared Function BuildTree(tokens As List(Of Node)) As List(Of Node)
            Dim root As New List(Of Node)
            Dim open As New Stack(Of Node)
            For Each t As Node In tokens
                Dim current As List(Of Node) = If(open.Count = 0, root, open.Peek().Items)
                If t.IsSymbol("(") Then
                    Dim group As New Node(TokenKind.Group, "") With {.Items = New List(Of Node), .Closed = False}
                    current.Add(group)
                    open.Push(group)
                ElseIf t.IsSymbol(")") AndAlso open.Count > 0 Then
                    open.Pop().Closed = True
                Else
                    current.Add(t)
                End If
            Next
            Return root
        End Function

        Private Shared Sub Render(nodes As List(Of Node), sb As StringBuilder)
            For Each n As Node In nodes
                Select Case n.Kind
                    Case TokenKind.Str
                        sb.Append("'"c).Append(n.Text.Replace("'", "''")).Append("'"c)
                    Case TokenKind.Quoted
                        sb.Append("`"c).Append(n.Text.Replace("`", "``")).Append("`"c)
                    Case TokenKind.Group
                        sb.Append("("c)
                        Render(n.Items, sb)
                        If n.Closed Then sb.Append(")"c)
                    Case TokenKind.Made
                        If n.Items Is Nothing Then sb.Append(n.Text) Else Render(n.Items, sb)
                    Case Else
                        sb.Append(n.Text)
                End Select
            Next
        End Sub

        ' ------------------------------------------------------------------ rules

        Private Shared Function Rewrite(nodes As List(Of Node)) As List(Of Node)
            For Each n As Node In nodes
                If n.Kind = TokenKind.Group Then n.Items = Rewrite(n.Items)
            Next
            RewriteCalls(nodes)
            RewriteNames(nodes)
            RewriteConcat(nodes)
            RewriteLike(nodes)
            RewriteTop(nodes)
            RewriteOutput(nodes)
            Return RewriteUpdateFrom(nodes)
        End Function

        ''' <summary>Function calls: a word, then (after optional spaces) a group.</summary>
        Private Shared Sub RewriteCalls(nodes As List(Of Node))
            For i As Integer = nodes.Count - 2 To 0 Step -1
                If nodes(i).Kind <> TokenKind.Word Then Continue For
                Dim j As Integer = NextSig(nodes, i)
                If j < 0 OrElse nodes(j).Kind <> TokenKind.Group Then Continue For
                Dim replacement As Node = RewriteCall(nodes(i).Text, nodes(j))
                If replacement Is Nothing Then Continue For
                nodes.RemoveRange(i, j - i + 1)
                nodes.Insert(i, replacement)
            Next
        End Sub

        Private Shared Function RewriteCall(name As String, group As Node) As Node
            Dim args As List(Of List(Of Node)) = Arguments(group)
            Select Case name.ToUpperInvariant()
                Case "GETDATE"
                    If args.Count = 0 Then Return New Node(TokenKind.Made, "NOW()")
                Case "CHARINDEX"
                    Return MadeOf("LOCATE", group)
                Case "ISNULL"
                    If args.Count = 2 Then Return MadeOf("IFNULL", group)
                Case "DATEDIFF"
                    Dim part As String() = DatePart(args, 3)
                    If part Is Nothing Then Return Nothing
                    ' Quarter and week have no cut format, so TIMESTAMPDIFF counts whole elapsed
                    ' units here, unlike SQL Server's DATEDIFF, which counts the boundaries
                    ' crossed: from 31 March to 1 April gives 1 quarter there and 0 here. A date
                    ' part missing from DateParts, such as dayofyear or millisecond, leaves the
                    ' call unchanged.
                    If part(1) Is Nothing Then Return MadeOf("TIMESTAMPDIFF(", part(0), ", ", args(1), ", ", args(2), ")")
                    Return MadeOf("TIMESTAMPDIFF(", part(0), ", DATE_FORMAT(", args(1), ", '" & part(1) & "'), DATE_FORMAT(", args(2), ", '" & part(1) & "'))")
                Case "DATEADD"
                    Dim part As String() = DatePart(args, 3)
                    If part Is Nothing Then Return Nothing
                    Return MadeOf("DATE_ADD(", args(2), ", INTERVAL ", If(args(1).Count = 1, "", "("), args(1), If(args(1).Count = 1, "", ")"), " " & part(0) & ")")
                Case "CONVERT"
                    If args.Count < 2 OrElse args(0).Count <> 1 Then Return Nothing
                    Dim type As Node = args(0)(0)
                    If Not type.IsWord("datetime", "datetime2", "smalldatetime", "date") Then Return Nothing
                    Dim sqlType As String = If(type.IsWord("date"), "DATE", "DATETIME")
                    If args(1).Count = 1 AndAlso args(1)(0).Kind = TokenKind.Str Then
                        Dim style As Integer = 0
                        If args.Count > 2 AndAlso args(2).Count = 1 Then Integer.TryParse(args(2)(0).Text, style)
                        Dim value As DateTime = ParseDate(args(1)(0).Text, style)
                        If sqlType = "DATE" Then Return New Node(TokenKind.Made, "DATE'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'")
                        Return New Node(TokenKind.Made, "TIMESTAMP'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'")
                    End If
                    Return MadeOf("CAST(", args(1), " AS " & sqlType & ")")
                Case "COL_LENGTH"
                    If args.Count <> 2 Then Return Nothing
                    ' SQL Server's COL_LENGTH gives the stored size in bytes, and this lookup can
                    ' differ from it: an nvarchar(50) gives 100 there and 200 here, since utf8mb4
                    ' counts 4 bytes a character, and an int gives 4 there and its precision 10
                    ' here. A column that does not exist gives NULL in both.
                    Return MadeOf("(SELECT MAX(COALESCE(CHARACTER_OCTET_LENGTH, NUMERIC_PRECISION, 0)) FROM information_schema.COLUMNS" &
                                  " WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = SUBSTRING_INDEX(", args(0), ", '.', -1) AND COLUMN_NAME = ", args(1), ")")
            End Select
            Return Nothing
        End Function

        ''' <summary>MariaDB unit and cut format of the first argument, when there are count arguments.</summary>
        Private Shared Function DatePart(args As List(Of List(Of Node)), count As Integer) As String()
            If args.Count <> count OrElse args(0).Count <> 1 Then Return Nothing
            Dim n As Node = args(0)(0)
            If n.Kind <> TokenKind.Word AndAlso n.Kind <> TokenKind.Quoted Then Return Nothing
            Dim part As String() = Nothing
            DateParts.TryGetValue(n.Text, part)
            Return part
        End Function

        ''' <summary>A date literal read as CONVERT(datetime, literal, style) would read it.</summary>
        Private Shared Function ParseDate(text As String, style As Integer) As DateTime
            Dim german As String() = {"d.M.yyyy H:m:s.FFFFFFF", "d.M.yyyy H:m:s", "d.M.yyyy H:m", "d.M.yyyy"}
            Dim iso As String() = {"yyyy-M-d H:m:s.FFFFFFF", "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d", "yyyy-M-dTH:m:s.FFFFFFF", "yyyy-M-dTH:m:s", "yyyyMMdd", "yyyyMMdd H:m:s"}
            Dim formats As String()
            Select Case style
                Case 104 : formats = german
                Case 103 : formats = {"d/M/yyyy H:m:s.FFFFFFF", "d/M/yyyy H:m:s", "d/M/yyyy H:m", "d/M/yyyy"}
                Case 101 : formats = {"M/d/yyyy H:m:s.FFFFFFF", "M/d/yyyy H:m:s", "M/d/yyyy H:m", "M/d/yyyy"}
                ' Style 0, which is also used when no style is given, accepts both the ISO forms
                ' and the German day.month.year forms. SQL Server instead reads a string without a
                ' style by its language and DATEFORMAT settings. Any style other than 101, 103 and
                ' 104 takes the ISO forms only.
                Case 0 : formats = iso.Concat(german).ToArray()
                Case Else : formats = iso
            End Select
            Dim value As DateTime
            If DateTime.TryParseExact(text.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return value
            ' This error is raised as a FormatException while the statement is translated, before
            ' any call to the server. The provider would report the server's conversion error as
            ' an OleDbException; only the message text follows SQL Server.
            Throw New FormatException("Conversion failed when converting date and/or time from character string: '" & text & "'")
        End Function

        ''' <summary>COLLATE of SQL Server, and INFORMATION_SCHEMA views limited to this database.</summary>
        Private Shared Sub RewriteNames(nodes As List(Of Node))
            For i As Integer = 0 To nodes.Count - 1
                Dim n As Node = nodes(i)
                If n.IsWord("COLLATE") Then
                    Dim j As Integer = NextSig(nodes, i)
                    If j < 0 OrElse nodes(j).Kind <> TokenKind.Word Then Continue For
                    ' Only the case and accent parts of a SQL Server collation name are kept:
                    ' Latin1_General_CI_AS gives utf8mb4_uca1400_as_ci, and
                    ' SQL_Latin1_General_CP1_CS_AS gives utf8mb4_uca1400_as_cs. The code page and
                    ' language are dropped, and a name without both parts stays as written.
                    Dim m As Match = Regex.Match(nodes(j).Text, "_(C[IS])_(A[IS])", RegexOptions.IgnoreCase)
                    If m.Success Then
                        nodes(j) = New Node(TokenKind.Made, "utf8mb4_uca1400_" & m.Groups(2).Value.ToLowerInvariant() & "_" & m.Groups(1).Value.ToLowerInvariant())
                    End If
                ElseIf n.Kind = TokenKind.Word AndAlso n.Text.StartsWith("INFORMATION_SCHEMA.", StringComparison.OrdinalIgnoreCase) Then
                    Dim view As String = n.Text.Substring("INFORMATION_SCHEMA.".Length).ToUpperInvariant()
                    If view <> "COLUMNS" AndAlso view <> "TABLES" AndAlso view <> "VIEWS" Then Continue For
                    Dim j As Integer = NextSig(nodes, i)
                    Dim aliasFollows As Boolean = j >= 0 AndAlso (nodes(j).Kind = TokenKind.Quoted OrElse
                        (nodes(j).Kind = TokenKind.Word AndAlso Not ClauseWords.Contains(nodes(j).Text)))
                    nodes(i) = New Node(TokenKind.Made, "(SELECT * FROM information_schema." & view & " WHERE TABLE_SCHEMA = DATABASE())" & If(aliasFollows, "", " AS " & view))
                End If
            Next
        End Sub

        ''' <summary>a + b + ... with a string literal among the operands and no number becomes CONCAT(a, b, ...).</summary>
        Private Shared Sub RewriteConcat(nodes As List(Of Node))
            Dim i As Integer = 0
            While i < nodes.Count
                If nodes(i).IsSymbol("+") Then
                    Dim first As Integer = OperandStart(nodes, i)
                    If first >= 0 Then
                        Dim operands As New List(Of List(Of Node)) From {nodes.GetRange(first, PrevSig(nodes, i) - first + 1)}
                        Dim plus As Integer = i
                        Dim last As Integer = -1
                        Do
                            Dim s As Integer = NextSig(nodes, plus)
                            Dim e As Integer = OperandEnd(nodes, s)
                            If e < 0 Then
                                last = -1
                                Exit Do
                            End If
                            operands.Add(nodes.GetRange(s, e - s + 1))
                            last = e
                            plus = NextSig(nodes, e)
                        Loop While plus >= 0 AndAlso nodes(plus).IsSymbol("+")

                        ' A chain with no string literal among its operands stays as +, which
                        ' MariaDB always evaluates as numeric addition, unlike SQL Server, where
                        ' two string columns joined by + are concatenated.
                        If last >= 0 AndAlso operands.Exists(Function(o) o.Count = 1 AndAlso o(0).Kind = TokenKind.Str) AndAlso
                           Not operands.Exists(Function(o) o.Count = 1 AndAlso o(0).Kind = TokenKind.Num) Then
                            Dim parts As New List(Of Object) From {"CONCAT("}
                            For k As Integer = 0 To operands.Count - 1
                                If k > 0 Then parts.Add(", ")
                                parts.Add(operands(k))
                            Next
                            parts.Add(")")
                            nodes.RemoveRange(first, last - first + 1)
                            nodes.Insert(first, MadeOf(parts.ToArray()))
                            i = first
                        End If
                    End If
                End If
                i += 1
            End While
        End Sub

        ''' <summary>First index of the operand that ends just before index i, or -1.</summary>
        Private Shared Function OperandStart(nodes As List(Of Node), i As Integer) As Integer
            Dim p As Integer = PrevSig(nodes, i)
            If p < 0 Then Return -1
            Select Case nodes(p).Kind
                Case TokenKind.Group
                    Dim q As Integer = PrevSig(nodes, p)
                    If q >= 0 AndAlso nodes(q).Kind = TokenKind.Word AndAlso Not Keywords.Contains(nodes(q).Text) Then Return q
                    Return p
                Case TokenKind.Word
                    Return If(Keywords.Contains(nodes(p).Text), -1, p)
                Case TokenKind.Str, TokenKind.Num, TokenKind.Quoted, TokenKind.Made
                    Return p
            End Select
            Return -1
        End Function

        ''' <summary>Last index of the operand that starts at index s, or -1.</summary>
        Private Shared Function OperandEnd(nodes As List(Of Node), s As Integer) As Integer
            If s < 0 Then Return -1
            Select Case nodes(s).Kind
                Case TokenKind.Word
                    If Keywords.Contains(nodes(s).Text) Then Return -1
                    Dim g As Integer = NextSig(nodes, s)
                    If g >= 0 AndAlso nodes(g).Kind = TokenKind.Group Then Return g
                    Return s
                Case TokenKind.Str, TokenKind.Num, TokenKind.Quoted, TokenKind.Made, TokenKind.Group
                    Return s
            End Select
            Return -1
        End Function

        ''' <summary>
        ''' T-SQL LIKE has [x] classes and no escape character; MariaDB's escape character is \ even
        ''' with NO_BACKSLASH_ESCAPES. A literal pattern (or the literals of a CONCAT pattern) gets
        ''' its one-character classes, such as [[], turned into that character, and \ doubled.
        ''' </summary>
        Private Shared Sub RewriteLike(nodes As List(Of Node))
            For i As Integer = 0 To nodes.Count - 1
                If Not nodes(i).IsWord("LIKE") Then Continue For
                Dim j As Integer = NextSig(nodes, i)
                If j < 0 Then Continue For
                Dim k As Integer = NextSig(nodes, j)
                If k >= 0 AndAlso nodes(k).IsWord("ESCAPE") Then Continue For
                Dim pattern As Node = nodes(j)
                If pattern.Kind = TokenKind.Str Then
                    pattern.Text = LikePattern(pattern.Text)
                ElseIf pattern.Kind = TokenKind.Made AndAlso pattern.Items IsNot Nothing Then
                    For Each part As Node In pattern.Items
                        If part.Kind = TokenKind.Str Then part.Text = LikePattern(part.Text)
                    Next
                End If
            Next
        End Sub

        Private Shared Function LikePattern(pattern As String) As String
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            While i < pattern.Length
                Dim c As Char = pattern(i)
                ' Only a class of exactly one character is rewritten. A range or negated class
                ' such as [a-z] or [^0] stays as written, and MariaDB LIKE matches its brackets as
                ' ordinary characters, unlike SQL Server, where they match a set.
                If c = "["c AndAlso i + 2 < pattern.Length AndAlso pattern(i + 2) = "]"c Then
                    c = pattern(i + 1)
                    If c = "%"c OrElse c = "_"c OrElse c = "\"c Then sb.Append("\"c)
                    sb.Append(c)
                    i += 3
                Else
                    If c = "\"c Then sb.Append("\"c)
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n.</summary>
        Private Shared Sub RewriteTop(nodes As List(Of Node))
            For i As Integer = 0 To nodes.Count - 1
                If Not nodes(i).IsWord("SELECT") Then Continue For
                Dim j As Integer = NextSig(nodes, i)
                If j >= 0 AndAlso nodes(j).IsWord("DISTINCT", "ALL") Then j = NextSig(nodes, j)
                If j < 0 OrElse Not nodes(j).IsWord("TOP") Then Continue For
                Dim k As Integer = NextSig(nodes, j)
                If k < 0 OrElse (nodes(k).Kind <> TokenKind.Num AndAlso nodes(k).Kind <> TokenKind.Group) Then Continue For
                Dim count As New List(Of Node) From {nodes(k)}
                Dim sb As New StringBuilder()
                Render(count, sb)
                If k + 1 < nodes.Count AndAlso nodes(k + 1).Kind = TokenKind.Space Then k += 1
                nodes.RemoveRange(j, k - j + 1)
                Dim endIndex As Integer = nodes.Count
                While endIndex > 0 AndAlso nodes(endIndex - 1).Kind = TokenKind.Space
                    endIndex -= 1
                End While
                nodes.Insert(endIndex, New Node(TokenKind.Made, " LIMIT " & sb.ToString()))
                Exit For
            Next
        End Sub

        ''' <summary>INSERT t (list) OUTPUT INSERTED.c VALUES (...) becomes INSERT t (list) VALUES (...) RETURNING c.</summary>
        Private Shared Sub RewriteOutput(nodes As List(Of Node))
            Dim i As Integer = NextSig(nodes, -1)
            If i < 0 OrElse Not nodes(i).IsWord("INSERT") Then Return
            Dim o As Integer = nodes.FindIndex(i, Function(n) n.IsWord("OUTPUT"))
            If o < 0 Then Return
            Dim v As Integer = nodes.FindIndex(o, Function(n) n.IsWord("VALUES", "SELECT"))
            If v < 0 Then Return
            Dim columns As List(Of Node) = nodes.GetRange(o + 1, v - o - 1)
            For Each n As Node In columns
                If n.Kind = TokenKind.Word AndAlso n.Text.StartsWith("INSERTED.", StringComparison.OrdinalIgnoreCase) Then n.Text = n.Text.Substring(9)
            Next
            nodes.RemoveRange(o, v - o)
            nodes.Add(MadeOf(" RETURNING", columns))
        End Sub

        ''' <summary>UPDATE target SET list FROM tables [WHERE ...] becomes UPDATE tables SET list [WHERE ...].</summary>
        Private Shared Function RewriteUpdateFrom(nodes As List(Of Node)) As List(Of Node)
            Dim u As Integer = NextSig(nodes, -1)
            If u < 0 OrElse Not nodes(u).IsWord("UPDATE") Then Return nodes
            Dim s As Integer = nodes.FindIndex(u, Function(n) n.IsWord("SET"))
            If s < 0 Then Return nodes
            Dim f As Integer = nodes.FindIndex(s, Function(n) n.IsWord("FROM"))
            If f < 0 Then Return nodes
            Dim w As Integer = nodes.FindIndex(f, Function(n) n.IsWord("WHERE"))
            If w < 0 Then w = nodes.Count

            Dim result As List(Of Node) = nodes.GetRange(0, u + 1)
            result.Add(New Node(TokenKind.Made, " "))
            result.AddRange(nodes.GetRange(NextSig(nodes, f), PrevSig(nodes, w) - NextSig(nodes, f) + 1))
            result.Add(New Node(TokenKind.Made, " "))
            result.AddRange(nodes.GetRange(s, PrevSig(nodes, f) - s + 1))
            If w < nodes.Count Then result.Add(New Node(TokenKind.Made, " "))
            result.AddRange(nodes.GetRange(w, nodes.Count - w))
            Return result
        End Function

        ' ------------------------------------------------------------------ helpers

        Private Shared Function NextSig(nodes As List(Of Node), i As Integer) As Integer
            For k As Integer = i + 1 To nodes.Count - 1
                If nodes(k).Kind <> TokenKind.Space Then Return k
            Next
            Return -1
        End Function

        Private Shared Function PrevSig(nodes As List(Of Node), i As Integer) As Integer
            For k As Integer = i - 1 To 0 Step -1
                If nodes(k).Kind <> TokenKind.Space Then Return k
            Next
            Return -1
        End Function

        ''' <summary>The arguments of a call group, split at its commas, without surrounding spaces.</summary>
        Private Shared Function Arguments(group As Node) As List(Of List(Of Node))
            Dim args As New List(Of List(Of Node))
            If group.Items.TrueForAll(Function(n) n.Kind = TokenKind.Space) Then Return args
            Dim current As New List(Of Node)
            For Each n As Node In group.Items
                If n.IsSymbol(",") Then
                    args.Add(current)
                    current = New List(Of Node)
                Else
                    current.Add(n)
                End If
            Next
            args.Add(current)
            For Each arg As List(Of Node) In args
                While arg.Count > 0 AndAlso arg(arg.Count - 1).Kind = TokenKind.Space
                    arg.RemoveAt(arg.Count - 1)
                End While
                While arg.Count > 0 AndAlso arg(0).Kind = TokenKind.Space
                    arg.RemoveAt(0)
                End While
            Next
            Return args
        End Function

        ''' <summary>A node written from text pieces (String) and other nodes (Node or List(Of Node)).</summary>
        Private Shared Function MadeOf(ParamArray parts() As Object) As Node
            Dim made As New Node(TokenKind.Made, "") With {.Items = New List(Of Node)}
            For Each part As Object In parts
                If TypeOf part Is String Then
                    made.Items.Add(New Node(TokenKind.Made, CStr(part)))
                ElseIf TypeOf part Is Node Then
                    made.Items.Add(CType(part, Node))
                Else
                    made.Items.AddRange(CType(part, List(Of Node)))
                End If
            Next
            Return made
        End Function

    End Class

End Namespace
