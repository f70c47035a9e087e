Imports System.Data.SqlClient
Imports ToolsFun.DbClass

Namespace DB
    ''' <summary>資料層共用：參數、日期轉換、依欄位清單新增/修改一筆資料（全部走 MsDbFun，呼叫端給的連線/交易優先）。</summary>
    Friend Module DbHelp

        ''' <summary>Nothing 或空字串 → DBNull。</summary>
        Friend Function DbStr(ByVal parVal As Object) As Object
            ' DBNull is caught before CStr, because CStr cannot convert it.
            If parVal Is Nothing OrElse parVal Is DBNull.Value Then Return DBNull.Value
            Dim strVal As String = CStr(parVal)
            ' Only the exact empty string maps to DBNull. A string of spaces is kept as it is,
            ' unlike in DbNum, which trims first.
            If strVal = "" Then Return DBNull.Value
            Return strVal
        End Function

        ''' <summary>數值；Nothing 或空字串 → DBNull，其餘去掉千分位後 Val。</summary>
        Friend Function DbNum(ByVal parVal As Object) As Object
            If parVal Is Nothing OrElse parVal Is DBNull.Value Then Return DBNull.Value
            If TypeOf parVal Is String Then
                If Trim(parVal) = "" Then Return DBNull.Value
                ' Val reads leading numeric characters and stops at the first one it cannot use.
                ' After the commas are removed, "1,234.5" gives 1234.5, "12abc" gives 12, and
                ' "abc" gives 0 rather than DBNull.
                Return CDec(Val(Replace(parVal, ",", "")))
            End If
            ' Other types go through CDec, and a value CDec cannot convert raises an exception
            ' here.
            Return CDec(parVal)
        End Function

        ''' <summary>日期：Date、西元 "yyyy/MM/dd" 或民國 "yyy/MM/dd" 字串；無法轉換 → DBNull。</summary>
        Friend Function DbDate(ByVal parVal As Object) As Object
            Dim dtVal As Date
            ' A parse failure does not throw. Callers compare the result with DBNull.Value to
            ' decide whether to add a date condition.
            If ToDate(parVal, dtVal) Then Return dtVal
            Return DBNull.Value
        End Function

        ''' <summary>
        ''' Returns True only after setting parDate, so callers should read parDate only in that
        ''' case.
        ''' </summary>
        Friend Function ToDate(ByVal parVal As Object, ByRef parDate As Date) As Boolean
            If parVal Is Nothing OrElse parVal Is DBNull.Value Then Return False
            If TypeOf parVal Is Date Then parDate = CDate(parVal) : Return True
            Dim strVal As String = Trim(CStr(parVal))
            If strVal = "" Then Return False
            ' 民國或西元的年/月/日（頁面輸入的格式）；否則是印成文字的 Date（如 invariant culture 的 "12/15/2026"）
            Dim strDate As String = ToolsFun.WebDateFun.StrToDate(strVal)
            If strDate IsNot Nothing Then
                ' Parsing the exact format with the invariant culture makes the slashes literal,
                ' whatever the server's date settings are.
                parDate = Date.ParseExact(strDate, "yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                Return True
            End If
            ' The invariant culture, which puts the month before the day, is tried first; the
            ' server's current culture is tried only if that fails.
            Return Date.TryParse(strVal, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parDate) _
                OrElse Date.TryParse(strVal, parDate)
        End Function

        Friend Function Prm(ByVal parName As String, ByVal parVal As Object) As SqlParameter
            ' A SqlParameter whose Value is Nothing is not sent with the command, so Nothing is
            ' replaced by DBNull, which sends SQL NULL.
            Return New SqlParameter(parName, If(parVal Is Nothing, DBNull.Value, parVal))
        End Function

        Friend Function Prms(ByVal ParamArray parPairs() As Object) As ParameterCollection
            Dim objPC As New ParameterCollection
            ' Arguments are read as name, value pairs. A trailing name without a value is dropped,
            ' and no arguments give an empty collection. Example: Prms("@a", 1, "@b", "x") yields
            ' @a=1 and @b="x".
            For intI As Integer = 0 To parPairs.Length - 2 Step 2
                objPC.Add(Prm(parPairs(intI), parPairs(intI + 1)))
            Next
            Return objPC
        End Function

        ''' <summary>呼叫端的交易，或其 SqlCommand 上的交易。</summary>
        Friend Function TransOf(ByVal parTrans As SqlTransaction, ByVal parCmd As SqlCommand) As SqlTransaction
            ' A transaction passed in directly wins over the one on parCmd; ConnOf below follows
            ' the same order for connections.
            If parTrans IsNot Nothing Then Return parTrans
            If parCmd IsNot Nothing Then Return parCmd.Transaction
            Return Nothing
        End Function

        Friend Function ConnOf(ByVal parConn As SqlConnection, ByVal parCmd As SqlCommand) As SqlConnection
            If parConn IsNot Nothing Then Return parConn
            If parCmd IsNot Nothing Then Return parCmd.Connection
            Return Nothing
        End Function

        ''' <summary>INSERT INTO parTable (欄位...) VALUES (@p0...)。</summary>
        Friend Function InsertRow(ByVal parTable As String, ByVal parCols() As String, ByVal parVals() As Object, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As Integer
            Dim objPC As New ParameterCollection
            Dim strNames As New List(Of String)
            For intI As Integer = 0 To parCols.Length - 1
                strNames.Add("@p" & intI)
                ' Columns and values are matched by index: for columns {"a","b"} the SQL is INSERT
                ' INTO T (a, b) VALUES (@p0, @p1). parVals needs at least as many items as
                ' parCols. Table and column names go into the SQL text itself; only the values are
                ' parameters.
                objPC.Add(Prm("@p" & intI, parVals(intI)))
            Next
            Return ToolsFun.MsDbFun.GetDbExec("INSERT INTO " & parTable & " (" & String.Join(", ", parCols) & ") VALUES (" & String.Join(", ", strNames) & ")", objPC, parConn, parTrans)
        End Function

        ''' <summary>UPDATE parTable SET 欄位=@p0... WHERE parWhere（parWhere 的參數在 parWherePC）。</summary>
        Friend Function UpdateRow(ByVal parTable As String, ByVal parCols() As String, ByVal parVals() As Object, ByVal parWhere As String, ByVal parWherePC As ParameterCollection, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As Integer
            Dim objPC As New ParameterCollection
            Dim strSets As New List(Of String)
            For intI As Integer = 0 To parCols.Length - 1
                strSets.Add(parCols(intI) & "=@p" & intI)
                objPC.Add(Prm("@p" & intI, parVals(intI)))
            Next
            ' The WHERE parameters are appended after the SET ones, so parWhere must not reuse the
            ' names @p0, @p1 and so on generated above. Nothing means parWhere has no parameters.
            If parWherePC IsNot Nothing Then objPC.AddRange(parWherePC)
            Return ToolsFun.MsDbFun.GetDbExec("UPDATE " & parTable & " SET " & String.Join(", ", strSets) & " WHERE " & parWhere, objPC, parConn, parTrans)
        End Function

    End Module
End Namespace
