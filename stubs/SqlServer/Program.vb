' SQL Server stand-in (stub): replaces the SQL Server that the program reaches through System.Data.SqlClient.
' 取代程式經 System.Data.SqlClient 連線的 SQL Server。
' 一個小型 TDS 7.4 伺服器, 只做 Mono 的 SqlClient 用到的部分 (PRELOGIN, LOGIN7, SQL batch,
' RPC sp_executesql, 交易管理請求), 把每個 T-SQL 敘述轉成 SQLite (Microsoft.Data.Sqlite, 記憶體資料庫) 執行。
' 用法: dotnet SqlServer.dll <port> <schema.sql> <data.sql>
'   啟動時由兩個檔案建立全新的資料庫, 在 127.0.0.1:<port> 聽候, 就緒時印出一行 "listening on 127.0.0.1:<port>"。
' 所有連線共用一個 SQLite 連線 (一次跑一個 batch); 交易以觸發程序記下的 undo 記錄還原, 所以交易外的連線不會被鎖住。
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serves as a SQL Server on the loopback address for System.Data.SqlClient. Main builds a fresh
''' in-memory SQLite database from the schema and data files, then starts one background thread per
''' client, each running a Session. Db.Exec splits each batch into statements, translates them with
''' TSql and runs them while holding the Gate lock. All clients therefore share one connection and
''' only one batch runs at a time, unlike SQL Server, which runs sessions side by side. Transactions
''' are kept as per-table undo rows written by triggers, and no data outlives the process.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: SqlServer <port> <schema.sql> <data.sql>")
            Environment.Exit(2)
        End If
        Dim intPort = Integer.Parse(args(0))
        Db.Open()
        Db.LoadFile(args(1))
        Db.LoadFile(args(2))
        Dim objLis As New TcpListener(IPAddress.Loopback, intPort)
        objLis.Start()
        Console.WriteLine("listening on 127.0.0.1:" & intPort)
        Console.Out.Flush()
        While True
            Dim objCli = objLis.AcceptTcpClient()
            Dim objTh As New Threading.Thread(Sub() Call New Session(objCli).Run())
            objTh.IsBackground = True
            objTh.Start()
        End While
    End Sub
End Module

''' <summary>一個結果欄: Kind i=int b=bit f=float d=decimal t=datetime s=nvarchar x=varbinary。</summary>
Public Class Col
    Public Name As String
    Public Kind As Char
    Public Size As Integer   ' int 的位元組數; char(n) 補空白的長度
    Public Scale As Byte
    Public Plp As Boolean
End Class

''' <summary>一個敘述的結果。</summary>
Public Class Res
    Public Cols As List(Of Col)
    Public Rows As List(Of Object())
    Public Count As Long = -1
    Public CurCmd As Integer
    Public Err As String
    Public ErrNo As Integer
    Public Env As Byte          ' 8 begin, 9 commit, 10 rollback (T-SQL 的 BEGIN TRAN 等)
    Public EnvNew As Long, EnvOld As Long
End Class

Public Module Db
    Public Conn As SqliteConnection
    Public ReadOnly Gate As New Object
    Public Cur As Session          ' 正在執行的連線 (持有 Gate 時)
    Public Seq As Long             ' undo 記錄的流水號
    Private Replaying As Boolean
    Private ReadOnly Undo As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly UndoAlias As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const DateFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private NextTx As Long

    Private Function Nul(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Sub Fn(parName As String, parF As Func(Of Object(), Object))
        Conn.CreateFunction(Of Object)(parName, Function(a As Object()) parF(a), False)
    End Sub

    Public Sub Open()
        Conn = New SqliteConnection("Data Source=:memory:")
        Conn.Open()
        Conn.CreateCollation("TDSTEXT", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        Conn.CreateCollation("TDSDATE", Function(a As String, b As String) String.CompareOrdinal(NormDate(a), NormDate(b)))
        Fn("tds_tx", Function(a)
                         If Replaying OrElse Cur Is Nothing OrElse Cur.TxId = 0 Then Return 0L
                         If CStr(a(0)) <> "" Then Cur.Touched.Add(CStr(a(0)))
                         Return Cur.TxId
                     End Function)
        Fn("tds_seq", Function(a)
                          Seq += 1
                          Return Seq
                      End Function)
        Fn("tds_normdate", Function(a) If(TypeOf a(0) Is String, NormDate(CStr(a(0))), a(0)))
        Fn("getdate", Function(a) DateTime.Now.ToString(DateFmt, Inv))
        Fn("getutcdate", Function(a) DateTime.UtcNow.ToString(DateFmt, Inv))
        Fn("str", Function(a)
                      If Nul(a(0)) Then Return Nothing
                      Dim intLen = If(a.Length > 1, CInt(a(1)), 10), intDec = If(a.Length > 2, CInt(a(2)), 0)
                      Dim s = Math.Round(Convert.ToDouble(a(0), Inv), intDec, MidpointRounding.AwayFromZero).ToString("F" & intDec, Inv)
                      Return If(s.Length > intLen, New String("*"c, intLen), s.PadLeft(intLen))
                  End Function)
        Fn("len", Function(a) If(Nul(a(0)), Nothing, CObj(CLng(Str(a(0)).TrimEnd(" "c).Length))))
        Fn("tds_left", Function(a) If(Nul(a(0)), Nothing, CObj(Left(Str(a(0)), CInt(a(1))))))
        Fn("tds_right", Function(a) If(Nul(a(0)), Nothing, CObj(Right(Str(a(0)), CInt(a(1))))))
        Fn("tds_convert", Function(a) ConvertTo(CStr(a(0)), a(1), If(a.Length > 2 AndAlso Not Nul(a(2)), CInt(a(2)), -1)))
    End Sub

    Private Function Str(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        Return Convert.ToString(v, Inv)
    End Function

    ''' <summary>日期字串 (年在前: yyyy/M/d, yyyy-M-d[ H:m[:s[.f]]], yyyyMMdd) 解析。</summary>
    Public Function TryDate(parS As String, ByRef parD As DateTime) As Boolean
        Dim s = If(parS, "").Trim()
        If s.Length < 8 OrElse Not (Char.IsDigit(s(0)) AndAlso Char.IsDigit(s(1)) AndAlso Char.IsDigit(s(2)) AndAlso Char.IsDigit(s(3))) Then Return False
        If s.Length = 8 AndAlso s.All(Function(c) Char.IsDigit(c)) Then Return DateTime.TryParseExact(s, "yyyyMMdd", Inv, DateTimeStyles.None, parD)
        Return DateTime.TryParse(s.Replace("T"c, " "c), Inv, DateTimeStyles.AllowWhiteSpaces, parD)
    End Function

    Public Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        Dim d As DateTime
        If TryDate(Convert.ToString(v, Inv), d) Then Return d
        ' A blank string becomes 1900-01-01, as in SQL Server. Only year-first text parses, so a
        ' value such as 'Jan 5 2026' fails here, though SQL Server accepts it.
        If Convert.ToString(v, Inv).Trim() = "" Then Return New DateTime(1900, 1, 1)
        Throw New FormatException("Conversion failed when converting date and/or time from character string.")
    End Function

    ''' <summary>存放格式 yyyy-MM-dd HH:mm:ss.fff; 不是日期者原樣傳回。</summary>
    Public Function NormDate(s As String) As String
        If s Is Nothing OrElse (s.Length = 23 AndAlso s(4) = "-"c AndAlso s(10) = " "c AndAlso s(19) = "."c) Then Return s
        Dim d As DateTime
        If TryDate(s, d) Then Return d.ToString(DateFmt, Inv)
        Return s
    End Function

    ''' <summary>CONVERT/CAST 的型別轉換。</summary>
    Public Function ConvertTo(parType As String, v As Object, parStyle As Integer) As Object
        If Nul(v) Then Return Nothing
        Dim strBase = TSql.BaseType(parType)
        If TSql.IsTextType(strBase) Then
            Dim s As String
            Dim d As DateTime
            If parStyle >= 0 AndAlso TypeOf v Is String AndAlso TryDate(CStr(v), d) Then
                Dim fmt As String = DateFmt
                Select Case parStyle Mod 100
                    Case 1 : fmt = "MM/dd/yyyy"
                    Case 2 : fmt = "yyyy.MM.dd"
                    Case 3 : fmt = "dd/MM/yyyy"
                    Case 8, 108 : fmt = "HH:mm:ss"
                    Case 11 : fmt = "yyyy/MM/dd"
                    Case 12 : fmt = "yyyyMMdd"
                    Case 20 : fmt = "yyyy-MM-dd HH:mm:ss"
                    Case 23 : fmt = "yyyy-MM-dd"
                End Select
                ' Only formats that start with the year lose the century. Styles 1 and 3 therefore
                ' keep four digits (01/05/2026) where SQL Server gives two. Styles 20 and 23 drop
                ' to two (26-01-05) where SQL Server keeps four. Styles not listed above fall back
                ' to yyyy-MM-dd HH:mm:ss.fff.
                If parStyle < 100 AndAlso (parStyle Mod 100) <> 8 AndAlso fmt.StartsWith("yyyy") Then fmt = fmt.Substring(2)
                s = d.ToString(fmt, Inv)
            Else
                s = Str(v)
            End If
            Dim m = Regex.Match(parType, "\((\d+)\)")
            If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
            Return s
        End If
        If TSql.IsDateType(strBase) Then Return ToDate(v).ToString(DateFmt, Inv)
        Select Case strBase
            Case "int", "bigint", "smallint", "tinyint", "bit"
                Dim dbl As Double
                If TypeOf v Is String Then
                    ' A string such as '1.5' is parsed as a double and truncated, so it converts
                    ' to the int 1. SQL Server fails converting that varchar to int.
                    If Not Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, dbl) Then Throw New FormatException("Conversion failed when converting the varchar value '" & CStr(v) & "' to data type " & strBase & ".")
                Else
                    dbl = Convert.ToDouble(v, Inv)
                End If
                If strBase = "bit" Then Return If(dbl <> 0, 1L, 0L)
                Return CLng(Math.Truncate(dbl))
            Case "decimal", "numeric", "money", "smallmoney", "float", "real"
                Dim dbl As Double
                If TypeOf v Is String AndAlso Not Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, dbl) Then Throw New FormatException("Error converting data type varchar to " & strBase & ".")
                If Not TypeOf v Is String Then dbl = Convert.ToDouble(v, Inv)
                Dim m = Regex.Match(parType, ",\s*(\d+)\)")
                If m.Success Then dbl = Math.Round(dbl, CInt(m.Groups(1).Value), MidpointRounding.AwayFromZero)
                If (strBase = "decimal" OrElse strBase = "numeric") AndAlso Not m.Success Then dbl = Math.Round(dbl, MidpointRounding.AwayFromZero)
                Return dbl
        End Select
        Return v
    End Function

    '------------------------------------------------------------ 載入與 schema
    Private Function Cmd(parSql As String, ParamArray parPs As Object()) As SqliteCommand
        Dim c = Conn.CreateCommand()
        c.CommandText = parSql
        For k = 0 To parPs.Length - 1 Step 2
            c.Parameters.AddWithValue(CStr(parPs(k)), If(parPs(k + 1), DBNull.Value))
        Next
        Return c
    End Function

    Public Sub X(parSql As String, ParamArray parPs As Object())
        Using c = Cmd(parSql, parPs)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Q(parSql As String, ParamArray parPs As Object()) As List(Of Object())
        Dim r As New List(Of Object())
        Using c = Cmd(parSql, parPs), rd = c.ExecuteReader()
            While rd.Read()
                Dim v(rd.FieldCount - 1) As Object
                rd.GetValues(v)
                r.Add(v)
            End While
        End Using
        Return r
    End Function

    Public Function StripGo(parSql As String) As String
        Return Regex.Replace(parSql, "^\s*GO\s*;?\s*$", "", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
    End Function

    ''' <summary>執行 schema.sql 或 data.sql; 失敗的敘述印到 stderr 後繼續。</summary>
    Public Sub LoadFile(parPath As String)
        Dim strName = Path.GetFileName(parPath)
        X("BEGIN")
        For Each toks In TSql.Split(TSql.Lex(StripGo(File.ReadAllText(parPath))))
            Try
                Dim st = TSql.Translate(toks, Nothing, 0)
                If st.Kind = "SKIP" AndAlso st.Arg IsNot Nothing Then Console.Error.WriteLine(strName & ": skipped: " & st.Arg & ": " & Short_(toks))
                If st.Sql IsNot Nothing Then X(st.Sql)
            Catch ex As Exception
                Console.Error.WriteLine(strName & ": FAILED: " & ex.Message & " :: " & Short_(toks))
            End Try
        Next
        X("COMMIT")
        RefreshSchema()
    End Sub

    Private Function Short_(parToks As List(Of Tok)) As String
        Dim s = TSql.Emit(parToks)
        Return If(s.Length > 300, s.Substring(0, 300) & " ...", s)
    End Function

    Private Function QN(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ''' <summary>字元欄位名稱表 (給字串 + 的判斷), 並為每個表建 undo 記錄表與觸發程序。</summary>
    Public Sub RefreshSchema()
        Dim objText As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), objNum As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim objSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row In Q("SELECT name, 'main' FROM sqlite_master WHERE type='table' UNION ALL SELECT name, 'temp' FROM sqlite_temp_master WHERE type='table'")
            Dim t = CStr(row(0))
            objSeen.Add(t)
            If t.StartsWith("sqlite_") OrElse t.StartsWith("_u_") Then Continue For
            Dim cols As New List(Of String), pks As New List(Of String), dates As New List(Of String)
            For Each c In Q("SELECT name, type, pk FROM pragma_table_info(@t, @s)", "@t", t, "@s", row(1))
                cols.Add(CStr(c(0)))
                If TSql.IsDateType(CStr(c(1))) Then dates.Add(QN(CStr(c(0))))
                If TSql.IsTextType(CStr(c(1))) Then objText.Add(CStr(c(0))) Else objNum.Add(CStr(c(0)))
                If CLng(c(2)) > 0 Then pks.Add(CStr(c(1)).ToUpperInvariant())
            Next
            If CStr(row(1)) = "temp" Then Continue For
            If Undo.ContainsKey(t) AndAlso Undo(t).SequenceEqual(cols) Then Continue For
            Dim u = QN("_u_" & t), cl = String.Join(",", cols.Select(AddressOf QN))
            Dim oc = String.Join(",", cols.Select(Function(c) "OLD." & QN(c)))
            Dim w = " WHEN tds_tx('" & t.Replace("'", "''") & "')>0 BEGIN INSERT INTO " & u
            X("DROP TABLE IF EXISTS " & u)
            X("CREATE TABLE " & u & "(_seq,_tx,_op,_rid,_nrid," & cl & ")")
            For Each k In {"i", "u", "d"}
                X("DROP TRIGGER IF EXISTS " & QN("_u" & k & "_" & t))
            Next
            X("CREATE TRIGGER " & QN("_ui_" & t) & " AFTER INSERT ON " & QN(t) & w & "(_seq,_tx,_op,_rid) VALUES(tds_seq(),tds_tx(''),'I',NEW.rowid); END")
            ' BEFORE: 日期正規化觸發的內層 UPDATE 記在外層之後, 倒序還原時最後還原的是原值
            X("CREATE TRIGGER " & QN("_uu_" & t) & " BEFORE UPDATE ON " & QN(t) & w & "(_seq,_tx,_op,_rid,_nrid," & cl & ") VALUES(tds_seq(),tds_tx(''),'U',OLD.rowid,NEW.rowid," & oc & "); END")
            X("CREATE TRIGGER " & QN("_ud_" & t) & " AFTER DELETE ON " & QN(t) & w & "(_seq,_tx,_op,_rid," & cl & ") VALUES(tds_seq(),tds_tx(''),'D',OLD.rowid," & oc & "); END")
            ' 日期欄一律存成 yyyy-MM-dd HH:mm:ss.fff (排序, MAX 與輸出型別才一致)
            X("DROP TRIGGER IF EXISTS " & QN("_dn_i_" & t))
            X("DROP TRIGGER IF EXISTS " & QN("_dn_u_" & t))
            If dates.Count > 0 Then
                Dim strSet = " BEGIN UPDATE " & QN(t) & " SET " & String.Join(",", dates.Select(Function(c) c & "=tds_normdate(" & c & ")")) & " WHERE rowid=NEW.rowid; END"
                X("CREATE TRIGGER " & QN("_dn_i_" & t) & " AFTER INSERT ON " & QN(t) & strSet)
                X("CREATE TRIGGER " & QN("_dn_u_" & t) & " AFTER UPDATE OF " & String.Join(",", dates) & " ON " & QN(t) & strSet)
            End If
            Undo(t) = cols
            If pks.Count = 1 AndAlso pks(0) = "INTEGER" Then UndoAlias.Add(t) Else UndoAlias.Remove(t)
        Next
        For Each t In Undo.Keys.Where(Function(k) Not objSeen.Contains(k)).ToList()
            Undo.Remove(t)
        Next
        Dim objBoth = objText.Intersect(objNum, StringComparer.OrdinalIgnoreCase).ToList()
        objText.ExceptWith(objBoth) : objNum.ExceptWith(objBoth)
        TSql.TextCols = objText : TSql.NumCols = objNum
    End Sub

    '------------------------------------------------------------ 交易 (持有 Gate 時呼叫)
    Public Sub TxBegin(s As Session)
        ' A BEGIN inside an open transaction keeps the same id, so one COMMIT or ROLLBACK ends
        ' everything. In SQL Server each nested BEGIN TRAN raises @@TRANCOUNT, and a COMMIT lowers
        ' it by only one.
        If s.TxId = 0 Then s.TxId = Threading.Interlocked.Increment(NextTx)
    End Sub

    Public Sub TxCommit(s As Session)
        For Each t In s.Touched
            If Undo.ContainsKey(t) Then X("DELETE FROM " & QN("_u_" & t) & " WHERE _tx=@tx", "@tx", s.TxId)
        Next
        s.Touched.Clear() : s.Saves.Clear() : s.TxId = 0
    End Sub

    ''' <summary>把 parMark 之後此交易的變更依相反順序還原; parMark = 0 時整個交易結束。</summary>
    Public Sub Rollback(s As Session, parMark As Long)
        ' The undo rows are replayed in place of any locking. Other sessions can read and change
        ' this transaction's uncommitted rows while it is open, where SQL Server's locks would by
        ' default make them wait.
        Replaying = True
        Try
            For Each t In s.Touched
                If Not Undo.ContainsKey(t) Then Continue For
                Dim u = QN("_u_" & t), tn = QN(t), cl = String.Join(",", Undo(t).Select(AddressOf QN))
                For Each r In Q("SELECT _seq,_op,_rid,_nrid FROM " & u & " WHERE _tx=@tx AND _seq>@m ORDER BY _seq DESC", "@tx", s.TxId, "@m", parMark)
                    Select Case CStr(r(1))
                        Case "I" : X("DELETE FROM " & tn & " WHERE rowid=@r", "@r", r(2))
                        Case "U" : X("UPDATE " & tn & " SET (" & cl & ")=(SELECT " & cl & " FROM " & u & " WHERE _seq=@s) WHERE rowid=@r", "@s", r(0), "@r", r(3))
                        Case "D"
                            If UndoAlias.Contains(t) Then
                                X("INSERT INTO " & tn & "(" & cl & ") SELECT " & cl & " FROM " & u & " WHERE _seq=@s", "@s", r(0))
                            Else
                                X("INSERT INTO " & tn & "(rowid," & cl & ") SELECT _rid," & cl & " FROM " & u & " WHERE _seq=@s", "@s", r(0))
                            End If
                    End Select
                Next
                X("DELETE FROM " & u & " WHERE _tx=@tx AND _seq>@m", "@tx", s.TxId, "@m", parMark)
            Next
        Finally
            Replaying = False
        End Try
        If parMark = 0 Then s.Touched.Clear() : s.Saves.Clear() : s.TxId = 0
    End Sub

    '------------------------------------------------------------ 執行
    ''' <summary>執行一個 batch 或 sp_executesql 的語句; 第一個錯誤後停止。parPars 的鍵為小寫 @name。</summary>
    Public Function Exec(s As Session, parSql As String, parPars As Dictionary(Of String, Object), parStrPars As HashSet(Of String)) As List(Of Res)
        Dim objOut As New List(Of Res)
        SyncLock Gate
            Cur = s
            Try
                For Each toks In TSql.Split(TSql.Lex(StripGo(parSql)))
                    Dim r As Res
                    Try
                        r = RunOne(s, toks, parPars, parStrPars)
                    Catch ex As Exception
                        ' "SQLite Error 1: 'no such table: x'." → "no such table: x"
                        Dim strMsg = Regex.Replace(ex.Message, "^SQLite Error \d+: '(.*)'\.$", "$1", RegexOptions.Singleline)
                        r = New Res With {.Err = strMsg, .ErrNo = ErrNo(strMsg)}
                    End Try
                    If r IsNot Nothing Then objOut.Add(r)
                    ' Any failing statement ends the whole batch here. In SQL Server many
                    ' statement errors, such as constraint violations, end only that statement,
                    ' and the rest of the batch still runs.
                    If r IsNot Nothing AndAlso r.Err IsNot Nothing Then Exit For
                Next
            Finally
                Cur = Nothing
            End Try
        End SyncLock
        Return objOut
    End Function

    ''' <summary>
    ''' Maps SQLite's message text onto a few SQL Server error numbers. The message sent keeps
    ''' SQLite's wording, not SQL Server's, and any message not matched here gets 50000.
    ''' </summary>
    Private Function ErrNo(parMsg As String) As Integer
        If parMsg.Contains("UNIQUE constraint") Then Return 2627
        If parMsg.Contains("NOT NULL constraint") Then Return 515
        If parMsg.Contains("no such table") Then Return 208
        If parMsg.Contains("no such column") Then Return 207
        If parMsg.Contains("syntax error") Then Return 102
        If parMsg.Contains("Conversion failed") Then Return 245
        Return 50000
    End Function

    Private Function RunOne(s As Session, parToks As List(Of Tok), parPars As Dictionary(Of String, Object), parStrPars As HashSet(Of String)) As Res
        Dim st = TSql.Translate(parToks, parStrPars, s.LastId)
        Dim r As New Res
        Select Case st.Kind
            Case "SKIP" : Return Nothing
            Case "NOCOUNT"
                s.NoCount = (st.Arg = "ON")
                Return Nothing
            Case "BEGIN"
                TxBegin(s)
                r.Env = 8 : r.EnvNew = s.TxId
                Return r
            Case "COMMIT"
                ' A COMMIT with no open transaction succeeds here with id 0, where SQL Server
                ' raises error 3902.
                r.Env = 9 : r.EnvOld = s.TxId
                TxCommit(s)
                Return r
            Case "ROLLBACK"
                If st.Arg <> "" AndAlso s.Saves.ContainsKey(st.Arg) Then
                    Rollback(s, s.Saves(st.Arg))
                    Return Nothing
                End If
                r.Env = 10 : r.EnvOld = s.TxId
                Rollback(s, 0)
                Return r
            Case "SAVE"
                s.Saves(st.Arg) = Seq
                Return Nothing
        End Select
        Using c = Conn.CreateCommand()
            c.CommandText = st.Sql
            If parPars IsNot Nothing Then
                For Each kv In parPars
                    c.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
                Next
            End If
            Using rd = c.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim n = rd.FieldCount, decl(n - 1) As String
                    For i = 0 To n - 1
                        Try
                            decl(i) = rd.GetDataTypeName(i)
                        Catch ex As Exception
                            decl(i) = ""
                        End Try
                    Next
                    r.Rows = New List(Of Object())
                    While rd.Read()
                        Dim v(n - 1) As Object
                        rd.GetValues(v)
                        r.Rows.Add(v)
                    End While
                    If decl.Any(Function(x) TSql.BaseType(x) = "decimal" OrElse TSql.BaseType(x) = "numeric" OrElse TSql.BaseType(x).EndsWith("char")) Then FullDecl(rd, decl)
                    r.Cols = New List(Of Col)
                    For i = 0 To n - 1
                        Dim strName = rd.GetName(i)
                        ' An alias that contains a space, such as [Unit Name], is also sent as an
                        ' empty name, unlike SQL Server, which sends the alias as written.
                        If strName.Contains("(") OrElse strName.Contains(" ") Then strName = ""
                        r.Cols.Add(MakeCol(strName, decl(i), r.Rows, i))
                    Next
                    r.Count = r.Rows.Count : r.CurCmd = &HC1
                Else
                    Select Case st.Kind
                        Case "INSERT" : r.CurCmd = &HC3
                        Case "DELETE" : r.CurCmd = &HC4
                        Case "UPDATE" : r.CurCmd = &HC5
                    End Select
                    If r.CurCmd <> 0 Then r.Count = rd.RecordsAffected
                End If
            End Using
        End Using
        If st.Kind = "INSERT" AndAlso r.Count > 0 Then s.LastId = CLng(Q("SELECT last_insert_rowid()")(0)(0))
        If st.Kind = "DDL" Then RefreshSchema()
        Return r
    End Function

    ''' <summary>GetDataTypeName 去掉了 (p,s) 與 (n): 由來源表的 pragma 取回完整型別。</summary>
    Private Sub FullDecl(rd As SqliteDataReader, decl As String())
        Try
            Dim objSchema = rd.GetSchemaTable()
            For i = 0 To decl.Length - 1
                Dim row = objSchema.Rows(i)
                If IsDBNull(row("BaseTableName")) OrElse IsDBNull(row("BaseColumnName")) Then Continue For
                For Each c In Q("SELECT type FROM pragma_table_info(@t) WHERE name=@c", "@t", row("BaseTableName"), "@c", row("BaseColumnName"))
                    decl(i) = CStr(c(0))
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>欄型別: 有宣告型別且值都轉得過去就用宣告型別, 否則由值推定。值同時換成該型別。</summary>
    Private Function MakeCol(parName As String, parDecl As String, parRows As List(Of Object()), i As Integer) As Col
        Dim c As New Col With {.Name = parName}
        ' 沒有宣告型別時 Microsoft.Data.Sqlite 依值回傳 INTEGER/REAL/TEXT/BLOB: 由值推定
        Dim strBase = If(parDecl = "INTEGER" OrElse parDecl = "REAL" OrElse parDecl = "TEXT" OrElse parDecl = "BLOB", "", TSql.BaseType(parDecl))
        Dim blnDecl = True
        Select Case strBase
            Case "tinyint" : c.Kind = "i"c : c.Size = 1
            Case "smallint" : c.Kind = "i"c : c.Size = 2
            Case "int" : c.Kind = "i"c : c.Size = 4
            Case "bigint" : c.Kind = "i"c : c.Size = 8
            Case "bit" : c.Kind = "b"c
            Case "float", "double", "real" : c.Kind = "f"c
            Case "decimal", "numeric", "money", "smallmoney"
                c.Kind = "d"c
                Dim m = Regex.Match(parDecl, ",\s*(\d+)\s*\)")
                c.Scale = If(m.Success, CByte(m.Groups(1).Value), If(strBase.Contains("money"), CByte(4), CByte(0)))
            Case "varbinary", "binary", "image" : c.Kind = "x"c
            Case Else
                If TSql.IsDateType(strBase) Then
                    c.Kind = "t"c
                ElseIf TSql.IsTextType(strBase) OrElse strBase = "time" Then
                    c.Kind = "s"c
                    Dim m = Regex.Match(parDecl, "^\s*n?char\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
                    If m.Success Then c.Size = CInt(m.Groups(1).Value)
                Else
                    blnDecl = False
                End If
        End Select
        If blnDecl Then
            Try
                Dim objConv(parRows.Count - 1) As Object
                For k = 0 To parRows.Count - 1
                    objConv(k) = ConvVal(c, parRows(k)(i))
                Next
                For k = 0 To parRows.Count - 1
                    parRows(k)(i) = objConv(k)
                Next
                SetPlp(c, parRows, i)
                Return c
            Catch ex As Exception
                c.Size = 0
            End Try
        End If
        ' 由值推定
        Dim blnInt = False, blnDbl = False, blnStr = False, blnBin = False, blnBig = False, blnAllDate = True
        For Each row In parRows
            Dim v = row(i)
            If TypeOf v Is Long Then
                blnInt = True
                If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then blnBig = True
            ElseIf TypeOf v Is Double Then
                blnDbl = True
            ElseIf TypeOf v Is String Then
                blnStr = True
                If Not Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$") Then blnAllDate = False
            ElseIf TypeOf v Is Byte() Then
                blnBin = True
            End If
        Next
        If blnStr Then
            c.Kind = If(blnAllDate AndAlso Not (blnInt OrElse blnDbl OrElse blnBin), "t"c, "s"c)
        ElseIf blnBin Then
            c.Kind = If(blnInt OrElse blnDbl, "s"c, "x"c)
        ElseIf blnDbl Then
            c.Kind = "f"c
        ElseIf blnInt Then
            c.Kind = "i"c : c.Size = If(blnBig, 8, 4)
        Else
            c.Kind = "s"c
        End If
        For Each row In parRows
            row(i) = ConvVal(c, row(i))
        Next
        SetPlp(c, parRows, i)
        Return c
    End Function

    Private Sub SetPlp(c As Col, parRows As List(Of Object()), i As Integer)
        For Each row In parRows
            If (c.Kind = "s"c AndAlso TypeOf row(i) Is String AndAlso CStr(row(i)).Length > 4000) OrElse (c.Kind = "x"c AndAlso TypeOf row(i) Is Byte() AndAlso CType(row(i), Byte()).Length > 8000) Then c.Plp = True
        Next
    End Sub

    Private Function ConvVal(c As Col, v As Object) As Object
        If Nul(v) Then Return DBNull.Value
        Select Case c.Kind
            Case "i"c
                Dim n As Long
                If TypeOf v Is Long Then
                    n = CLng(v)
                ElseIf TypeOf v Is Double AndAlso Math.Floor(CDbl(v)) = CDbl(v) Then
                    n = CLng(v)
                ElseIf TypeOf v Is String AndAlso CStr(v).Trim() = "" Then
                    n = 0
                ElseIf Not (TypeOf v Is String AndAlso Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, Inv, n)) Then
                    Throw New InvalidCastException()
                End If
                Select Case c.Size
                    Case 1 : Return CByte(n)
                    Case 2 : Return CShort(n)
                    Case 4 : Return CInt(n)
                End Select
                Return n
            Case "b"c
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return CDbl(v) <> 0
                Select Case CStr(v).Trim().ToLowerInvariant()
                    Case "1", "true" : Return True
                    Case "0", "false", "" : Return False
                End Select
                Throw New InvalidCastException()
            Case "f"c
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return CDbl(v)
                Return Double.Parse(CStr(v).Trim(), NumberStyles.Float, Inv)
            Case "d"c
                Dim d As Decimal
                If TypeOf v Is Long Then
                    d = CLng(v)
                ElseIf TypeOf v Is Double Then
                    d = CDec(CDbl(v))
                Else
                    d = Decimal.Parse(CStr(v).Trim(), NumberStyles.Float, Inv)
                End If
                Return Math.Round(d, c.Scale, MidpointRounding.AwayFromZero)
            Case "t"c
                If TypeOf v Is String Then Return ToDate(v)
                Throw New InvalidCastException()
            Case "x"c
                If TypeOf v Is Byte() Then Return v
                Throw New InvalidCastException()
        End Select
        If TypeOf v Is Byte() Then Throw New InvalidCastException()
        Dim s = Str(v)
        If c.Size > 0 AndAlso s.Length < c.Size Then s = s.PadRight(c.Size)
        Return s
    End Function
End Module
