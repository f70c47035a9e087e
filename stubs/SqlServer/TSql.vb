Imports System.Text

' T-SQL → SQLite: 只轉換程式(與資料層)送出的寫法, 不是通用的翻譯器。
' 切詞(Lex), 依 ';' 或語句開頭關鍵字切句(Split), 再逐句改寫(Translate)。

Public Class Tok
    Public K As Char   ' w 字, s 字串, n 數字, p @參數, q 引號名稱, o 運算子/標點
    Public T As String
    Public Sub New(parK As Char, parT As String)
        K = parK : T = parT
    End Sub
    Public Function Eq(parS As String) As Boolean
        Return (K = "w"c OrElse K = "o"c) AndAlso String.Equals(T, parS, StringComparison.OrdinalIgnoreCase)
    End Function
    Public ReadOnly Property U As String
        Get
            Return T.ToUpperInvariant()
        End Get
    End Property
End Class

Public Class Stmt
    Public Kind As String   ' SELECT INSERT UPDATE DELETE DDL BEGIN COMMIT ROLLBACK SAVE NOCOUNT SKIP OTHER
    Public Sql As String
    Public Arg As String
End Class

Public Module TSql
    ' schema 中宣告為字元型別的欄位名稱 (同名欄位在別的表是數值者不算)
    Public TextCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' 只宣告為數值 (或日期) 型別的欄位名稱
    Public NumCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Function SetOf(ParamArray parA As String()) As HashSet(Of String)
        Return New HashSet(Of String)(parA, StringComparer.OrdinalIgnoreCase)
    End Function

    Private ReadOnly StartKw As HashSet(Of String) = SetOf("SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "CREATE", "DROP", "ALTER", "BEGIN", "COMMIT", "ROLLBACK", "TRUNCATE", "USE", "PRINT", "SAVE", "WITH")
    Private ReadOnly Breakers As HashSet(Of String) = SetOf("AND", "OR", "NOT", "SELECT", "FROM", "WHERE", "AS", "ON", "THEN", "WHEN", "ELSE", "END", "CASE", "LIKE", "IN", "IS", "BETWEEN", "ORDER", "GROUP", "BY", "HAVING", "UNION", "ALL", "EXCEPT", "INTERSECT", "JOIN", "SET", "VALUES", "INTO", "DISTINCT", "LIMIT", "ASC", "DESC", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "EXISTS", "ESCAPE", "UPDATE", "INSERT", "DELETE", ",", ";", "=", "<", ">", "<=", ">=", "<>", "!=", "!<", "!>")
    Private ReadOnly StrFuncs As HashSet(Of String) = SetOf("LTRIM", "RTRIM", "TRIM", "SUBSTR", "SUBSTRING", "TDS_LEFT", "TDS_RIGHT", "UPPER", "LOWER", "STR", "REPLACE", "CHAR", "NCHAR")
    Private ReadOnly TextTypes As HashSet(Of String) = SetOf("char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier", "xml")
    Private ReadOnly DateTypes As HashSet(Of String) = SetOf("datetime", "smalldatetime", "date", "datetime2", "datetimeoffset")

    Public Function IsTextType(parType As String) As Boolean
        Return TextTypes.Contains(BaseType(parType))
    End Function
    Public Function IsDateType(parType As String) As Boolean
        Return DateTypes.Contains(BaseType(parType))
    End Function
    Public Function BaseType(parType As String) As String
        Dim s = If(parType, "").Trim()
        Dim i = s.IndexOf("("c)
        If i >= 0 Then s = s.Substring(0, i)
        Return s.Trim().ToLowerInvariant()
    End Function

    '---------------------------------------------------------------- 切詞
    Public Function Lex(parSql As String) As List(Of Tok)
        Dim r As New List(Of Tok), s = parSql, i = 0, n = parSql.Length
        While i < n
            Dim c = s(i), c2 = If(i + 1 < n, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso c2 = "-"c Then
                While i < n AndAlso s(i) <> ControlChars.Lf : i += 1 : End While
            ElseIf c = "/"c AndAlso c2 = "*"c Then
                Dim j = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, n, j + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso c2 = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder("'")
                i += 1
                While i < n
                    If s(i) = "'"c Then
                        If i + 1 < n AndAlso s(i + 1) = "'"c Then sb.Append("''") : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                i += 1
                r.Add(New Tok("s"c, sb.Append("'"c).ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                Dim j = s.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                If j < 0 Then j = n
                r.Add(New Tok("q"c, s.Substring(i + 1, j - i - 1)))
                i = j + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "@"c OrElse s(j) = "#"c OrElse s(j) = "$"c) : j += 1 : End While
                Dim w = s.Substring(i, j - i)
                i = j
                If w.StartsWith("@@") Then
                    r.Add(New Tok("w"c, w))
                ElseIf w.StartsWith("@") Then
                    r.Add(New Tok("p"c, w.ToLowerInvariant()))
                ElseIf w.StartsWith("#") Then
                    r.Add(New Tok("q"c, w))
                Else
                    r.Add(New Tok("w"c, w))
                End If
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(c2)) Then
                Dim j = i
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                r.Add(New Tok("n"c, s.Substring(i, j - i)))
                i = j
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" OrElse two = "!<" OrElse two = "!>" Then
                    r.Add(New Tok("o"c, two)) : i += 2
                Else
                    r.Add(New Tok("o"c, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    Public Function Emit(parL As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t In parL
            If sb.Length > 0 Then sb.Append(" "c)
            If t.K = "q"c Then sb.Append(""""c).Append(t.T.Replace("""", """""")).Append(""""c) Else sb.Append(t.T)
        Next
        Return sb.ToString()
    End Function

    Private Function IsO(parT As Tok, parS As String) As Boolean
        Return parT.K = "o"c AndAlso parT.T = parS
    End Function

    ''' <summary>與 parL(parI) 的 "(" 相配的 ")" 位置 (沒有則為 Count)。</summary>
    Public Function CloseOf(parL As List(Of Tok), parI As Integer) As Integer
        Dim d = 0
        For j = parI To parL.Count - 1
            If IsO(parL(j), "(") Then d += 1
            If IsO(parL(j), ")") Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return parL.Count
    End Function

    '---------------------------------------------------------------- 切句
    ''' <summary>T-SQL 的句子可不用 ';' 分開: 在最外層遇到語句開頭的關鍵字就切。</summary>
    Public Function Split(parL As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok)
        Dim depth = 0, kind = "", sawSet = False, sawValues = False
        For Each t In parL
            If depth = 0 AndAlso IsO(t, ";") Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Tok)
                Continue For
            End If
            If IsO(t, "(") Then depth += 1
            If IsO(t, ")") Then depth -= 1
            If depth = 0 AndAlso t.K = "w"c AndAlso cur.Count > 0 AndAlso StartKw.Contains(t.T) Then
                Dim u = t.U, prev = cur(cur.Count - 1).U, brk = True
                If SetOf("UNION", "ALL", "EXCEPT", "INTERSECT", "AS", "ON", "(", "FOR", "OF", "DELETE", "UPDATE", "INSERT").Contains(prev) Then brk = False
                If u = "SELECT" AndAlso kind = "INSERT" AndAlso Not sawValues Then brk = False
                If u = "SET" AndAlso kind = "UPDATE" AndAlso Not sawSet Then brk = False : sawSet = True
                If kind = "ALTER" AndAlso (u = "ALTER" OrElse u = "DROP") Then brk = False
                If kind = "WITH" AndAlso u <> "WITH" Then brk = False : kind = u
                If u = "WITH" AndAlso kind <> "" Then brk = False
                If brk Then res.Add(cur) : cur = New List(Of Tok)
            End If
            If cur.Count = 0 Then kind = t.U : sawSet = False : sawValues = False
            If depth = 0 AndAlso t.Eq("VALUES") Then sawValues = True
            cur.Add(t)
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    '---------------------------------------------------------------- 改寫
    Public Function Translate(parL As List(Of Tok), parStrPars As HashSet(Of String), parLastId As Long) As Stmt
        Dim l As New List(Of Tok)(parL)
        Dim st As New Stmt With {.Kind = l(0).U}
        Dim nxt = If(l.Count > 1, l(1).U, "")
        Select Case st.Kind
            Case "SET"
                ' Every SET other than NOCOUNT comes back as SKIP with no SQL. SQL Server would
                ' apply the option, or assign the variable in SET @x = ..., so those effects are
                ' lost here.
                st.Kind = If(nxt = "NOCOUNT", "NOCOUNT", "SKIP")
                st.Arg = If(l.Count > 2, l(2).U, "")
                Return st
            Case "USE", "PRINT", "GO"
                ' USE, PRINT and GO give SKIP and no SQL. In SQL Server, USE switches the current
                ' database and PRINT returns a message to the client.
                st.Kind = "SKIP" : Return st
            Case "BEGIN", "COMMIT", "ROLLBACK", "SAVE"
                If st.Kind <> "BEGIN" OrElse l.Count = 1 OrElse nxt = "TRAN" OrElse nxt = "TRANSACTION" Then
                    Dim a = If(l.Count > 1 AndAlso (nxt = "TRAN" OrElse nxt = "TRANSACTION" OrElse nxt = "WORK"), 2, 1)
                    st.Arg = If(l.Count > a, l(a).T, "")
                    Return st
                End If
        End Select
        Rewrite(l, parLastId)
        Select Case st.Kind
            Case "CREATE", "ALTER", "DROP"
                Clean(l)
                If st.Kind = "CREATE" AndAlso l.Count > 2 AndAlso l(1).Eq("TABLE") Then l = CreateTable(l)
                If st.Kind = "ALTER" Then
                    If l.Exists(Function(t) t.Eq("CONSTRAINT") OrElse t.Eq("CHECK") OrElse t.Eq("NOCHECK")) Then
                        ' SQL Server would add, enable or disable the constraint. Here such ALTER
                        ' TABLE statements are dropped as SKIP, so the constraint is never
                        ' enforced.
                        st.Kind = "SKIP" : st.Arg = "ALTER TABLE ... CONSTRAINT is not carried (SQLite cannot add constraints)"
                        Return st
                    End If
                    If l.Count > 4 AndAlso l(3).Eq("ADD") Then
                        Dim tmp As Boolean
                        Dim df = ColDef(l.GetRange(4, l.Count - 4), tmp)
                        l = l.GetRange(0, 4) : l.AddRange(df)
                    End If
                End If
                st.Kind = "DDL"
            Case "SELECT"
                Dim ix = IndexAtTop(l, "INTO"), fx = IndexAtTop(l, "FROM")
                If ix > 0 AndAlso ix + 1 < l.Count AndAlso (fx < 0 OrElse ix < fx) Then
                    Dim nm = l(ix + 1)
                    l.RemoveRange(ix, 2)
                    l.InsertRange(0, {New Tok("w"c, "CREATE"), New Tok("w"c, If(nm.T.StartsWith("#"), "TEMP TABLE", "TABLE")), nm, New Tok("w"c, "AS")})
                    st.Kind = "DDL"
                End If
            Case "TRUNCATE"
                ' TRUNCATE becomes DELETE FROM. SQL Server's TRUNCATE TABLE also resets the
                ' identity seed, but a plain DELETE leaves the next AUTOINCREMENT value where it
                ' was.
                l.RemoveRange(0, 2) : l.InsertRange(0, {New Tok("w"c, "DELETE"), New Tok("w"c, "FROM")})
                st.Kind = "DELETE"
            Case "INSERT", "UPDATE", "DELETE", "WITH"
            Case Else
                st.Kind = "OTHER"
        End Select
        Concat(l, 0, l.Count, parStrPars)
        st.Sql = Emit(l)
        Return st
    End Function

    Private Function IndexAtTop(parL As List(Of Tok), parW As String) As Integer
        Dim d = 0
        For i = 0 To parL.Count - 1
            If IsO(parL(i), "(") Then d += 1
            If IsO(parL(i), ")") Then d -= 1
            If d = 0 AndAlso parL(i).K = "w"c AndAlso parL(i).Eq(parW) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>函式與寫法的對應: ISNULL, SUBSTRING, LEFT/RIGHT, CONVERT/CAST, TOP n, SCOPE_IDENTITY, dbo.</summary>
    Private Sub Rewrite(l As List(Of Tok), parLastId As Long)
        Dim i = 0
        While i < l.Count
            Dim t = l(i)
            Dim call_ = i + 1 < l.Count AndAlso IsO(l(i + 1), "(")
            If (t.K = "w"c OrElse t.K = "q"c) AndAlso t.T.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < l.Count AndAlso IsO(l(i + 1), ".") Then
                l.RemoveRange(i, 2) : Continue While
            End If
            ' (SELECT ...) UNION ALL (SELECT ...): SQLite takes no brackets around a compound member → SELECT * FROM (SELECT ...)
            If IsO(t, "(") AndAlso i + 1 < l.Count AndAlso l(i + 1).Eq("SELECT") Then
                Dim e = CloseOf(l, i)
                Dim setOps = SetOf("UNION", "ALL", "EXCEPT", "INTERSECT")
                If (i > 0 AndAlso setOps.Contains(l(i - 1).T)) OrElse (e + 1 < l.Count AndAlso setOps.Contains(l(e + 1).T)) Then
                    l.InsertRange(i, {New Tok("w"c, "SELECT"), New Tok("o"c, "*"), New Tok("w"c, "FROM")})
                    i += 4 : Continue While
                End If
            End If
            If t.K = "w"c Then
                Select Case t.U
                    Case "ISNULL" : If call_ Then t.T = "IFNULL"
                    Case "SUBSTRING" : If call_ Then t.T = "substr"
                    Case "LEFT", "RIGHT" : If call_ Then t.T = "tds_" & t.T.ToLowerInvariant()
                    Case "SCOPE_IDENTITY", "@@IDENTITY", "IDENT_CURRENT"
                        Dim e = If(call_, CloseOf(l, i + 1), i)
                        l.RemoveRange(i, e - i + 1)
                        ' In SQL Server, these are evaluated when the statement runs, and
                        ' IDENT_CURRENT reports the table it names. Here all three become the same
                        ' literal, parLastId, or NULL when it is not positive. Any table argument
                        ' is removed with the parentheses.
                        l.Insert(i, New Tok("n"c, If(parLastId > 0, parLastId.ToString(), "NULL")))
                    Case "CONVERT"
                        If call_ Then
                            ' CONVERT(type, expr[, style]) → tds_convert('type', expr[, style])
                            Dim c = i + 2, d = 0
                            While c < l.Count AndAlso Not (d = 0 AndAlso (IsO(l(c), ",") OrElse IsO(l(c), ")")))
                                If IsO(l(c), "(") Then d += 1
                                If IsO(l(c), ")") Then d -= 1
                                c += 1
                            End While
                            Dim typ = String.Concat(l.GetRange(i + 2, c - i - 2).Select(Function(x) x.T))
                            l.RemoveRange(i + 2, c - i - 2)
                            l.Insert(i + 2, New Tok("s"c, "'" & typ & "'"))
                            t.T = "tds_convert"
                        End If
                    Case "CAST"
                        If call_ Then
                            ' CAST(expr AS type) → tds_convert('type', expr)
                            Dim e = CloseOf(l, i + 1), a = -1, d = 0
                            For j = i + 1 To e - 1
                                If IsO(l(j), "(") Then d += 1
                                If IsO(l(j), ")") Then d -= 1
                                If d = 1 AndAlso l(j).Eq("AS") Then a = j
                            Next
                            If a > 0 Then
                                Dim typ = String.Concat(l.GetRange(a + 1, e - a - 1).Select(Function(x) x.T))
                                l.RemoveRange(a, e - a)
                                l.InsertRange(i + 2, {New Tok("s"c, "'" & typ & "'"), New Tok("o"c, ",")})
                                t.T = "tds_convert"
                            End If
                        End If
                    Case "WITH"
                        If call_ AndAlso i + 2 < l.Count AndAlso SetOf("NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "XLOCK", "READUNCOMMITTED").Contains(l(i + 2).T) Then
                            ' Locking and isolation hints are removed with their parentheses, so
                            ' they have none of the effect SQL Server gives them.
                            l.RemoveRange(i, CloseOf(l, i + 1) - i + 1) : Continue While
                        End If
                    Case "TOP"
                        If i > 0 AndAlso (l(i - 1).Eq("SELECT") OrElse l(i - 1).Eq("DISTINCT") OrElse l(i - 1).Eq("ALL")) AndAlso i + 1 < l.Count Then
                            Dim e = If(call_, CloseOf(l, i + 1), i + 1)
                            Dim lim = l.GetRange(i + 1, e - i)
                            l.RemoveRange(i, e - i + 1)
                            Dim pct = i < l.Count AndAlso l(i).Eq("PERCENT")
                            ' SQL Server returns that percentage of the rows. Here, once PERCENT
                            ' is seen, no LIMIT is added at all, so every row comes back.
                            If pct Then l.RemoveAt(i)
                            ' SQL Server's WITH TIES also returns rows that tie with the last row
                            ' on the ORDER BY values. Here the words are removed, and the LIMIT
                            ' cuts those extra rows off.
                            If i + 1 < l.Count AndAlso l(i).Eq("WITH") AndAlso l(i + 1).Eq("TIES") Then l.RemoveRange(i, 2)
                            If Not pct Then
                                Dim j = i, d = 0
                                While j < l.Count
                                    If IsO(l(j), "(") Then d += 1
                                    If IsO(l(j), ")") Then
                                        If d = 0 Then Exit While
                                        d -= 1
                                    End If
                                    j += 1
                                End While
                                l.Insert(j, New Tok("w"c, "LIMIT"))
                                l.InsertRange(j + 1, lim)
                            End If
                            Continue While
                        End If
                End Select
            End If
            i += 1
        End While
    End Sub

    ''' <summary>SQLite 不認得的 DDL 選項拿掉: CLUSTERED, ON [PRIMARY], WITH (...), TEXTIMAGE_ON。</summary>
    Private Sub Clean(l As List(Of Tok))
        Dim i = 0
        While i < l.Count
            Dim t = l(i)
            If t.Eq("CLUSTERED") OrElse t.Eq("NONCLUSTERED") Then
                l.RemoveAt(i) : Continue While
            End If
            If (t.Eq("ON") OrElse t.Eq("TEXTIMAGE_ON")) AndAlso i + 1 < l.Count AndAlso l(i + 1).T.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) AndAlso Not (i + 2 < l.Count AndAlso l(i + 2).Eq("KEY")) Then
                l.RemoveRange(i, 2) : Continue While
            End If
            If t.Eq("TEXTIMAGE_ON") Then l.RemoveRange(i, Math.Min(2, l.Count - i)) : Continue While
            If t.Eq("WITH") AndAlso i > 0 AndAlso IsO(l(i - 1), ")") AndAlso i + 1 < l.Count AndAlso IsO(l(i + 1), "(") Then
                l.RemoveRange(i, CloseOf(l, i + 1) - i + 1) : Continue While
            End If
            i += 1
        End While
    End Sub

    ''' <summary>一個欄位定義: 型別加上 COLLATE (字元: 不分大小寫, 日期: 依日期比較), (max) 拿掉, IDENTITY 標出。</summary>
    Private Function ColDef(df As List(Of Tok), ByRef parIdent As Boolean) As List(Of Tok)
        Dim o As New List(Of Tok) From {New Tok("q"c, df(0).T)}
        Dim j = 1, typ = ""
        If df.Count > 1 AndAlso df(1).K <> "o"c Then
            typ = df(1).T
            o.Add(New Tok("w"c, typ)) : j = 2
            If j < df.Count AndAlso IsO(df(j), "(") Then
                Dim c = CloseOf(df, j)
                If Not (c = j + 2 AndAlso df(j + 1).Eq("max")) Then o.AddRange(df.GetRange(j, Math.Min(c, df.Count - 1) - j + 1))
                j = c + 1
            End If
        End If
        If IsTextType(typ) Then o.AddRange({New Tok("w"c, "COLLATE"), New Tok("w"c, "TDSTEXT")})
        If IsDateType(typ) Then o.AddRange({New Tok("w"c, "COLLATE"), New Tok("w"c, "TDSDATE")})
        parIdent = False
        While j < df.Count
            Dim t = df(j)
            If t.Eq("IDENTITY") Then
                parIdent = True
                ' The seed and increment in IDENTITY(seed, increment) are skipped. The column
                ' becomes INTEGER PRIMARY KEY AUTOINCREMENT, which SQLite starts at 1 and steps by
                ' 1, unlike SQL Server, which honours both numbers.
                If j + 1 < df.Count AndAlso IsO(df(j + 1), "(") Then j = CloseOf(df, j + 1)
            ElseIf t.Eq("COLLATE") Then
                j += 1
            ElseIf t.Eq("NOT") AndAlso j + 1 < df.Count AndAlso df(j + 1).Eq("FOR") Then
                j += 2
            ElseIf Not t.Eq("ROWGUIDCOL") Then
                o.Add(t)
            End If
            j += 1
        End While
        If parIdent Then
            o.RemoveAll(Function(x) x.Eq("PRIMARY") OrElse x.Eq("KEY") OrElse x.Eq("UNIQUE"))
            o.RemoveRange(1, If(o.Count > 1 AndAlso o(1).K = "w"c, 1, 0))
            o.InsertRange(1, {New Tok("w"c, "INTEGER"), New Tok("w"c, "PRIMARY"), New Tok("w"c, "KEY"), New Tok("w"c, "AUTOINCREMENT")})
            ' 型別後的 (n) 也去掉
            If o.Count > 5 AndAlso IsO(o(5), "(") Then o.RemoveRange(5, CloseOf(o, 5) - 4)
        End If
        Return o
    End Function

    ''' <summary>CREATE TABLE: 逐欄轉換; IDENTITY 欄成為 INTEGER PRIMARY KEY AUTOINCREMENT, 原主鍵若不同則改為 UNIQUE。</summary>
    Private Function CreateTable(l As List(Of Tok)) As List(Of Tok)
        Dim op = l.FindIndex(Function(t) IsO(t, "("))
        If op < 0 Then Return l
        Dim cp = CloseOf(l, op)
        Dim head = l.GetRange(0, op)
        If head(head.Count - 1).T.StartsWith("#") Then head.Insert(1, New Tok("w"c, "TEMP"))
        Dim defs As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For i = op + 1 To Math.Min(cp, l.Count) - 1
            Dim t = l(i)
            If IsO(t, "(") Then d += 1
            If IsO(t, ")") Then d -= 1
            If d = 0 AndAlso IsO(t, ",") Then defs.Add(cur) : cur = New List(Of Tok) Else cur.Add(t)
        Next
        If cur.Count > 0 Then defs.Add(cur)
        Dim identCol As String = Nothing, outDefs As New List(Of List(Of Tok)), cons As New List(Of List(Of Tok))
        For Each df In defs
            If df(0).K = "w"c AndAlso SetOf("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX").Contains(df(0).T) Then
                cons.Add(df) : Continue For
            End If
            Dim ident As Boolean
            outDefs.Add(ColDef(df, ident))
            If ident Then identCol = df(0).T
        Next
        If identCol IsNot Nothing Then
            For Each o In outDefs
                If Not o(0).T.Equals(identCol, StringComparison.OrdinalIgnoreCase) Then
                    Dim p = o.FindIndex(Function(x) x.Eq("PRIMARY"))
                    If p > 0 AndAlso p + 1 < o.Count AndAlso o(p + 1).Eq("KEY") Then o(p) = New Tok("w"c, "UNIQUE") : o.RemoveAt(p + 1)
                End If
            Next
            For k = cons.Count - 1 To 0 Step -1
                Dim c = cons(k), p = c.FindIndex(Function(x) x.Eq("PRIMARY"))
                If p >= 0 AndAlso p + 1 < c.Count AndAlso c(p + 1).Eq("KEY") Then
                    Dim cols = c.Skip(p + 2).Where(Function(x) x.K = "w"c OrElse x.K = "q"c).Where(Function(x) Not (x.Eq("ASC") OrElse x.Eq("DESC"))).ToList()
                    If cols.Count = 1 AndAlso cols(0).T.Equals(identCol, StringComparison.OrdinalIgnoreCase) Then
                        cons.RemoveAt(k)
                    Else
                        c(p) = New Tok("w"c, "UNIQUE") : c.RemoveAt(p + 1)
                    End If
                End If
            Next
        End If
        outDefs.AddRange(cons)
        Dim r As New List(Of Tok)(head)
        r.Add(New Tok("o"c, "("))
        For k = 0 To outDefs.Count - 1
            If k > 0 Then r.Add(New Tok("o"c, ","))
            r.AddRange(outDefs(k))
        Next
        r.Add(New Tok("o"c, ")"))
        Return r
    End Function

    '---------------------------------------------------------------- 字串 +
    ''' <summary>同一層中以 + 連起來的一串運算元: 有字串型別的運算元且沒有數值型別的運算元時, 整串的 + 改為 ||
    ''' (SQL Server 的 + 在兩邊都是字串時才是串接)。</summary>
    Private Sub Concat(l As List(Of Tok), s As Integer, e As Integer, sp As HashSet(Of String))
        Dim items As New List(Of Integer())
        Dim i = s
        While i < e
            Dim t = l(i)
            If IsO(t, "(") Then
                Dim c = Math.Min(CloseOf(l, i), e)
                Concat(l, i + 1, c, sp) : items.Add({i, Math.Min(c + 1, e)}) : i = c + 1
            ElseIf t.K = "w"c AndAlso Not Breakers.Contains(t.T) AndAlso i + 1 < e AndAlso IsO(l(i + 1), "(") Then
                Dim c = Math.Min(CloseOf(l, i + 1), e)
                Concat(l, i + 2, c, sp) : items.Add({i, Math.Min(c + 1, e)}) : i = c + 1
            Else
                items.Add({i, i + 1}) : i += 1
            End If
        End While
        Dim plus As New List(Of Integer), cur As New List(Of Integer()), intKinds = 0
        Dim operand = Sub()
                          If cur.Count > 0 Then intKinds = intKinds Or ExprType(l, cur(0)(0), cur(cur.Count - 1)(1), sp)
                          cur.Clear()
                      End Sub
        Dim finish = Sub()
                         operand()
                         If intKinds = 1 Then
                             For Each p In plus : l(p).T = "||" : Next
                         End If
                         plus.Clear() : intKinds = 0
                     End Sub
        For Each it In items
            Dim t = l(it(0)), one = it(1) - it(0) = 1
            If one AndAlso IsO(t, "+") Then
                operand()
                plus.Add(it(0))
            ElseIf one AndAlso (t.K = "w"c OrElse t.K = "o"c) AndAlso Breakers.Contains(t.T) Then
                finish()
            Else
                cur.Add(it)
            End If
        Next
        finish()
    End Sub

    Private ReadOnly NumFuncs As HashSet(Of String) = SetOf("COUNT", "SUM", "AVG", "LEN", "LENGTH", "CHARINDEX", "ABS", "ROUND", "FLOOR", "CEILING")

    ''' <summary>parL(a..b-1) 這個運算式的型別: 1 字串, 2 數值, 0 不知道。sp 有 "@x" 為字串參數, "#@x" 為數值參數。</summary>
    Private Function ExprType(l As List(Of Tok), a As Integer, b As Integer, sp As HashSet(Of String)) As Integer
        If b <= a Then Return 0
        Dim t = l(a)
        If b - a = 1 Then
            Select Case t.K
                Case "s"c : Return 1
                Case "n"c : Return 2
                Case "p"c : Return If(sp Is Nothing, 0, If(sp.Contains(t.T), 1, If(sp.Contains("#" & t.T), 2, 0)))
                Case "w"c, "q"c : Return If(TextCols.Contains(t.T), 1, If(NumCols.Contains(t.T), 2, 0))
            End Select
            Return 0
        End If
        Dim d = 0
        For j = a To b - 1
            If IsO(l(j), "(") Then d += 1
            If IsO(l(j), ")") Then d -= 1
            If d = 0 AndAlso IsO(l(j), "||") Then Return 1
        Next
        If IsO(t, "(") AndAlso CloseOf(l, a) = b - 1 Then Return ExprType(l, a + 1, b - 1, sp)
        If t.K = "w"c AndAlso IsO(l(a + 1), "(") AndAlso CloseOf(l, a + 1) = b - 1 Then
            If StrFuncs.Contains(t.T) Then Return 1
            If NumFuncs.Contains(t.T) Then Return 2
            If t.Eq("TDS_CONVERT") Then
                Dim strT = l(a + 2).T.Trim("'"c)
                Return If(IsTextType(strT), 1, If(IsDateType(strT), 0, 2))
            End If
            If t.Eq("IFNULL") OrElse t.Eq("COALESCE") OrElse t.Eq("NULLIF") OrElse t.Eq("MAX") OrElse t.Eq("MIN") Then
                Dim c = a + 2, dd = 0
                While c < b - 1 AndAlso Not (dd = 0 AndAlso IsO(l(c), ","))
                    If IsO(l(c), "(") Then dd += 1
                    If IsO(l(c), ")") Then dd -= 1
                    c += 1
                End While
                Return ExprType(l, a + 2, c, sp)
            End If
            Return 0
        End If
        ' a.b.c 限定名稱: 看最後一段
        For j = a To b - 1
            If ((j - a) Mod 2 = 0) <> (l(j).K = "w"c OrElse l(j).K = "q"c) Then Return 0
            If (j - a) Mod 2 = 1 AndAlso Not IsO(l(j), ".") Then Return 0
        Next
        If (b - a) Mod 2 = 0 Then Return 0
        Return ExprType(l, b - 1, b, sp)
    End Function
End Module
