Imports System.Data.SqlClient
Imports System.Globalization
Imports ToolsFun.DbClass
Imports DB.DbHelp

Namespace DB.Base.BIZ
    ''' <summary>動支共用的日期換算、鎖帳檢查，與再簽主檔 actMain1 的新增/修改/刪除。
    ''' 日期：頁面的 TextBox 用民國 "yyy/MM/dd"，資料庫與 WebDateFun.StrToDate 用西元。</summary>
    Public Module BaseBiz

        ''' <summary>DataGrid1（動支清單，資料來自 BaseAct.GetAllActMainDT）的格位。頁面的 DataGrid1 欄位須照這些位置排：
        ''' 第 10 格 acmProdAPNum、第 11 格 acmProdBQNum、第 12 格 acmProdTmpNum、第 15 格 acmUnitPassFlag（與兄弟頁面寫死的 10/11/12/15 相同）。</summary>
        Public Class CellDefine
            ''' <summary>
            ''' These are zero-based positions in DataGrid1's Cells collection, not column names. If
            ''' a column is inserted or moved in the grid markup, the matching constant here has to
            ''' move with it, or code reading these cells gets a neighbouring column's text.
            ''' </summary>
            Public Const AcmProdAPNum As Integer = 10
            Public Const AcmProdBQNum As Integer = 11
            Public Const AcmProdTmpNum As Integer = 12
            Public Const UnitPassFlag As Integer = 15
        End Class

        ''' <summary>西元日期（Date 或字串）→ 民國 "yyy/MM/dd"；空白或無法轉換傳回 ""（已是民國格式者照轉）。</summary>
        Public Function WDateToCDate(ByVal parDate As Object) As String
            Dim dtVal As Date
            ' Every date argument in this module is read through ToDate, which fills dtVal and
            ' returns whether the value could be read. A False result here yields "" rather than
            ' an exception.
            If Not ToDate(parDate, dtVal) Then Return ""
            ' The ROC year is the Western year minus 1911, padded to three digits: 2024-03-05
            ' gives "113/03/05" and 2000-01-02 gives "089/01/02". InvariantCulture makes the "/"
            ' in "MM/dd" print as a slash whatever the server's culture uses as its date
            ' separator.
            Return Format(dtVal.Year - 1911, "000") & "/" & dtVal.ToString("MM/dd", CultureInfo.InvariantCulture)
        End Function

        ' 日期落在年度 parYear（民國）之外時，取年度的第一天或最後一天
        Private Function DateInYear(ByVal parDate As Object, ByVal parYear As Integer, ByVal parMonth As Integer) As Date
            Dim dtVal As Date
            ' An unreadable or empty date falls back to day 1 of parMonth, clamped into 1..12. For
            ' parYear 113, month 0 gives 2024-01-01 and month 15 gives 2024-12-01.
            If Not ToDate(parDate, dtVal) Then Return New Date(parYear + 1911, Math.Min(12, Math.Max(1, parMonth)), 1)
            ' Only the year is compared, so any day inside Western year parYear + 1911 is returned
            ' as is. For parYear 113, 2023-11-20 becomes 2024-01-01 and 2025-02-10 becomes
            ' 2024-12-31.
            If dtVal.Year < parYear + 1911 Then Return New Date(parYear + 1911, 1, 1)
            If dtVal.Year > parYear + 1911 Then Return New Date(parYear + 1911, 12, 31)
            Return dtVal
        End Function

        ''' <summary>帳務日期：把西元日期 parDate 換到預設年度 parDefYear（民國）之內，傳回月份與日（parYear 可省略：民國年度）。
        ''' 早於年度者為 1/1，晚於者為 12/31；沒有日期時為預設月份的 1 日。</summary>
        Public Sub GetAccountDate(ByVal parDate As Object, ByVal parDefYear As Integer, ByVal parDefMonth As Integer, ByRef parMonth As Integer, ByRef parDay As Integer, _
            Optional ByRef parYear As Object = Nothing)
            ' Example: parDate 2025-02-10 with parDefYear 113 gives month 12, day 31. A blank
            ' parDate with parDefMonth 7 gives month 7, day 1.
            Dim dtVal As Date = DateInYear(parDate, parDefYear, parDefMonth)
            parMonth = dtVal.Month
            parDay = dtVal.Day
            ' The year handed back is always parDefYear, even when parDate lay in another year,
            ' because the date has just been clamped into that year.
            parYear = parDefYear
        End Sub

        ''' <summary>再簽的日期：民國日期 parDate 在年度 parYear 內的月份與日，及該月的基本資料停用基準日。</summary>
        Public Sub GetAcmWorkDate(ByVal parYear As Integer, ByVal parDate As String, ByRef parMonth As Integer, ByRef parDay As Integer, ByRef parStopDate As String)
            ' There is no month to fall back on here, so an unreadable parDate gives 1 January of
            ' the year. Dates outside the year are clamped as in GetAccountDate.
            Dim dtVal As Date = DateInYear(parDate, parYear, 1)
            parMonth = dtVal.Month
            parDay = dtVal.Day
            ' The stop date is looked up for the clamped month. A date outside the year therefore
            ' takes January's or December's stop date, not that of its own month.
            parStopDate = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(parYear, parMonth)
        End Sub

        ''' <summary>鎖帳檢查：使用者層級空白或大於 2 時，日期（民國或西元）在鎖帳日期當天或之前者傳回訊息並停用所給的按鈕；否則傳回 ""。</summary>
        Public Function CheckLockDate(ByVal parUserLevel As String, ByVal parDate As String, ByVal parLockDate As String, ByVal ParamArray parButtons() As WebControl) As String
            Dim dtVal, dtLock As Date
            ' Only a non-blank level whose Val is 2 or less skips the check. Val reads non-numeric
            ' text as 0, so such a level also skips it. A blank level or "3" goes on to the date
            ' test.
            If Trim(parUserLevel & "") <> "" AndAlso Val(parUserLevel) <= 2 Then Return ""
            ' When either date cannot be read, nothing is locked: the result is "" and the buttons
            ' stay as they are.
            If Not ToDate(parDate, dtVal) OrElse Not ToDate(parLockDate, dtLock) Then Return ""
            ' .Date drops the time of day, so a date on the lock day itself is locked. With lock
            ' date 2024-06-30, a date of 2024-06-30 15:00 is locked and 2024-07-01 returns "".
            If dtVal.Date > dtLock.Date Then Return ""
            ' Buttons are disabled only on the locked path; the earlier returns leave them
            ' untouched. Nothing entries in the ParamArray are skipped, so callers may pass
            ' controls that do not exist on the page.
            For Each objBtn As WebControl In parButtons
                If objBtn IsNot Nothing Then objBtn.Enabled = False
            Next
            ' The lock date is shown in ROC form through WDateToCDate, e.g. 2024-06-30 shows as
            ' 113/06/30.
            Return "鎖帳日期為：" & WDateToCDate(dtLock) & "，本筆資料日期在鎖帳日期內，無法修改或刪除。"
        End Function

        ''' <summary>新增再簽主檔（參數位置依 UCActMain1 的呼叫；parXX 為固定傳 0/Nothing 的位置）。</summary>
        Public Sub InsertActMain1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Object, _
            Optional ByVal parAcmMonth As Object = Nothing, Optional ByVal parAcmDay As Object = Nothing, _
            Optional ByVal parAcmMarkDate As Object = Nothing, Optional ByVal parAcmKidNum As Object = Nothing, _
            Optional ByVal parAcmBgtUnitNo As Object = Nothing, Optional ByVal par09 As Object = Nothing, _
            Optional ByVal parStopDate As Object = Nothing, Optional ByVal parAcmTeaCode As Object = Nothing, _
            Optional ByVal parAcmLoginDepNo As Object = Nothing, Optional ByVal par13 As Object = Nothing, _
            Optional ByVal parLoginUserNo As Object = Nothing, Optional ByVal parAcmWorkUnitNo As Object = Nothing, _
            Optional ByVal par16 As Object = Nothing, Optional ByVal parAcmWorkUserNo As Object = Nothing, Optional ByVal par18 As Object = Nothing, _
            Optional ByVal par19 As Object = Nothing, Optional ByVal par20 As Object = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal par22 As Object = Nothing, Optional ByVal par23 As Object = Nothing, Optional ByVal parAcmMoney As Object = Nothing, _
            Optional ByVal parAcmMemo As Object = Nothing, Optional ByVal par26 As Object = Nothing, Optional ByVal par27 As Object = Nothing, _
            Optional ByVal parAcmDocFlag As Object = Nothing, Optional ByVal parAcmAllowanceFlag As Object = Nothing, _
            Optional ByVal parAcmSeparateFlag As Object = Nothing, Optional ByVal parAcmPayName As Object = Nothing, _
            Optional ByVal par32 As Object = Nothing, Optional ByVal par33 As Object = Nothing, Optional ByVal parSaveDate As Object = Nothing, _
            Optional ByVal parSaveUser As Object = Nothing, Optional ByVal par36 As Object = Nothing, Optional ByVal par37 As Object = Nothing, _
            Optional ByVal parAcmReturnFlag As Object = Nothing, Optional ByVal par39 As Object = Nothing, Optional ByVal par40 As Object = Nothing, _
            Optional ByVal parUpdateUser As Object = Nothing, Optional ByVal par42 As Object = Nothing, Optional ByVal par43 As Object = Nothing, _
            Optional ByVal par44 As Object = Nothing, Optional ByVal parAcmSubCat As Object = Nothing, _
            Optional ByVal parAcmPassMoney As Object = Nothing, Optional ByVal parAcmPassMemo As Object = Nothing, _
            Optional ByVal parAcmEmpNo As Object = Nothing, Optional ByVal parAcmSubMemo As Object = Nothing, _
            Optional ByVal parAcmRequireDepCode As Object = Nothing, Optional ByVal parAcmRequireUserName As Object = Nothing, _
            Optional ByVal parAcpPayHour As Object = Nothing, Optional ByVal parAcpReturnDate As Object = Nothing, _
            Optional ByVal parAcpPrePayDate As Object = Nothing, Optional ByVal parAcmEtcPayment As Object = Nothing, _
            Optional ByVal parAcmAutoPrePayFlag As Object = Nothing, Optional ByVal parAcmAutoBidFlag As Object = Nothing, _
            Optional ByVal par58 As Object = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parAcmCateGrpFlag As Object = Nothing, Optional ByVal parAcmProdDepCode As Object = Nothing, _
            Optional ByVal parAcmVisaKindCode As Object = Nothing, Optional ByVal parAcmProdMethodCode As Object = Nothing, _
            Optional ByVal parAcmBaseItemsKindCode As Object = Nothing, Optional ByVal parAcmRequireDate As Object = Nothing, _
            Optional ByVal parAcmExt As Object = Nothing, Optional ByVal parAcmFimPK As Object = Nothing, _
            Optional ByVal parAcmFormName As Object = Nothing, Optional ByVal parAcmAddInMisFlag As Object = Nothing, _
            Optional ByVal parBPMAccount As Object = Nothing, Optional ByVal parBPMDisplayName As Object = Nothing)
            ' strCols and objVals are parallel: the nth column receives the nth value. A field
            ' added or removed must be changed at the same position in both arrays. On insert,
            ' parSaveDate and parSaveUser fill acmCreateDate and acmCreateUser, and parUpdateUser
            ' fills acmUpdateUser.
            Dim strCols() As String = {"acmMonth", "acmDay", "acmMarkDate", "acmKidNum", "acmBgtUnitNo", "acmTeaCode", "acmLoginDepNo", "acmWorkUnitNo", "acmWorkUserNo", "acmMoney", "acmMemo", "acmDocFlag", "acmAllowanceFlag", "acmSeparateFlag", "acmPayName", "acmCreateDate", "acmCreateUser", "acmReturnFlag", "acmUpdateUser", "acmSubCat", "acmPassMoney", "acmPassMemo", "acmEmpNo", "acmSubMemo", "acmRequireDepCode", "acmRequireUserName", "acpPayHour", "acpReturnDate", "acpPrePayDate", "acmEtcPayment", "acmAutoPrePayFlag", "acmAutoBidFlag", "acmCateGrpFlag", "acmProdDepCode", "acmVisaKindCode", "acmProdMethodCode", "acmBaseItemsKindCode", "acmRequireDate", "acmExt", "acmFimPK", "acmFormName", "acmAddInMisFlag", "BPMAccount", "BPMDisplayName"}
            ' Each value goes through DbNum, DbDate or DbStr according to its column's kind.
            ' Parameters that do not appear in this array are never written to the row.
            Dim objVals() As Object = {DbNum(parAcmMonth), DbNum(parAcmDay), DbDate(parAcmMarkDate), DbStr(parAcmKidNum), DbStr(parAcmBgtUnitNo), DbStr(parAcmTeaCode), DbStr(parAcmLoginDepNo), DbStr(parAcmWorkUnitNo), DbStr(parAcmWorkUserNo), DbNum(parAcmMoney), DbStr(parAcmMemo), DbStr(parAcmDocFlag), DbStr(parAcmAllowanceFlag), DbStr(parAcmSeparateFlag), DbStr(parAcmPayName), DbDate(parSaveDate), DbStr(parSaveUser), DbStr(parAcmReturnFlag), DbStr(parUpdateUser), DbStr(parAcmSubCat), DbNum(parAcmPassMoney), DbStr(parAcmPassMemo), DbStr(parAcmEmpNo), DbStr(parAcmSubMemo), DbStr(parAcmRequireDepCode), DbStr(parAcmRequireUserName), DbStr(parAcpPayHour), DbStr(parAcpReturnDate), DbStr(parAcpPrePayDate), DbStr(parAcmEtcPayment), DbStr(parAcmAutoPrePayFlag), DbStr(parAcmAutoBidFlag), DbStr(parAcmCateGrpFlag), DbStr(parAcmProdDepCode), DbStr(parAcmVisaKindCode), DbStr(parAcmProdMethodCode), DbStr(parAcmBaseItemsKindCode), DbStr(parAcmRequireDate), DbStr(parAcmExt), DbStr(parAcmFimPK), DbStr(parAcmFormName), DbStr(parAcmAddInMisFlag), DbStr(parBPMAccount), DbStr(parBPMDisplayName)}
            ' The key columns are put first. Enumerable.Concat keeps the order of both arrays, so
            ' the pairing with objVals on the next line still holds.
            strCols = {"acmYear", "acmNo", "acmNo1"}.Concat(strCols).ToArray()
            ' Val turns the key numbers into integers whether they arrive as text or numbers: "12"
            ' gives 12, "12abc" gives 12, and blank or non-numeric text gives 0.
            objVals = New Object() {parAcmYear, CInt(Val(parAcmNo & "")), CInt(Val(parAcmNo1 & ""))}.Concat(objVals).ToArray()
            ' The row is written as actMain1 (acmYear, acmNo, acmNo1) followed by the columns
            ' above. The connection and transaction passed to InsertRow come from ConnOf and
            ' TransOf over parSqlCn, parTrans and parSqlCm.
            InsertRow("actMain1", strCols, objVals, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>修改再簽主檔（位置同 InsertActMain1Data，少了第 7 個 acmKidNum）。</summary>
        Public Sub EditActMain1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Object, _
            Optional ByVal parAcmMonth As Object = Nothing, Optional ByVal parAcmDay As Object = Nothing, _
            Optional ByVal parAcmMarkDate As Object = Nothing, Optional ByVal parAcmBgtUnitNo As Object = Nothing, _
            Optional ByVal par08 As Object = Nothing, Optional ByVal parStopDate As Object = Nothing, _
            Optional ByVal parAcmTeaCode As Object = Nothing, Optional ByVal parAcmLoginDepNo As Object = Nothing, _
            Optional ByVal par12 As Object = Nothing, Optional ByVal parLoginUserNo As Object = Nothing, _
            Optional ByVal parAcmWorkUnitNo As Object = Nothing, Optional ByVal par15 As Object = Nothing, _
            Optional ByVal parAcmWorkUserNo As Object = Nothing, Optional ByVal par17 As Object = Nothing, Optional ByVal par18 As Object = Nothing, _
            Optional ByVal par19 As Object = Nothing, Optional ByVal par20 As Object = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal par22 As Object = Nothing, Optional ByVal parAcmMoney As Object = Nothing, Optional ByVal parAcmMemo As Object = Nothing, _
            Optional ByVal par25 As Object = Nothing, Optional ByVal par26 As Object = Nothing, Optional ByVal parAcmDocFlag As Object = Nothing, _
            Optional ByVal parAcmAllowanceFlag As Object = Nothing, Optional ByVal parAcmSeparateFlag As Object = Nothing, _
            Optional ByVal parAcmPayName As Object = Nothing, Optional ByVal par31 As Object = Nothing, Optional ByVal par32 As Object = Nothing, _
            Optional ByVal parSaveDate As Object = Nothing, Optional ByVal parSaveUser As Object = Nothing, Optional ByVal par35 As Object = Nothing, _
            Optional ByVal par36 As Object = Nothing, Optional ByVal parAcmReturnFlag As Object = Nothing, Optional ByVal par38 As Object = Nothing, _
            Optional ByVal par39 As Object = Nothing, Optional ByVal parUpdateUser As Object = Nothing, Optional ByVal par41 As Object = Nothing, _
            Optional ByVal par42 As Object = Nothing, Optional ByVal par43 As Object = Nothing, Optional ByVal parAcmSubCat As Object = Nothing, _
            Optional ByVal parAcmPassMoney As Object = Nothing, Optional ByVal parAcmPassMemo As Object = Nothing, _
            Optional ByVal parAcmEmpNo As Object = Nothing, Optional ByVal parAcmSubMemo As Object = Nothing, _
            Optional ByVal parAcmRequireDepCode As Object = Nothing, Optional ByVal parAcmRequireUserName As Object = Nothing, _
            Optional ByVal parAcpPayHour As Object = Nothing, Optional ByVal parAcpReturnDate As Object = Nothing, _
            Optional ByVal parAcpPrePayDate As Object = Nothing, Optional ByVal parAcmEtcPayment As Object = Nothing, _
            Optional ByVal parAcmAutoPrePayFlag As Object = Nothing, Optional ByVal parAcmAutoBidFlag As Object = Nothing, _
            Optional ByVal par57 As Object = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parAcmCateGrpFlag As Object = Nothing, Optional ByVal parAcmProdDepCode As Object = Nothing, _
            Optional ByVal parAcmVisaKindCode As Object = Nothing, Optional ByVal parAcmProdMethodCode As Object = Nothing, _
            Optional ByVal parAcmBaseItemsKindCode As Object = Nothing, Optional ByVal parAcmRequireDate As Object = Nothing, _
            Optional ByVal parAcmExt As Object = Nothing, Optional ByVal parAcmFimPK As Object = Nothing, _
            Optional ByVal parAcmFormName As Object = Nothing, Optional ByVal parAcmAddInMisFlag As Object = Nothing, _
            Optional ByVal parBPMAccount As Object = Nothing, Optional ByVal parBPMDisplayName As Object = Nothing)
            ' Every listed column is set on each call. An argument the caller leaves out still
            ' overwrites its column with whatever DbStr, DbNum or DbDate make of Nothing.
            ' acmKidNum is not in the list, so an edit never changes it.
            Dim strCols() As String = {"acmMonth", "acmDay", "acmMarkDate", "acmBgtUnitNo", "acmTeaCode", "acmLoginDepNo", "acmWorkUnitNo", "acmWorkUserNo", "acmMoney", "acmMemo", "acmDocFlag", "acmAllowanceFlag", "acmSeparateFlag", "acmPayName", "acmUpdateDate", "acmUpdateUser", "acmReturnFlag", "acmSubCat", "acmPassMoney", "acmPassMemo", "acmEmpNo", "acmSubMemo", "acmRequireDepCode", "acmRequireUserName", "acpPayHour", "acpReturnDate", "acpPrePayDate", "acmEtcPayment", "acmAutoPrePayFlag", "acmAutoBidFlag", "acmCateGrpFlag", "acmProdDepCode", "acmVisaKindCode", "acmProdMethodCode", "acmBaseItemsKindCode", "acmRequireDate", "acmExt", "acmFimPK", "acmFormName", "acmAddInMisFlag", "BPMAccount", "BPMDisplayName"}
            ' On edit, parSaveDate and parSaveUser fill acmUpdateDate and acmUpdateUser.
            ' parUpdateUser does not reach the row, unlike on insert, where it fills
            ' acmUpdateUser.
            Dim objVals() As Object = {DbNum(parAcmMonth), DbNum(parAcmDay), DbDate(parAcmMarkDate), DbStr(parAcmBgtUnitNo), DbStr(parAcmTeaCode), DbStr(parAcmLoginDepNo), DbStr(parAcmWorkUnitNo), DbStr(parAcmWorkUserNo), DbNum(parAcmMoney), DbStr(parAcmMemo), DbStr(parAcmDocFlag), DbStr(parAcmAllowanceFlag), DbStr(parAcmSeparateFlag), DbStr(parAcmPayName), DbDate(parSaveDate), DbStr(parSaveUser), DbStr(parAcmReturnFlag), DbStr(parAcmSubCat), DbNum(parAcmPassMoney), DbStr(parAcmPassMemo), DbStr(parAcmEmpNo), DbStr(parAcmSubMemo), DbStr(parAcmRequireDepCode), DbStr(parAcmRequireUserName), DbStr(parAcpPayHour), DbStr(parAcpReturnDate), DbStr(parAcpPrePayDate), DbStr(parAcmEtcPayment), DbStr(parAcmAutoPrePayFlag), DbStr(parAcmAutoBidFlag), DbStr(parAcmCateGrpFlag), DbStr(parAcmProdDepCode), DbStr(parAcmVisaKindCode), DbStr(parAcmProdMethodCode), DbStr(parAcmBaseItemsKindCode), DbStr(parAcmRequireDate), DbStr(parAcmExt), DbStr(parAcmFimPK), DbStr(parAcmFormName), DbStr(parAcmAddInMisFlag), DbStr(parBPMAccount), DbStr(parBPMDisplayName)}
            ' The key columns are used only in the WHERE clause and are never updated. They are
            ' converted with Val as on insert, so a blank parAcmNo1 matches re-sign 0.
            UpdateRow("actMain1", strCols, objVals, "acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", CInt(Val(parAcmNo1 & ""))), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>刪除一筆再簽與其明細（actVisa1、actVisa1More）及階段資料。</summary>
        Public Sub DeleteActMain1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Object, Optional ByVal parUserName As String = Nothing, _
            Optional ByVal par5 As Object = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' One parameter set serves all four statements below. A non-numeric parAcmNo1 becomes
            ' 0 through Val.
            Dim objPC As ParameterCollection = Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", CInt(Val(parAcmNo1 & "")))
            ' The detail lines are matched through IsNull(acmNoPrv, acmNo), so a line stored under
            ' acmNo 57 with acmNoPrv 50 is deleted when parAcmNo is 50, not when it is 57. A line
            ' with no acmNoPrv is matched by its own acmNo.
            For Each strSql As String In New String() {"Delete From actVisa1 Where acmYear=@acmYear And IsNull(acmNoPrv, acmNo)=@acmNo And acmNo1=@acmNo1", _
                                                       "Delete From actVisa1More Where acmYear=@acmYear And IsNull(acmNoPrv, acmNo)=@acmNo And acmNo1=@acmNo1", _
                                                       "Delete From actMain1Stage Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", _
                                                       "Delete From actMain1 Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1"}
                ' The statements run in the array's order: detail lines, then stage rows, then the
                ' actMain1 row last. All of them use the same connection and transaction.
                ToolsFun.MsDbFun.GetDbExec(strSql, objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            Next
        End Sub

        ''' <summary>一筆動支的下一個再簽序號（acmNo1）。</summary>
        Public Function GetMaxAcmNo1Val(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer) As String
            ' MAX returns NULL when the application has no re-sign yet.
            Dim objVal As Object = ToolsFun.MsDbFun.GetDbVal("Select Max(acmNo1) From actMain1 Where acmYear=@acmYear And acmNo=@acmNo", _
                Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo))
            ' Val reads a NULL result as 0, so the first re-sign gets "1". A maximum of 3 gives
            ' "4". The number is returned as text.
            Return CStr(CInt(Val(objVal & "")) + 1)
        End Function

        ''' <summary>一筆動支可再簽的單位：承辦單位與指派單位（actMainAss），Code/Name。</summary>
        Public Function GetM1AssDepDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer) As DataTable
            ' Code and name come back twice, as Code/Name and as dptCode/dptName, so either pair
            ' can be read. Each codDepartName row is tested once, so a unit that is both the work
            ' unit and an assigned unit is listed once. An unknown application gives an empty
            ' table.
            Return ToolsFun.MsDbFun.GetDbTable("Select D.dptCode As Code, D.dptName As Name, D.dptCode, D.dptName From codDepartName D" & _
                " Where D.dptCode In (Select acmWorkUnitNo From actMain Where acmYear=@acmYear And acmNo=@acmNo)" & _
                " Or D.dptCode In (Select assWorkUnitNo From actMainAss Where acmYear=@acmYear And acmNo=@acmNo) Order By D.dptCode", _
                Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo))
        End Function

    End Module
End Namespace
