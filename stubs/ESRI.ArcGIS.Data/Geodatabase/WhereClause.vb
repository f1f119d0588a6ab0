' Stand-in for ArcObjects: evaluates the SQL where clauses of query filters against the workspace's
' DataTable rows. The workspace's SQL syntax: 'strings' (with '' inside), numbers, dates as
' date 'yyyy-mm-dd [hh:mm:ss]', timestamp '...' or #mm/dd/yyyy#; = <> != < > <= >=, AND, OR, NOT,
' [NOT] IN (...), [NOT] LIKE with % or * (many) and _ or ? (one), IS [NOT] NULL, [NOT] BETWEEN,
' + - * /, || and CONCAT(a, b), & (a NULL side as ''), UPPER/UCASE, LOWER/LCASE, TRIM; fields as NAME, TABLE.NAME,
' [NAME] or "NAME" (names without case). String comparison is case sensitive.
' ADO.NET's DataTable.Select does not fit: it has no || / CONCAT / UPPER and no wildcard inside a
' LIKE pattern, which the finder forms build ('%A%B%').
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>
    ''' Builds a row test from SQL text in two stages: the constructor splits the text into tokens
    ''' with one anchored regex, throwing a COMException at the first character no token fits, then
    ''' a recursive-descent parser turns the tokens into nested closures over DataRow, binding
    ''' loosest to tightest as OR, AND, NOT, comparisons, additive, multiplicative, unary minus.
    ''' Field names are looked up among the table's columns while parsing, so an unknown field fails
    ''' at construction, not per row. Evaluation uses three-valued logic with Nothing as unknown;
    ''' Matches counts anything but True as no match, and an empty clause matches every row.
    ''' </summary>
    Friend Class WhereClause
        Private ReadOnly m_tokens As New List(Of String)
        Private m_pos As Integer
        Private ReadOnly m_table As DataTable
        Private ReadOnly m_root As Func(Of DataRow, Object)

        Private Shared ReadOnly TokenRx As New Regex(
            "\s*(?:(?<s>'(?:[^']|'')*')|(?<d>#[^#]*#)|(?<n>\d+(?:\.\d*)?(?:[eE][-+]?\d+)?|\.\d+)|(?<q>\[[^\]]*\]|""[^""]*"")|(?<i>[A-Za-z_\u00C0-\u024F][\w\u00C0-\u024F$#]*(?:\.(?:[A-Za-z_\u00C0-\u024F][\w\u00C0-\u024F$#]*|\[[^\]]*\]|""[^""]*""))*)|(?<o><>|!=|<=|>=|\|\||[=<>(),+\-*/&]))",
            RegexOptions.Compiled)

        Public Sub New(ByVal text As String, ByVal table As DataTable)
            m_table = table
            Dim pos As Integer = 0
            text = text.TrimEnd()
            While pos < text.Length
                Dim m As Match = TokenRx.Match(text, pos)
                If Not m.Success OrElse m.Index <> pos Then Throw New System.Runtime.InteropServices.COMException("Invalid SQL statement near: " & text.Substring(pos))
                m_tokens.Add(m.Value.Trim())
                pos += m.Length
            End While
            m_root = ParseOr()
            If m_pos < m_tokens.Count Then Throw New System.Runtime.InteropServices.COMException("Invalid SQL statement near: " & m_tokens(m_pos))
        End Sub

        ''' <summary>True when the clause holds for the row (an empty clause holds for all).</summary>
        Public Function Matches(ByVal row As DataRow) As Boolean
            If m_root Is Nothing Then Return True
            Dim v As Object = m_root(row)
            Return TypeOf v Is Boolean AndAlso CBool(v)
        End Function

        Public Function Evaluate(ByVal row As DataRow) As Object
            Return m_root(row)
        End Function

        ''' <summary>An evaluator for one select-list expression (query definitions).</summary>
        Public Shared Function Expression(ByVal text As String, ByVal table As DataTable) As WhereClause
            Return New WhereClause(text, table)
        End Function

        ' ---- parser ----
        Private Function Peek(Optional ByVal ahead As Integer = 0) As String
            If m_pos + ahead < m_tokens.Count Then Return m_tokens(m_pos + ahead)
            Return Nothing
        End Function
        Private Function IsKw(ByVal kw As String, Optional ByVal ahead As Integer = 0) As Boolean
            Return String.Equals(Peek(ahead), kw, StringComparison.OrdinalIgnoreCase)
        End Function
        Private Function Take() As String
            m_pos += 1
            Return m_tokens(m_pos - 1)
        End Function
        Private Sub Expect(ByVal t As String)
            If Not IsKw(t) Then Throw New System.Runtime.InteropServices.COMException("Invalid SQL statement: '" & t & "' expected")
            m_pos += 1
        End Sub

        Private Function ParseOr() As Func(Of DataRow, Object)
            If m_tokens.Count = 0 Then Return Nothing
            Dim left As Func(Of DataRow, Object) = ParseAnd()
            While IsKw("OR")
                Take()
                Dim l As Func(Of DataRow, Object) = left, r As Func(Of DataRow, Object) = ParseAnd()
                left = Function(row) Or3(l(row), r(row))
            End While
            Return left
        End Function

        Private Function ParseAnd() As Func(Of DataRow, Object)
            Dim left As Func(Of DataRow, Object) = ParseNot()
            While IsKw("AND")
                Take()
                Dim l As Func(Of DataRow, Object) = left, r As Func(Of DataRow, Object) = ParseNot()
                left = Function(row) And3(l(row), r(row))
            End While
            Return left
        End Function

        Private Function ParseNot() As Func(Of DataRow, Object)
            If IsKw("NOT") Then
                Take()
                Dim e As Func(Of DataRow, Object) = ParseNot()
                Return Function(row) Not3(e(row))
            End If
            Return ParsePredicate()
        End Function

        Private Function ParsePredicate() As Func(Of DataRow, Object)
            Dim left As Func(Of DataRow, Object) = ParseAdditive()
            Dim negate As Boolean = False
            If IsKw("IS") Then
                Take()
                If IsKw("NOT") Then Take() : negate = True
                Expect("NULL")
                Return Function(row) IsNull(left(row)) Xor negate
            End If
            If IsKw("NOT") AndAlso (IsKw("LIKE", 1) OrElse IsKw("IN", 1) OrElse IsKw("BETWEEN", 1)) Then Take() : negate = True
            Dim result As Func(Of DataRow, Object) = Nothing
            Select Case If(Peek(), "").ToUpperInvariant()
                Case "=", "<>", "!=", "<", ">", "<=", ">="
                    Dim op As String = Take()
                    Dim r As Func(Of DataRow, Object) = ParseAdditive()
                    Return Function(row) CompareOp(op, left(row), r(row))
                Case "LIKE"
                    Take()
                    Dim pat As Func(Of DataRow, Object) = ParseAdditive()
                    result = Function(row) LikeOp(left(row), pat(row))
                Case "IN"
                    Take()
                    Expect("(")
                    Dim items As New List(Of Func(Of DataRow, Object))
                    Do
                        items.Add(ParseAdditive())
                        If IsKw(",") Then Take() Else Exit Do
                    Loop
                    Expect(")")
                    result = Function(row) InOp(left(row), items.Select(Function(i) i(row)))
                Case "BETWEEN"
                    Take()
                    Dim lo As Func(Of DataRow, Object) = ParseAdditive()
                    Expect("AND")
                    Dim hi As Func(Of DataRow, Object) = ParseAdditive()
                    result = Function(row) And3(CompareOp(">=", left(row), lo(row)), CompareOp("<=", left(row), hi(row)))
                Case Else
                    Return left
            End Select
            If negate Then Return Function(row) Not3(result(row))
            Return result
        End Function

        Private Function ParseAdditive() As Func(Of DataRow, Object)
            Dim left As Func(Of DataRow, Object) = ParseMultiplicative()
            While IsKw("+") OrElse IsKw("-") OrElse IsKw("||") OrElse IsKw("&")
                Dim op As String = Take()
                Dim l As Func(Of DataRow, Object) = left, r As Func(Of DataRow, Object) = ParseMultiplicative()
                left = Function(row) Arith(op, l(row), r(row))
            End While
            Return left
        End Function

        Private Function ParseMultiplicative() As Func(Of DataRow, Object)
            Dim left As Func(Of DataRow, Object) = ParseUnary()
            While IsKw("*") OrElse IsKw("/")
                Dim op As String = Take()
                Dim l As Func(Of DataRow, Object) = left, r As Func(Of DataRow, Object) = ParseUnary()
                left = Function(row) Arith(op, l(row), r(row))
            End While
            Return left
        End Function

        Private Function ParseUnary() As Func(Of DataRow, Object)
            If IsKw("-") Then
                Take()
                Dim e As Func(Of DataRow, Object) = ParseUnary()
                Return Function(row) Arith("-", 0, e(row))
            End If
            Return ParsePrimary()
        End Function

        Private Function ParsePrimary() As Func(Of DataRow, Object)
            Dim t As String = Peek()
            If t Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Invalid SQL statement: unexpected end")
            If t = "(" Then
                Take()
                Dim e As Func(Of DataRow, Object) = ParseOr()
                Expect(")")
                Return e
            End If
            Take()
            If t.StartsWith("'") Then
                Dim s As String = t.Substring(1, t.Length - 2).Replace("''", "'")
                Return Function(row) s
            End If
            If t.StartsWith("#") Then
                Dim d As Date = ParseDate(t.Trim("#"c))
                Return Function(row) d
            End If
            If Char.IsDigit(t(0)) OrElse t(0) = "."c Then
                Dim n As Decimal = Decimal.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture)
                If n = Decimal.Truncate(n) AndAlso Math.Abs(n) <= Integer.MaxValue AndAlso Not t.Contains(".") Then
                    Dim i As Integer = CInt(n)
                    Return Function(row) i
                End If
                Dim dbl As Double = CDbl(n)
                Return Function(row) dbl
            End If
            If (String.Equals(t, "DATE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t, "TIMESTAMP", StringComparison.OrdinalIgnoreCase)) AndAlso If(Peek(), "").StartsWith("'") Then
                Dim lit As String = Take()
                Dim d As Date = ParseDate(lit.Substring(1, lit.Length - 2))
                Return Function(row) d
            End If
            If String.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase) Then Return Function(row) DBNull.Value
            If IsKw("(") Then Return ParseFunction(t.ToUpperInvariant())
            Dim col As DataColumn = FindColumn(t)
            Return Function(row) row(col)
        End Function

        Private Function ParseFunction(ByVal name As String) As Func(Of DataRow, Object)
            Expect("(")
            Dim args As New List(Of Func(Of DataRow, Object))
            If Not IsKw(")") Then
                Do
                    args.Add(ParseAdditive())
                    If IsKw(",") Then Take() Else Exit Do
                Loop
            End If
            Expect(")")
            Select Case name
                Case "UPPER", "UCASE"
                    Return Function(row) StrFn(args(0)(row), Function(s) s.ToUpperInvariant())
                Case "LOWER", "LCASE"
                    Return Function(row) StrFn(args(0)(row), Function(s) s.ToLowerInvariant())
                Case "TRIM"
                    Return Function(row) StrFn(args(0)(row), Function(s) s.Trim())
                Case "CONCAT"
                    Return Function(row) args.Select(Function(a) a(row)).Aggregate(Function(x, y) Arith("||", x, y))
                Case Else
                    Throw New System.Runtime.InteropServices.COMException("Unsupported SQL function: " & name)
            End Select
        End Function

        Private Function FindColumn(ByVal name As String) As DataColumn
            Dim n As String = Unquote(name)
            Dim col As DataColumn = FindByName(n)
            If col Is Nothing AndAlso n.Contains(".") Then col = FindByName(Unquote(name.Substring(name.LastIndexOf("."c) + 1)))
            If col Is Nothing Then Throw New System.Runtime.InteropServices.COMException("An invalid SQL statement was used: unknown field " & name)
            Return col
        End Function
        Private Function FindByName(ByVal n As String) As DataColumn
            For Each c As DataColumn In m_table.Columns
                If String.Equals(c.ColumnName, n, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function
        Private Shared Function Unquote(ByVal s As String) As String
            If s.StartsWith("[") OrElse s.StartsWith("""") Then Return s.Substring(1, s.Length - 2)
            Return s
        End Function

        Friend Shared Function ParseDate(ByVal s As String) As Date
            Return Date.Parse(s.Trim(), CultureInfo.InvariantCulture)
        End Function

        ' ---- values ----
        Private Shared Function IsNull(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function
        Private Shared Function Not3(ByVal v As Object) As Object
            If TypeOf v Is Boolean Then Return Not CBool(v)
            Return Nothing
        End Function
        Private Shared Function And3(ByVal a As Object, ByVal b As Object) As Object
            If (TypeOf a Is Boolean AndAlso Not CBool(a)) OrElse (TypeOf b Is Boolean AndAlso Not CBool(b)) Then Return False
            If TypeOf a Is Boolean AndAlso TypeOf b Is Boolean Then Return True
            Return Nothing
        End Function
        Private Shared Function Or3(ByVal a As Object, ByVal b As Object) As Object
            If (TypeOf a Is Boolean AndAlso CBool(a)) OrElse (TypeOf b Is Boolean AndAlso CBool(b)) Then Return True
            If TypeOf a Is Boolean AndAlso TypeOf b Is Boolean Then Return False
            Return Nothing
        End Function
        Private Shared Function StrFn(ByVal v As Object, ByVal f As Func(Of String, String)) As Object
            If IsNull(v) Then Return DBNull.Value
            Return f(Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function
        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Byte
        End Function

        Private Shared Function Arith(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
            If op = "&" Then Return If(IsNull(a), "", Convert.ToString(a, CultureInfo.InvariantCulture)) & If(IsNull(b), "", Convert.ToString(b, CultureInfo.InvariantCulture))
            If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
            If op = "||" OrElse (op = "+" AndAlso (TypeOf a Is String OrElse TypeOf b Is String)) Then
                Return Convert.ToString(a, CultureInfo.InvariantCulture) & Convert.ToString(b, CultureInfo.InvariantCulture)
            End If
            Dim x As Double = Convert.ToDouble(a, CultureInfo.InvariantCulture), y As Double = Convert.ToDouble(b, CultureInfo.InvariantCulture)
            Select Case op
                Case "+" : Return x + y
                Case "-" : Return x - y
                Case "*" : Return x * y
                Case Else : Return x / y
            End Select
        End Function

        ''' <summary>Compares two values: numbers as numbers, dates as dates (a string beside a
        ''' number or date is converted), strings ordinally. Nothing when either is NULL.</summary>
        Friend Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer?
            If IsNull(a) OrElse IsNull(b) Then Return Nothing
            If TypeOf a Is Date OrElse TypeOf b Is Date Then
                Dim da As Date = If(TypeOf a Is Date, CDate(a), ParseDate(CStr(a)))
                Dim db As Date = If(TypeOf b Is Date, CDate(b), ParseDate(CStr(b)))
                Return da.CompareTo(db)
            End If
            If IsNumber(a) OrElse IsNumber(b) Then
                Dim x As Double, y As Double
                If Double.TryParse(Convert.ToString(a, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
                   Double.TryParse(Convert.ToString(b, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                    Return x.CompareTo(y)
                End If
            End If
            Return String.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function CompareOp(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
            Dim c As Integer? = CompareValues(a, b)
            If Not c.HasValue Then Return Nothing
            Select Case op
                Case "=" : Return c.Value = 0
                Case "<>", "!=" : Return c.Value <> 0
                Case "<" : Return c.Value < 0
                Case ">" : Return c.Value > 0
                Case "<=" : Return c.Value <= 0
                Case Else : Return c.Value >= 0
            End Select
        End Function

        Private Shared Function LikeOp(ByVal v As Object, ByVal pattern As Object) As Object
            If IsNull(v) OrElse IsNull(pattern) Then Return Nothing
            Dim rx As New System.Text.StringBuilder("^")
            For Each ch As Char In CStr(pattern)
                Select Case ch
                    Case "%"c, "*"c : rx.Append(".*")
                    Case "_"c, "?"c : rx.Append(".")
                    Case Else : rx.Append(Regex.Escape(ch.ToString()))
                End Select
            Next
            rx.Append("$")
            Return Regex.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture), rx.ToString(), RegexOptions.Singleline)
        End Function

        Private Shared Function InOp(ByVal v As Object, ByVal items As IEnumerable(Of Object)) As Object
            If IsNull(v) Then Return Nothing
            Dim unknown As Boolean = False
            For Each i As Object In items
                Dim c As Integer? = CompareValues(v, i)
                If Not c.HasValue Then
                    unknown = True
                ElseIf c.Value = 0 Then
                    Return True
                End If
            Next
            If unknown Then Return Nothing
            Return False
        End Function
    End Class

End Namespace
