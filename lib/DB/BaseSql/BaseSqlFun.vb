Imports System.Data.SqlClient
Imports ToolsFun.DbClass
Imports DB.DbHelp

Namespace DB.BaseSql.DAT

    ''' <summary>
    ''' Each method in this file builds one parameterized SQL statement on actMain, actMain1,
    ''' actMain2 or actPay. The record number arrives as Object and is always reduced with
    ''' CInt(Val(x &amp; "")), so Nothing or "" becomes 0 and "12abc" becomes 12.
    ''' </summary>
    Public Class BaseActDT
        ''' <summary>同一案的所有動支字號（本號、以它為原始/來源字號的各筆），以「、」連接。</summary>
        Public Shared Function GetAllAcmWordNum(ByVal parAcmWordNum As String) As String
            ' Blank or Nothing input returns "" at once, without querying.
            If parAcmWordNum & "" = "" Then Return ""
            ' The query collects the given number itself, every row whose top or source number
            ' equals it, and that row's own top number, falling back to the number itself when the
            ' top is null or ''. For example, if w = "B" and B's top is "A", the result holds A, B
            ' and any rows pointing at B. Distinct stops duplicates, and the list is sorted by
            ' number.
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable( _
                "Select Distinct acmWordNum From actMain Where acmWordNum=@w Or acmTopWordNum=@w Or acmSourWordNum=@w" & _
                " Or acmWordNum=(Select Max(IsNull(NullIf(X.acmTopWordNum,''), X.acmWordNum)) From actMain X Where X.acmWordNum=@w) Order By acmWordNum", _
                Prms("@w", parAcmWordNum))
            ' When no rows match, the join of an empty array returns "".
            Return String.Join("、", objDT.Rows.Cast(Of DataRow).Select(Function(r) r("acmWordNum") & "").ToArray())
        End Function
    End Class

    ''' <summary>自動編陪同核定：一筆動支（parAcmNo1 = 0）或一筆再簽在 actMain2 的資料。</summary>
    Public Class BaseBidMDL
        ''' <summary>
        ''' The optional command, transaction and connection pass through ConnOf and TransOf, so the
        ''' delete can run inside the same transaction as the insert that follows it.
        ''' </summary>
        Public Shared Sub DeleteAutoBidData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Integer, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ToolsFun.MsDbFun.GetDbExec("Delete From actMain2 Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>依動支（或再簽）的金額產生 actMain2 的一筆（已有則先刪）。</summary>
        Public Shared Sub SaveAutoBidData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Integer, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' Deleting first makes a repeated call replace the row instead of adding a second one
            ' for the same year, number and acmNo1.
            DeleteAutoBidData(parAcmYear, parAcmNo, parAcmNo1, parSqlCm, parTrans, parSqlCn)
            ' When parAcmNo1 > 0 the amount comes from the re-sign row in actMain1; otherwise it
            ' comes from actMain, and acmNo1 is stored as the passed value, normally 0. If the
            ' source row is missing, nothing is inserted, but the earlier delete has still
            ' happened.
            ToolsFun.MsDbFun.GetDbExec("Insert Into actMain2 (acmYear, acmNo, acmNo1, acmMoney, acmCreateDate) Select acmYear, acmNo, @acmNo1, acmMoney, @now From " & _
                If(parAcmNo1 > 0, "actMain1 Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", "actMain Where acmYear=@acmYear And acmNo=@acmNo"), _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1, "@now", Date.Now), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub
    End Class

    Public Class BaseFun
        ''' <summary>階段檢查：資料已經主計審核（parStage 2）時傳回訊息，否則 "OK"。parAcmNo1 &gt; 0 檢查該筆再簽。</summary>
        Public Shared Function ChkStageData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, Optional ByVal parStage As Integer = 2, Optional ByVal parAcmNo1 As Integer = 0) As String
            ' A null acmPassFlag reads as '0', and the query matches the table chosen by
            ' parAcmNo1.
            Dim objFlag As Object = ToolsFun.MsDbFun.GetDbVal( _
                If(parAcmNo1 > 0, "Select IsNull(acmPassFlag,'0') From actMain1 Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", _
                                  "Select IsNull(acmPassFlag,'0') From actMain Where acmYear=@acmYear And acmNo=@acmNo"), _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1))
            ' A parStage below 2 always returns "OK". A missing row, or any flag other than "1",
            ' also returns "OK".
            If parStage >= 2 AndAlso objFlag & "" = "1" Then Return "本筆資料已經主計審核，無法修改或刪除。"
            Return "OK"
        End Function

        ''' <summary>基本資料的停用基準日：民國 parYear 年 parMonth 月 1 日（西元 yyyy/MM/dd；月份 0 視為 1 月）。</summary>
        Public Shared Function GetBasicDataStopDate(ByVal parYear As Integer, ByVal parMonth As Integer) As String
            ' The ROC year plus 1911 gives the Western year, and the month is clamped to 1–12. For
            ' example, (113, 0) gives "2024/01/01" and (113, 13) gives "2024/12/01". The invariant
            ' culture keeps "/" as the separator, whatever the current culture's date separator
            ' is.
            Return New Date(parYear + 1911, Math.Min(12, Math.Max(1, parMonth)), 1).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>自動暫付款：actPay 中 acpAutoFlag = 1 的一筆（動支 parAcmNo1 = 0 或一筆再簽）。</summary>
    Public Class BasePayMDL
        Public Shared Sub DeleteAutoTempPay(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Integer, ByVal parPayNo As Integer, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' IsNull(acmNo1,0) lets rows with a null acmNo1 match 0, the main record. Only rows
            ' with acpAutoFlag '1' are removed. When parPayNo is 0 or negative, the number filter
            ' is dropped and every auto payment of that record goes.
            ToolsFun.MsDbFun.GetDbExec("Delete From actPay Where acmYear=@acmYear And acmNo=@acmNo And IsNull(acmNo1,0)=@acmNo1 And acpAutoFlag='1'" & _
                If(parPayNo > 0, " And acpPayNo=@payNo", ""), _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1, "@payNo", parPayNo), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>以動支（或再簽）金額新增號次 parPayNo 的自動暫付（已有則先刪）；parBidFlag 1 = 有自動陪同核定。</summary>
        Public Shared Sub SaveAutoTempPay(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Integer, ByVal parBidNum As Integer, _
            ByVal parBidFlag As Object, ByVal parPayNo As Integer, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' This delete uses the raw parPayNo, so a parPayNo of 0 or less clears all auto
            ' payments before a single one is inserted as number 1.
            DeleteAutoTempPay(parAcmYear, parAcmNo, parAcmNo1, parPayNo, parSqlCm, parTrans, parSqlCn)
            ' acpYear is filled with the record's year. The amount is copied from actMain1 or
            ' actMain, chosen the same way as in SaveAutoBidData.
            ToolsFun.MsDbFun.GetDbExec("Insert Into actPay (acmYear, acmNo, acpPayNo, acmNo1, acpYear, acpAutoFlag, acpBidFlag, acpMoney, acpCreateDate)" & _
                " Select acmYear, acmNo, @payNo, @acmNo1, @acmYear, '1', @bidFlag, acmMoney, @now From " & _
                If(parAcmNo1 > 0, "actMain1 Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", "actMain Where acmYear=@acmYear And acmNo=@acmNo"), _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1, "@payNo", If(parPayNo > 0, parPayNo, 1), _
                     "@bidFlag", If(Val(parBidFlag & "") > 0, "1", "0"), "@now", Date.Now), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ' 付款的審核欄位（acpPass / acpUnitPass）：旗標、日期、人員，金額 &gt;= 0 才寫
        Private Shared Sub UpdatePay(ByVal parPrefix As String, ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parPayNo As Integer, _
            ByVal parFlag As Object, ByVal parDate As Object, ByVal parUser As Object, ByVal parMoney As Object, ByVal parMemo As Object, _
            ByVal parConn As SqlConnection, ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction)
            ' Only the exact text "1" counts as on.
            Dim blnOn As Boolean = (parFlag & "" = "1")
            ' Column names are built from the prefix, for example "acpPass" gives acpPassFlag,
            ' acpPassDate and acpPassUser.
            Dim strCols As New List(Of String)({parPrefix & "Flag", parPrefix & "Date", parPrefix & "User"})
            ' Turning the flag off writes "0" and nulls the date and user. Turning it on writes
            ' the converted date and user.
            Dim objVals As New List(Of Object)({If(blnOn, "1", "0"), If(blnOn, DbDate(parDate), DBNull.Value), If(blnOn, DbStr(parUser), DBNull.Value)})
            ' Money is written only when it is supplied and not negative. A caller can pass -1 to
            ' leave the stored amount as it is.
            If parMoney IsNot Nothing AndAlso Val(parMoney & "") >= 0 Then strCols.Add(parPrefix & "Money") : objVals.Add(DbNum(parMoney))
            ' Memo is written whenever it is not Nothing, so an empty string still overwrites the
            ' stored memo.
            If parMemo IsNot Nothing Then strCols.Add(parPrefix & "Memo") : objVals.Add(DbStr(parMemo))
            ' The row is found by year, number and payment number only; the payment year is not
            ' part of the filter.
            UpdateRow(parTable, strCols.ToArray(), objVals.ToArray(), "acmYear=@acmYear And acmNo=@acmNo And acpPayNo=@payNo", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@payNo", parPayNo), ConnOf(parConn, parCmd), TransOf(parTrans, parCmd))
        End Sub

        ''' <summary>付款的主計審核（acpPassFlag/Date/User）。</summary>
        Public Shared Sub UpdateAccPassFlag(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parPayYear As Integer, _
            ByVal parPayNo As Integer, ByVal parFlag As Object, Optional ByVal parPassDate As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal par9 As Object = Nothing, Optional ByVal parMemo As Object = Nothing, Optional ByVal parPassUser As Object = Nothing, _
            Optional ByVal parTempNumA As Object = Nothing, Optional ByVal parTempNumB As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal par17 As Object = Nothing)
            ' This writes the acpPass columns and forwards money and memo.
            UpdatePay("acpPass", parTable, parAcmYear, parAcmNo, parPayNo, parFlag, parPassDate, parPassUser, parMoney, parMemo, parSqlCn, parSqlCm, parTrans)
        End Sub

        ''' <summary>付款的單位確認（acpUnitPassFlag/Date/User）。</summary>
        Public Shared Sub UpdateAcpUnitPassFlag(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parFlag As Object, _
            Optional ByVal parPassDate As Object = Nothing, Optional ByVal parPassUser As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parTempNumA As Object = Nothing, Optional ByVal parTempNumB As Object = Nothing, Optional ByVal parPayYear As Integer = 0, _
            Optional ByVal parPayNo As Integer = 1, Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Object = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            ' Memo is passed as Nothing here, so acpUnitPassMemo is never changed. The payment
            ' number defaults to 1.
            UpdatePay("acpUnitPass", parTable, parAcmYear, parAcmNo, parPayNo, parFlag, parPassDate, parPassUser, parMoney, Nothing, parSqlCn, parSqlCm, parTrans)
        End Sub
    End Class

    Public Class BasePayVal
        ''' <summary>一筆動支（或再簽 parAcmNo1）的自動暫付號次；沒有時 0。</summary>
        Public Shared Function GetAutoTmpPayNoVal(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parPayYear As Integer, ByVal parAcmNo1 As Integer, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As Integer
            ' Only auto payments of the given acmNo1 are counted, and a null acmNo1 matches 0.
            Dim objVal As Object = ToolsFun.MsDbFun.GetDbVal("Select Max(acpPayNo) From actPay Where acmYear=@acmYear And acmNo=@acmNo And IsNull(acmNo1,0)=@acmNo1 And acpAutoFlag='1'", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            ' With no matching row, Max returns null, which reads as "" and gives 0.
            Return CInt(Val(objVal & ""))
        End Function

        ''' <summary>一筆動支的下一個付款號次。</summary>
        Public Shared Function GetNewPayNoVal(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parPayYear As Integer, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As Integer
            ' The highest number is taken across all payments of the record, auto or not and for
            ' any acmNo1. So for a record with payments 1 and 3, the result is 4, and a record
            ' with no payments gets 1.
            Dim objVal As Object = ToolsFun.MsDbFun.GetDbVal("Select Max(acpPayNo) From actPay Where acmYear=@acmYear And acmNo=@acmNo", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & ""))), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            Return CInt(Val(objVal & "")) + 1
        End Function
    End Class

    Public Class BasicActFun
        ''' <summary>同一動支（字號 parAcmWordNum）在承辦單位 parWorkUnitNo 的再簽金額合計不可超過原動支金額，超過時丟出例外（呼叫端復原交易並顯示訊息）。</summary>
        Public Shared Sub ChkWorkDepMoney(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parWorkUnitNo As String, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            ' The subquery sums the re-sign amounts for the one work unit only. A null sum, when
            ' there are no re-signs, reads as 0 and never throws.
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable( _
                "Select M.acmMoney, (Select Sum(M1.acmMoney) From actMain1 M1 Where M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmWorkUnitNo=@unit) As SubMoney" & _
                " From actMain M Where M.acmYear=@acmYear And M.acmWordNum=@w", _
                Prms("@acmYear", parAcmYear, "@w", Split(parAcmWordNum & "", "-")(0), "@unit", parWorkUnitNo & ""), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            For Each objRow As DataRow In objDT.Rows
                ' For example, an original of 100,000 with re-signs of 60,000 and 50,000 gives
                ' 110,000, which is greater, so the exception is thrown with both figures
                ' formatted as "#,0".
                If Val(objRow("SubMoney") & "") > Val(objRow("acmMoney") & "") Then
                    Throw New Exception("再簽金額合計（" & Format(Val(objRow("SubMoney") & ""), "#,0") & "）超過原動支金額（" & Format(Val(objRow("acmMoney") & ""), "#,0") & "）。")
                End If
            Next
        End Sub

        ''' <summary>新動支字號：民國年度 3 碼 + 5 碼流水號（如 11300001），取該年度最大者加 1。</summary>
        Public Shared Function GetNewAcmWordNum(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parAcmYear As Integer = 0, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing) As String
            ' A year below 100 is zero-padded, for example 99 becomes "099".
            Dim strPrefix As String = Format(parAcmYear, "000")
            ' The LIKE pattern has five single-character wildcards, so only eight-character
            ' numbers with this prefix are considered.
            Dim objVal As Object = ToolsFun.MsDbFun.GetDbVal("Select Max(acmWordNum) From actMain Where acmYear=@acmYear And acmWordNum Like @like", _
                Prms("@acmYear", parAcmYear, "@like", strPrefix & "_____"))
            ' The digits from position 4 onward are the sequence. For example, a maximum of
            ' "11300042" gives 42, and the method returns "11300043". When the query returns
            ' Nothing, the count starts at 0 and the result is "11300001".
            Dim intSeq As Integer = If(objVal Is Nothing, 0, CInt(Val(Mid(CStr(objVal), 4))))
            Return strPrefix & Format(intSeq + 1, "00000")
        End Function
    End Class

End Namespace
