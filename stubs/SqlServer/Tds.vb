Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

' 一條 TDS 連線: 讀封包、解析 PRELOGIN/LOGIN7/batch/RPC/交易管理請求, 寫回 token。

''' <summary>回應的 token 串 (小端序)。</summary>
Public Class TokenWriter
    Private ReadOnly Ms As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Ms)
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Function ToArray() As Byte()
        W.Flush()
        Return Ms.ToArray()
    End Function
    Public Sub B(v As Integer)
        W.Write(CByte(v))
    End Sub
    Public Sub U16(v As Integer)
        W.Write(CUShort(v))
    End Sub
    Public Sub Raw(v As Byte())
        W.Write(v)
    End Sub
    Public Sub BVar(s As String)
        B(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVar(s As String)
        U16(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(parTok As Integer, parStatus As Integer, parCurCmd As Integer, parCount As Long)
        B(parTok) : U16(parStatus) : U16(parCurCmd) : W.Write(parCount)
    End Sub

    ''' <summary>ERROR (0xAA); class 16 讓 SqlClient 丟出 SqlException。</summary>
    Public Sub Err(parNo As Integer, parMsg As String, Optional parClass As Integer = 16)
        Dim t As New TokenWriter
        ' Every ERROR token gets the same fixed server name, an empty procedure name and line
        ' number 1. A real SQL Server reports its own server name, the procedure and the line that
        ' failed.
        t.W.Write(parNo) : t.B(1) : t.B(parClass) : t.UsVar(parMsg) : t.BVar("ActProd") : t.BVar("") : t.W.Write(1)
        Dim a = t.ToArray()
        B(&HAA) : U16(a.Length) : Raw(a)
    End Sub

    Public Sub Env(parType As Integer, parData As Byte())
        B(&HE3) : U16(parData.Length + 1) : B(parType) : Raw(parData)
    End Sub

    Public Sub EnvStr(parType As Integer, parNew As String, parOld As String)
        Dim t As New TokenWriter
        t.BVar(parNew) : t.BVar(parOld)
        Env(parType, t.ToArray())
    End Sub

    ''' <summary>交易 ENVCHANGE: 8 begin (new = 描述子), 9 commit / 10 rollback (old = 描述子)。</summary>
    Public Sub EnvTx(parType As Integer, parNew As Long, parOld As Long)
        Dim t As New TokenWriter
        For Each v In {parNew, parOld}
            If v = 0 Then
                t.B(0)
            Else
                t.B(8) : t.W.Write(v)
            End If
        Next
        Env(parType, t.ToArray())
    End Sub

    Public Sub LoginAck()
        Dim t As New TokenWriter
        ' This LOGINACK always announces TDS 7.4 and the same fixed product name and version,
        ' whatever the client asked for. A real SQL Server negotiates the TDS version and reports
        ' its own build.
        t.B(1) : t.Raw({&H74, 0, 0, &H4}) : t.BVar("Microsoft SQL Server") : t.Raw({15, 0, 7, &HD0})
        Dim a = t.ToArray()
        B(&HAD) : U16(a.Length) : Raw(a)
    End Sub

    Public Sub ColMeta(parCols As List(Of Col))
        B(&H81) : U16(parCols.Count)
        For Each c In parCols
            W.Write(0) : U16(1)   ' user type, flags = nullable
            Select Case c.Kind
                Case "i"c : B(&H26) : B(c.Size)
                Case "b"c : B(&H68) : B(1)
                Case "f"c : B(&H6D) : B(8)
                ' Decimal columns always report length 17 and precision 38. A real SQL Server
                ' reports the precision the column was declared with.
                Case "d"c : B(&H6A) : B(17) : B(38) : B(c.Scale)
                Case "t"c : B(&H6F) : B(8)
                Case "x"c : B(&HA5) : U16(If(c.Plp, &HFFFF, 8000))
                Case Else : B(&HE7) : U16(If(c.Plp, &HFFFF, 8000)) : Raw(Collation)
            End Select
            BVar(c.Name)
        Next
    End Sub

    Public Sub Row(parCols As List(Of Col), parV As Object())
        B(&HD1)
        For i = 0 To parCols.Count - 1
            Dim c = parCols(i), v = parV(i), isNull = TypeOf v Is DBNull OrElse v Is Nothing
            Select Case c.Kind
                Case "i"c
                    If isNull Then B(0) : Continue For
                    B(c.Size)
                    Select Case c.Size
                        Case 1 : B(CByte(v))
                        Case 2 : W.Write(CShort(v))
                        Case 4 : W.Write(CInt(v))
                        Case Else : W.Write(CLng(v))
                    End Select
                Case "b"c
                    If isNull Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
                Case "f"c
                    If isNull Then B(0) Else B(8) : W.Write(CDbl(v))
                Case "d"c
                    If isNull Then B(0) : Continue For
                    Dim d = CDec(v)
                    Dim n As New BigInteger(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                    Dim a = n.ToByteArray()
                    B(17) : B(If(d < 0, 0, 1))
                    For k = 0 To 15
                        B(If(k < a.Length, a(k), 0))
                    Next
                Case "t"c
                    If isNull Then B(0) : Continue For
                    Dim d = CDate(v)
                    Dim intDays = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                    Dim lngTicks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    If lngTicks >= 25920000 Then intDays += 1 : lngTicks = 0
                    B(8) : W.Write(intDays) : W.Write(CUInt(lngTicks))
                Case Else
                    Dim a As Byte() = Nothing
                    If Not isNull Then a = If(c.Kind = "x"c, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                    If c.Plp Then
                        If isNull Then W.Write(ULong.MaxValue) : Continue For
                        W.Write(CULng(a.Length))
                        If a.Length > 0 Then W.Write(a.Length) : Raw(a)
                        W.Write(0)
                    ElseIf isNull Then
                        U16(&HFFFF)
                    Else
                        U16(a.Length) : Raw(a)
                    End If
            End Select
        Next
    End Sub
End Class

Public Class Session
    Private ReadOnly Cli As TcpClient
    Private ReadOnly St As NetworkStream
    Private PacketSize As Integer = 4096
    Public TxId As Long
    Public ReadOnly Touched As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Saves As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Public LastId As Long
    Public NoCount As Boolean

    Public Sub New(parCli As TcpClient)
        Cli = parCli
        Cli.NoDelay = True
        St = Cli.GetStream()
    End Sub

    Public Sub Run()
        Try
            While True
                Dim bytType As Byte, bytStatus As Byte
                Dim msg = ReadMessage(bytType, bytStatus)
                If msg Is Nothing Then Exit While
                ' Only NoCount, LastId and an open transaction are reset here, and no reset
                ' acknowledgement is sent. A real SQL Server resets the whole session state and
                ' acknowledges the reset with an ENVCHANGE token.
                If (bytStatus And &H18) <> 0 Then
                    ' 連線池重用 (reset connection)
                    NoCount = False : LastId = 0
                    If TxId <> 0 AndAlso (bytStatus And &H8) <> 0 Then SyncLock Db.Gate : Db.Rollback(Me, 0) : End SyncLock
                End If
                Dim w As New TokenWriter
                Try
                    Select Case bytType
                        Case &H12 : Prelogin(w)
                        Case &H10 : Login(msg, w)
                        Case &H1 : Batch(msg, w)
                        Case &H3 : Rpc(msg, w)
                        Case &HE : TxMgr(msg, w)
                        Case &H6 : w.Done(&HFD, &H20, 0, 0)
                        Case Else : w.Done(&HFD, 0, 0, 0)
                    End Select
                Catch ex As Exception
                    w = New TokenWriter
                    w.Err(50000, ex.Message)
                    w.Done(&HFD, 2, 0, 0)
                End Try
                Send(w.ToArray())
                If bytType = &H10 Then PacketSize = Math.Max(512, Math.Min(PacketSize, 32767))
            End While
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session: " & ex.ToString())
        Finally
            If TxId <> 0 Then SyncLock Db.Gate : Db.Rollback(Me, 0) : End SyncLock
            Cli.Close()
        End Try
    End Sub

    '------------------------------------------------------------ 封包
    Private Sub ReadExact(parBuf As Byte(), parOff As Integer, parLen As Integer)
        While parLen > 0
            Dim n = St.Read(parBuf, parOff, parLen)
            If n <= 0 Then Throw New EndOfStreamException()
            parOff += n : parLen -= n
        End While
    End Sub

    Private Function ReadMessage(ByRef parType As Byte, ByRef parStatus As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte, first = True
        Do
            Try
                ReadExact(h, 0, 8)
            Catch ex As EndOfStreamException
                Return Nothing
            End Try
            If first Then parType = h(0) : parStatus = h(1) : first = False
            Dim intLen = h(2) * 256 + h(3) - 8
            Dim buf(Math.Max(intLen, 0) - 1) As Byte
            ReadExact(buf, 0, intLen)
            ms.Write(buf, 0, intLen)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(parData As Byte())
        Dim intMax = PacketSize - 8, intOff = 0, bytId As Byte = 1
        Do
            Dim n = Math.Min(intMax, parData.Length - intOff)
            Dim last = intOff + n >= parData.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            ' Every packet of every session carries the same fixed SPID bytes. A real SQL Server
            ' writes the session's own SPID here.
            pkt(4) = 0 : pkt(5) = &H33 : pkt(6) = bytId : pkt(7) = 0
            Buffer.BlockCopy(parData, intOff, pkt, 8, n)
            St.Write(pkt, 0, pkt.Length)
            intOff += n : bytId = CByte((bytId + 1) And &HFF)
            If last Then Exit Do
        Loop
        St.Flush()
    End Sub

    '------------------------------------------------------------ 登入
    Private Sub Prelogin(w As TokenWriter)
        ' VERSION, ENCRYPTION (2 = 不支援), INSTOPT, MARS, 結束
        Dim opts = {New Byte() {0, 15, 0, 7, &HD0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim intOff = opts.Length * 5 + 1
        For Each o In opts
            w.B(o(0)) : w.B(intOff >> 8) : w.B(intOff And &HFF) : w.B(0) : w.B(o.Length - 1)
            intOff += o.Length - 1
        Next
        w.B(&HFF)
        For Each o In opts
            w.Raw(o.Skip(1).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Any login is accepted, because the user name and password are never read or checked. Any
    ''' database name is also reported as the current one. A real SQL Server rejects bad credentials
    ''' or an unknown database with an error.
    ''' </summary>
    Private Sub Login(m As Byte(), w As TokenWriter)
        PacketSize = CInt(BitConverter.ToUInt32(m, 8))
        Dim strDb = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        w.EnvStr(1, If(strDb = "", "master", strDb), "master")
        w.Env(7, {5, &H9, &H4, &HD0, &H0, &H34, 0})
        w.LoginAck()
        w.EnvStr(4, Math.Max(512, Math.Min(PacketSize, 32767)).ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
    End Sub

    '------------------------------------------------------------ 請求
    Private Sub Batch(m As Byte(), w As TokenWriter)
        Dim h = BitConverter.ToInt32(m, 0)
        Dim strSql = Encoding.Unicode.GetString(m, h, m.Length - h)
        WriteResults(w, Db.Exec(Me, strSql, Nothing, Nothing), False)
    End Sub

    Private Sub Rpc(m As Byte(), w As TokenWriter)
        Dim p = BitConverter.ToInt32(m, 0)
        Dim intNameLen = CInt(BitConverter.ToUInt16(m, p)) : p += 2
        Dim intProc = 0, strProc = ""
        If intNameLen = &HFFFF Then
            intProc = BitConverter.ToUInt16(m, p) : p += 2
        Else
            strProc = Encoding.Unicode.GetString(m, p, intNameLen * 2) : p += intNameLen * 2
        End If
        p += 2
        Dim names As New List(Of String), vals As New List(Of Object), strPars As New HashSet(Of String)
        While p < m.Length AndAlso m(p) <> &HFF AndAlso m(p) <> &H80
            Dim nl = m(p) : p += 1
            Dim strName = Encoding.Unicode.GetString(m, p, nl * 2).ToLowerInvariant() : p += nl * 2
            p += 1
            Dim blnStr As Boolean, intTypePos = p
            vals.Add(ReadParam(m, p, blnStr))
            names.Add(strName)
            If blnStr Then strPars.Add(strName)
            If Array.IndexOf(New Byte() {&H26, &H68, &H6D, &H6E, &H6A, &H6C}, m(intTypePos)) >= 0 Then strPars.Add("#" & strName)
        End While
        ' Only sp_executesql is run, whether it is called by name or by procedure id 10. Every
        ' other procedure gets error 2812, which a real SQL Server raises only for a procedure
        ' that does not exist.
        If Not (intProc = 10 OrElse strProc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) Then
            w.Err(2812, "Could not find stored procedure '" & If(strProc = "", "#" & intProc, strProc) & "'. (not carried by the SQL Server stand-in)")
            w.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim pars As New Dictionary(Of String, Object)
        For k = 2 To vals.Count - 1
            pars(If(names(k).StartsWith("@"), names(k), "@" & names(k))) = vals(k)
        Next
        WriteResults(w, Db.Exec(Me, CStr(vals(0)), pars, strPars), True)
    End Sub

    Private Sub WriteResults(w As TokenWriter, parRes As List(Of Res), parRpc As Boolean)
        Dim intTok = If(parRpc, &HFF, &HFD), blnErr = False
        For k = 0 To parRes.Count - 1
            Dim r = parRes(k)
            If r.Env <> 0 Then w.EnvTx(r.Env, r.EnvNew, r.EnvOld)
            If r.Err IsNot Nothing Then
                w.Err(r.ErrNo, r.Err)
                blnErr = True
            End If
            If r.Cols IsNot Nothing Then
                w.ColMeta(r.Cols)
                For Each v In r.Rows
                    w.Row(r.Cols, v)
                Next
            End If
            Dim intStatus = If(k < parRes.Count - 1 OrElse parRpc, 1, 0)
            If r.Err IsNot Nothing Then intStatus = intStatus Or 2
            If r.Count >= 0 AndAlso (r.Cols IsNot Nothing OrElse Not NoCount) Then intStatus = intStatus Or &H10
            w.Done(intTok, intStatus, r.CurCmd, Math.Max(r.Count, 0))
        Next
        If parRpc Then
            ' The RETURNSTATUS is always 0 here. A real SQL Server returns the value of the
            ' procedure's RETURN.
            w.B(&H79) : w.Raw(BitConverter.GetBytes(0))
            w.Done(&HFE, If(blnErr, 2, 0), 0, 0)
        ElseIf parRes.Count = 0 Then
            w.Done(&HFD, 0, 0, 0)
        End If
    End Sub

    ''' <summary>交易管理請求 (packet type 14): 5 begin, 7 commit, 8 rollback, 9 save。</summary>
    Private Sub TxMgr(m As Byte(), w As TokenWriter)
        Dim p = BitConverter.ToInt32(m, 0)
        Dim intReq = BitConverter.ToUInt16(m, p) : p += 2
        ' For a begin request the isolation-level byte is skipped and never applied. A real SQL
        ' Server starts the transaction at the requested isolation level.
        If intReq = 5 Then p += 1
        Dim strName = ""
        If p < m.Length Then
            Dim nl = m(p) : p += 1
            strName = Encoding.Unicode.GetString(m, p, Math.Min(nl, m.Length - p)) : p += nl
        End If
        Dim blnBeginAgain = p < m.Length AndAlso (m(p) And 1) <> 0
        SyncLock Db.Gate
            Select Case intReq
                Case 5
                    Db.TxBegin(Me)
                    w.EnvTx(8, TxId, 0)
                Case 7, 8
                    If intReq = 8 AndAlso strName <> "" AndAlso Saves.ContainsKey(strName) Then
                        Db.Rollback(Me, Saves(strName))
                    Else
                        Dim lngOld = TxId
                        If intReq = 7 Then Db.TxCommit(Me) Else Db.Rollback(Me, 0)
                        w.EnvTx(If(intReq = 7, 9, 10), 0, lngOld)
                        If blnBeginAgain Then Db.TxBegin(Me) : w.EnvTx(8, TxId, 0)
                    End If
                Case 9
                    Saves(strName) = Db.Seq
            End Select
        End SyncLock
        w.Done(&HFD, 0, 0, 0)
    End Sub

    '------------------------------------------------------------ RPC 參數
    Private Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)

    ''' <summary>讀一個參數的 TYPE_INFO 與值, 轉成 SQLite 的值 (整數 Long, 小數 Double, 日期 存放格式的字串)。</summary>
    Private Function ReadParam(m As Byte(), ByRef p As Integer, ByRef parStr As Boolean) As Object
        Dim t = m(p) : p += 1
        parStr = False
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F
                p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return Nothing
                Dim a = m.Skip(p).Take(n).ToArray() : p += n
                Select Case t
                    Case &H26
                        Select Case n
                            Case 1 : Return CLng(a(0))
                            Case 2 : Return CLng(BitConverter.ToInt16(a, 0))
                            Case 4 : Return CLng(BitConverter.ToInt32(a, 0))
                        End Select
                        Return BitConverter.ToInt64(a, 0)
                    Case &H68 : Return If(a(0) <> 0, 1L, 0L)
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(a, 0)), BitConverter.ToDouble(a, 0))
                    Case &H6E
                        If n = 4 Then Return BitConverter.ToInt32(a, 0) / 10000.0
                        Return ((CLng(BitConverter.ToInt32(a, 0)) << 32) Or BitConverter.ToUInt32(a, 4)) / 10000.0
                    Case Else
                        If n = 4 Then Return Base1900.AddDays(BitConverter.ToUInt16(a, 0)).AddMinutes(BitConverter.ToUInt16(a, 2)).ToString(Db.DateFmt)
                        Return Base1900.AddDays(BitConverter.ToInt32(a, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(a, 4) / 0.3)).ToString(Db.DateFmt)
                End Select
            Case &H6A, &H6C
                p += 1
                Dim bytScale = m(p + 1) : p += 2
                Dim n = m(p) : p += 1
                If n = 0 Then Return Nothing
                Dim a(15) As Byte
                Array.Copy(m, p + 1, a, 0, n - 1)
                Dim d As New Decimal(BitConverter.ToInt32(a, 0), BitConverter.ToInt32(a, 4), BitConverter.ToInt32(a, 8), m(p) = 0, bytScale)
                p += n
                Return CDbl(d)
            Case &H28, &H29, &H2A, &H2B
                Dim bytScale As Byte = 0
                If t <> &H28 Then bytScale = m(p) : p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return Nothing
                Dim intTime = If(t = &H28, 0, If(t = &H29, n, n - 3 - If(t = &H2B, 2, 0)))
                Dim lngTime As Long = 0
                For k = intTime - 1 To 0 Step -1
                    lngTime = lngTime * 256 + m(p + k)
                Next
                Dim ts = TimeSpan.FromTicks(CLng(lngTime * Math.Pow(10, 7 - bytScale)))
                If t = &H29 Then p += n : Return (New DateTime(1, 1, 1) + ts).ToString("HH:mm:ss.fff")
                Dim q = p + intTime
                Dim intDays = m(q) + m(q + 1) * 256 + m(q + 2) * 65536
                p += n
                Return New DateTime(1, 1, 1).AddDays(intDays).Add(ts).ToString(Db.DateFmt)
            Case &H24
                p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return Nothing
                Dim g As New Guid(m.Skip(p).Take(16).ToArray()) : p += n
                Return g.ToString().ToUpperInvariant()
            Case &HE7, &HA7, &HAF, &HEF, &HA5, &HAD
                Dim intMax = CInt(BitConverter.ToUInt16(m, p)) : p += 2
                Dim blnChar = t <> &HA5 AndAlso t <> &HAD
                If blnChar Then p += 5
                parStr = blnChar
                Dim a As Byte()
                If intMax = &HFFFF Then
                    If BitConverter.ToUInt64(m, p) = ULong.MaxValue Then p += 8 : Return Nothing
                    p += 8
                    Dim ms As New MemoryStream
                    Do
                        Dim c = BitConverter.ToInt32(m, p) : p += 4
                        If c = 0 Then Exit Do
                        ms.Write(m, p, c) : p += c
                    Loop
                    a = ms.ToArray()
                Else
                    Dim n = CInt(BitConverter.ToUInt16(m, p)) : p += 2
                    If n = &HFFFF Then Return Nothing
                    a = m.Skip(p).Take(n).ToArray() : p += n
                End If
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(a)
                If blnChar Then Return Encoding.Latin1.GetString(a)
                Return a
            Case &H63, &H23, &H22
                p += 4
                If t <> &H22 Then p += 5
                parStr = t <> &H22
                Dim n = BitConverter.ToInt32(m, p) : p += 4
                If n = -1 Then Return Nothing
                Dim a = m.Skip(p).Take(n).ToArray() : p += n
                If t = &H63 Then Return Encoding.Unicode.GetString(a)
                If t = &H23 Then Return Encoding.Latin1.GetString(a)
                Return a
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " is not carried by the SQL Server stand-in")
    End Function
End Class
