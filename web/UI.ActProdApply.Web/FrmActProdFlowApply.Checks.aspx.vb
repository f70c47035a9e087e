' Validates the apply form's inputs before saving and returns either "OK" or a list of numbered
' error messages, one per line. Each check that fails adds a vbCrLf separator when text is already
' present, bumps intCount and appends "n.message", so the messages stay numbered in the order the
' checks run. Most controls are found with FindControl and a check is skipped when its control is
' absent. Some checks also write back to the page: the original-number tooltip, TBAcmNoPrv,
' intDefAcmNoPrv, a defaulted TBAcmMemo and the pass and secretary checkboxes. Database lookups
' use intDefYear, strLockDate, strModFlag, strCheckModFlag and strDefUserLevel, which must be set
' before this is called.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

Imports System.Security.Cryptography

Imports ToolsFun
Imports ToolsFun.PageDataFieldInfo
Imports ToolsFun.PageDataGridFun
Imports ToolsFun.DBFlowFun

Imports DB.LSBAct.DAT
Imports DB.BaseSql.DAT
Imports DB.sysMenu.DAT
Imports DB.Base.BIZ

Imports TM.Controller

Imports AppCtrls

Imports DB.ActComFun.DAT

Imports BL.ActFun.Biz
Imports BL.Act.WS

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    ' 相關 Control 設定狀態

    Private Function CheckAllInputData()
        Dim strEmpName As String

        ' Assigning to the function name makes it the accumulator; it stays empty until a check
        ' fails and becomes "OK" at the end only if nothing was added.
        CheckAllInputData = ""
        Dim blnCheck As Boolean = False
        Dim strSql As String = ""

        Dim dt As DataTable
        Dim intCount = 0

        ' **************************************************************************
        ' 檢查基本資料輸入內容
        ' 檢查原登錄號
        Dim objControl1 As TextBox
        Dim DDLObjCtrl As DropDownList
        ' Looks up the original registration number within the current acmYear; quotes are doubled
        ' so the text can sit inside the SQL literal. The SQL falls back to acmWordNum when
        ' acmTopWordNum is null or empty, and to the work unit when the budget unit is null.
        If TBAcmTopWordNum.Text <> "" Then
            strSql = " Select acmWordNum , IsNull(NullIF(acmTopWordNum,''), acmWordNum) as acmTopWordNum , acmNo " & vbCrLf &
                     "               , IsNull(acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo, BD.dptName As BgtDepName " & vbCrLf &
                     "               , acmWorkUnitNo, WD.dptName As WorkDepName " & vbCrLf &
                     "               , M.acmKidNum " & vbCrLf &
                     "         From actMain M " & vbCrLf &
                     "               Left Join codDepartName BD On BD.dptCode = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf &
                     "               Left Join codDepartName WD On WD.dptCode = M.acmWorkUnitNo " & vbCrLf &
                     "       Where acmYear=" & intDefYear & " And acmWordNum='" & Replace(TBAcmTopWordNum.Text, "'", "''") & "'"
            dt = MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)

            ' The work unit is compared first; the budget-unit comparison runs only if the work
            ' units match, so at most one of the two mismatch messages appears.
            If dt.Rows.Count <= 0 Then
                If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                intCount += 1
                CheckAllInputData += intCount & ".補原動支號錯誤，請重新輸入。"
            Else
                ' Concatenating with "" turns a DBNull column into an empty string, so the
                ' comparison with the selected value does not throw.
                If (dt.Rows(0).Item("acmWorkUnitNo") & "") <> DDLWorkDep.SelectedValue Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".補原動支承辦單位(" & dt.Rows(0).Item("WorkDepName") & "" & ") 和此筆補簽的承辦單位不同，請重新輸入。"
                ElseIf (dt.Rows(0).Item("acmBgtUnitNo") & "") <> objCtrl2.GetBgtDep Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".補原動支預算單位(" & dt.Rows(0).Item("BgtDepName") & "" & ") 和此筆補簽的預算單位不同，請重新輸入。"
                Else
                    ' The page state is filled from the found row only when both units match; on
                    ' any failure the previous tooltip and TBAcmNoPrv are left as they were.
                    TBAcmTopWordNum.ToolTip = dt.Rows(0).Item("acmTopWordNum")

                    objControl1 = CType(FindControl("TBAcmNoPrv"), TextBox)
                    If Not IsNothing(objControl1) Then
                        objControl1.Text = dt.Rows(0).Item("acmNo")
                    End If
                    intDefAcmNoPrv = dt.Rows(0).Item("acmNo")
                End If
            End If
        Else
            ' A blank original number clears the tooltip and previous number, so stale values from
            ' an earlier lookup are not kept.
            TBAcmTopWordNum.ToolTip = ""
            TBAcmNoPrv.Text = ""
        End If

        ' 檢查承辦人
        DDLObjCtrl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not IsNothing(DDLObjCtrl) Then
            ' Split with an empty separator array splits on whitespace, and the second token is
            ' taken as the name; for an item text of "A01 Name", strEmpName becomes "Name".
            Dim strAry1 As String() = DDLObjCtrl.SelectedItem.Text.Split(New Char() {})
            If strAry1.Length > 1 Then
                strEmpName = strAry1(1)
            End If
        Else
            strEmpName = TBEmpName.Text
        End If

        ' If the selected text had only one token, strEmpName is never assigned; an unassigned
        ' String equals "" in VB, so that case is reported as a missing staff member.
        If strEmpName = "" Then
            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
            intCount += 1
            CheckAllInputData += intCount & ".請輸入承辦人員。"
        End If

        ' 檢查事由
        Dim strMemo As String = ""
        ' An empty subject adds its own message and leaves strMemo empty, which then also makes a
        ' blank TBAcmMemo report a second message below.
        objControl1 = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not IsNothing(objControl1) Then
            If objControl1.Text = "" Then
                If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                intCount += 1
                CheckAllInputData += intCount & ".請輸入事由(名稱)。"
            Else
                strMemo = Trim(objControl1.Text)
            End If
        End If

        objControl1 = CType(FindControl("TBAcmMemo"), TextBox)
        If Not IsNothing(objControl1) Then
            ' A blank memo is filled from the trimmed subject instead of failing, so only both
            ' being empty is an error.
            If Trim(objControl1.Text) = "" Then
                If strMemo <> "" Then
                    objControl1.Text = strMemo
                Else
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".請輸入事由。"
                End If
            End If
        End If


        '- (檢查)再請求日期
        objControl1 = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not IsNothing(objControl1) Then
            If objControl1.Text <> "" Then
                ' StrToDate is expected to give an empty result for text it cannot parse;
                ' appending "" lets a Nothing result compare as empty too.
                If WebDateFun.StrToDate(objControl1.Text, 0) & "" = "" Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".需求日期格式不正確。(範例：99/01/01)"
                End If
            End If
        End If


        ' 檢查預算金額、請購金額與動支金額
        Dim objCBDocFlag As CheckBox
        Dim objCBAcmActKind As CheckBox
        Dim DDLAcmFormName As DropDownList

        Dim strActFormName As String

        objCBDocFlag = CType(FindControl("CBDocFlag"), CheckBox)
        objCBAcmActKind = CType(FindControl("CBAcmActKind"), CheckBox)
        DDLAcmFormName = CType(FindControl("DDLAcmFormName"), DropDownList)
        strActFormName = ""
        If Not IsNothing(DDLAcmFormName) Then
            strActFormName = DDLAcmFormName.SelectedItem.Value
        End If

        objControl1 = CType(FindControl("TBAcmMoney"), TextBox)
        Dim objControl1_1 As TextBox
        objControl1_1 = CType(FindControl("TBAcmMoney1"), TextBox)

        ' The money checks run only when both checkboxes exist and neither is checked; if either
        ' box is checked or missing, the whole block is skipped.
        If (objCBDocFlag IsNot Nothing) AndAlso (objCBDocFlag.Checked = False) AndAlso
           (objCBAcmActKind IsNot Nothing) AndAlso (objCBAcmActKind.Checked = False) Then

            If Not IsNothing(objCtrl1) Then
                If objCtrl1.GetGrid2Cnt = 0 Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".請輸入請購資料。"
                Else
                    Dim dblValue As Double = 0
                    Dim dblProdValue As Double = 0

                    ' Val reads the leading number of each total and gives 0 for non-numeric text,
                    ' so an unreadable total counts as zero.
                    dblValue = Val(objCtrl1.GetProdTotalMoney)
                    dblProdValue = Val(objCtrl2.GetVisaTotalMoney & "")

                    ' Mode "9" in strCheckModFlag skips the zero-budget check, and the "請修單" form
                    ' skips the zero-purchase check.
                    If dblProdValue = 0 Then
                        If strCheckModFlag <> "9" Then
                            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                            intCount += 1
                            CheckAllInputData += intCount & ".預算金額不得為零。"
                        End If
                    End If

                    If dblValue = 0 Then
                        If strActFormName <> "請修單" Then
                            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                            intCount += 1
                            CheckAllInputData += intCount & ".請購金額不得為零。"
                        End If
                    End If

                    ' Outside mode "9" the purchase total must equal the budget total; for
                    ' purchase 1000 and budget 800 this adds the not-equal message. In mode "9"
                    ' the purchase total is compared with TBAcmMoney1 instead.
                    If strCheckModFlag <> "9" Then
                        If strActFormName <> "請修單" Then
                            If dblValue <> dblProdValue Then
                                If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                                intCount += 1
                                CheckAllInputData += intCount & ".預算金額與請購金額不相等。"
                            End If
                        End If
                    Else
                        If strActFormName <> "請修單" Then
                            If Not IsNothing(objControl1_1) Then
                                Dim dblAcmMoney1 As Double = 0
                                dblAcmMoney1 = StrFun.atof(TBAcmMoney1.Text)
                                If dblValue <> dblAcmMoney1 Then
                                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                                    intCount += 1
                                    CheckAllInputData += intCount & ".動支金額與請購金額不相等。"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' This check runs whatever the checkbox state above, so in mode "9" an amount of zero in
        ' TBAcmMoney1 is always reported when that box exists.
        If (Not IsNothing(objControl1_1)) Then   '補請款時，依件還是要輸入動支金額
            Dim dblAcmMoney1 As Double = 0
            dblAcmMoney1 = StrFun.atof(TBAcmMoney1.Text)
            If (strCheckModFlag = "9") Then   '補請款時，依件還是要輸入動支金額
                If dblAcmMoney1 = 0 Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".動支金額不得為零。"
                End If
            End If
        End If

        If strCheckModFlag <> "9" Then

            ' Outside mode "9" the two money boxes must hold the same amount; in mode "9" they may
            ' differ.
            If Not IsNothing(objControl1) And Not IsNothing(objControl1_1) Then
                Dim dblAcmMoney As Double = 0
                Dim dblAcmMoney1 As Double = 0

                dblAcmMoney = StrFun.atof(TBAcmMoney.Text)
                dblAcmMoney1 = StrFun.atof(TBAcmMoney1.Text)
                If dblAcmMoney <> dblAcmMoney1 Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".動支金額與預算金額不相等。"
                End If
            End If
        End If

        ' 檢查請示日期
        Dim blnBadDate As Boolean = False

        ' Blank text is allowed and is not treated as an error; only text that fails to parse sets
        ' blnBadDate.
        If Trim(TBAcmMarkDate.Text) <> "" Then
            If WebDateFun.StrToDate(TBAcmMarkDate.Text, 0) Is Nothing Then
                If CheckAllInputData <> "" Then
                    CheckAllInputData += vbCrLf
                End If
                intCount = intCount + 1
                CheckAllInputData += intCount & ".請示日期日期格式錯誤。"
                blnBadDate = True
            End If
        End If

        ' This comparison runs only when a date was entered and the format check did not fail.
        ' strLockDate must be a value CDate can read.
        If Not blnBadDate Then
            Dim strDateValue As String
            strDateValue = WebDateFun.StrToDate(TBAcmMarkDate.Text, 0)
            If strDateValue & "" <> "" AndAlso CDate(strDateValue) < CDate(strLockDate) Then
                If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                intCount += 1
                CheckAllInputData += intCount & ".所帳日期為：" & strLockDate & "，請示日期無法小於鎖帳日期。"
            End If
        End If

        ' 自動勾選 會計系統同意 & 秘書已蓋章
        CBAcmPassFlag.Checked = CBAccPassFlag.Checked

        ' Since CBAcmPassFlag has just been copied from CBAccPassFlag, this sets the secretary
        ' flag whenever the accounting flag is checked; it never clears the secretary flag.
        If CBAccPassFlag.Checked OrElse CBAcmPassFlag.Checked Then
            CBSecrearyFlag.Checked = True
        End If

        ' 零用金自動申請，零用金如需借錢，請自行填寫零用金借款單
        objCBAcmActKind = CType(FindControl("CBAllowanceFlag"), CheckBox)
        ' The same variable is reused for the allowance checkbox; allowance together with
        ' automatic temporary payment is refused.
        If Not IsNothing(objCBAcmActKind) Then
            If objCBAcmActKind.Checked Then
                Dim objCBAutoTempPay As CheckBox

                objCBAutoTempPay = CType(FindControl("CBAutoTempPay"), CheckBox)
                If Not IsNothing(objCBAutoTempPay) Then
                    If objCBAutoTempPay.Checked Then
                        If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                        intCount += 1
                        CheckAllInputData += intCount & ".零用金不得逕行暫付，零用金如需借錢，請自行填寫零用金借款單。"
                    End If
                End If
            End If
        End If

        ' 是否被支用過
        objCBAcmActKind = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        ' With the reserve flag checked, any actMain row in the same year whose acmReserveWordNum
        ' equals this record's word number means the reservation is already in use and blocks the
        ' change.
        If Not IsNothing(objCBAcmActKind) Then
            If objCBAcmActKind.Checked Then
                Dim intVal As Integer

                strSql = " Select Count(*) From actMain Where acmYear=" & intDefYear &
                         " And acmReserveWordNum='" & Replace(TBAcmWordNum.Text, "'", "''") & "'"
                intVal = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1)
                If intVal > 0 Then
                    If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                    intCount += 1
                    CheckAllInputData += intCount & ".本筆資料已被支用，無法異動。"
                End If
            End If
        End If

        ' 是否已 報表審核 & 審計審核
        If CDbl(strDefUserLevel) > 2 Then
            ' The review-state query runs only for user levels above 2. It finds the record by the
            ' number held in TBAcmWordNum.ToolTip; Val gives 0 for a blank or non-numeric tooltip.
            ' PCnt counts payment-visa rows tied to this record as either its own or its previous
            ' number.
            strSql = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf &
                            "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf &
                            "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf &
                            "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf &
                            "            , M.acmAutoPrePayFlag " & vbCrLf &
                            "       From actMain M " & vbCrLf &
                            "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf &
                            "           Where M.acmYear= " & intDefYear &
                            " And M.acmNo=" & Val(TBAcmWordNum.ToolTip)

            dt = MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
            ' When no row is found, none of the review checks below apply.
            If dt.Rows.Count > 0 Then
                ' Each modification mode tests a different set of review flags: "2" blocks only
                ' when payment rows exist and acmAutoPrePayFlag is 0; "3" checks only acmPassFlag;
                ' "5" adds acmProdAssFlag; any other mode also checks acmUnitPassFlag.
                Select Case strModFlag
                    Case "2" ' 報表請求變更 ==> 簽證資料已轉帳，無法修改
                        If Val(dt.Rows(0).Item("PCnt") & "") > 0 Then
                            ' Records marked for automatic prepayment stay editable even when
                            ' payment rows already exist.
                            If Val(dt.Rows(0).Item("acmAutoPrePayFlag") & "") = 0 Then
                                If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                                intCount += 1
                                CheckAllInputData += intCount & ".本筆簽證資料已報支，無法修改。"
                            End If
                        End If

                    Case "3" ' 經費分攤修改。
                        If (dt.Rows(0).Item("acmPassFlag") & "") = "1" Then
                            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                            intCount += 1
                            CheckAllInputData += intCount & ".資料已被審核，無法變更。"
                        End If

                    Case "5"
                        If (dt.Rows(0).Item("acmPassFlag") & "") = "1" _
                                    OrElse (dt.Rows(0).Item("acmProdAssFlag") & "") = "1" Then
                            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                            intCount += 1
                            CheckAllInputData += intCount & ".資料已被審核，無法變更。"
                        End If

                    Case Else
                        ' 若經會計同意 報表及審核
                        If ((dt.Rows(0).Item("acmPassFlag") & "") = "1" _
                                    OrElse (dt.Rows(0).Item("acmProdAssFlag") & "") = "1") _
                                OrElse (dt.Rows(0).Item("acmUnitPassFlag") & "") = "1" Then
                            If CheckAllInputData <> "" Then CheckAllInputData += vbCrLf
                            intCount += 1
                            CheckAllInputData += intCount & ".資料已被審核，無法變更。"
                        End If
                End Select
            End If
        End If

        ' "OK" is returned only when every check passed; any other result is the numbered message
        ' text built above.
        If CheckAllInputData = "" Then
            CheckAllInputData = "OK"
        End If

    End Function ' CheckAllInputData(0)

End Class
