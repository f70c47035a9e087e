' Validates the activity-application form before saving, and deletes an application together with
' its dependent data inside one transaction. CheckAllInputData runs a series of rule checks and
' database lookups and gathers every failure into one numbered message, returning "OK" when no
' rule fails. Along the way it also changes the form: it fills the previous-number fields, copies
' the subject into an empty memo and forces approval checkboxes into a consistent state.
' UpdateDeleteData opens its own connection and transaction, removes the main row and each
' sub-control's data, restores reservation data and checks reserved budget, then commits or rolls
' back. Both methods take the record from intDefYear and TBAcmWordNum (its Text holds the word
' number, its ToolTip the numeric acmNo).
Imports ToolsFun
Imports MyClassLibrary
Imports AppCtrls
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds acmNo of the row found through TBAcmTopWordNum; it is assigned only when that row
    ''' passes both unit checks, otherwise it keeps its earlier value.
    ''' </summary>
    Private intDefAcmNoPrv As Integer  '補原動支號
    ''' <summary>
    ''' Passed as the acting user to DeleteActMainData in UpdateDeleteData.
    ''' </summary>
    Private strLoginUserName As String
    ''' <summary>
    ''' The checks below still find these boxes with FindControl, and a rule is skipped when a
    ''' lookup returns Nothing.
    ''' </summary>
    Protected WithEvents CBAllowanceFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBDocFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAcmActKind As System.Web.UI.WebControls.CheckBox


    '檢查輸入的資料是否有誤
    Private Function CheckAllInputData()
        ' Each failing rule adds one to intErrCnt and appends "n.message", so two failures read
        ' "1.…" then "2.…"; an empty list becomes "OK", so callers must test for "OK" rather than
        ' for an empty string.
        Dim strErrMsg As String = ""
        Dim bExit As Boolean = False
        Dim dtbTemp As DataTable
        Dim intErrCnt As Integer = 0  '錯誤項目計數 
        Dim TBObject As TextBox
        Dim CBObject As CheckBox
        Dim strSql As String = ""
        Dim strTempValue As String, strTempValue1 As String


        ' Looks up the entered top word number in this year's actMain; NullIF turns '' into null
        ' so acmTopWordNum falls back to acmWordNum, the budget unit falls back to the work unit,
        ' and both units are joined to department names for the messages.
        If TBAcmTopWordNum.Text <> "" Then
            strSql = " Select acmWordNum , IsNull(NullIF(acmTopWordNum,''), acmWordNum) as acmTopWordNum , acmNo " & vbCrLf _
                     & "               , IsNull(acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo, BD.dptName As BgtDepName " & vbCrLf _
                     & "               , acmWorkUnitNo, WD.dptName As WorkDepName " & vbCrLf _
                     & "               , M.acmKidNum " & vbCrLf _
                     & "         From actMain M " & vbCrLf _
                     & "               Left Join codDepartName BD On BD.dptCode = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf _
                     & "               Left Join codDepartName WD On WD.dptCode = M.acmWorkUnitNo " & vbCrLf _
                     & "       Where acmYear=" & intDefYear & " And acmWordNum=@acmWordNum"
            Dim mySqlCollTop As New DbClass.ParameterCollection
            Dim mySqlParamTop As New SqlParameter
            mySqlParamTop.ParameterName = "@acmWordNum"
            mySqlParamTop.Value = TBAcmTopWordNum.Text
            mySqlCollTop.Add(mySqlParamTop)
            dtbTemp = MsDbFun.GetDbTable(strSql, mySqlCollTop)
            ' No matching row means the previous word number does not exist for this year.
            If dtbTemp.Rows.Count <= 0 Then
                If strErrMsg <> "" Then strErrMsg &= vbNewLine
                intErrCnt += 1
                strErrMsg &= intErrCnt & ".補原動支號錯誤，請重新輸入。"
            Else
                ' Appending "" turns a DBNull unit into an empty string before it is compared with
                ' the selected work department; because of the ElseIf, only the first unit
                ' mismatch is reported.
                If dtbTemp.Rows(0)("acmWorkUnitNo") & "" <> DDLWorkDep.SelectedValue Then
                    If strErrMsg <> "" Then strErrMsg &= vbNewLine
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".補原動支承辦單位(" & dtbTemp.Rows(0)("WorkDepName") & "" & ") 和此筆補簽的承辦單位不同，請重新輸入。"
                ElseIf (dtbTemp.Rows(0)("acmBgtUnitNo") & "") <> objCtrl2.GetBgtDep() Then
                    If strErrMsg <> "" Then strErrMsg &= vbNewLine
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".補原動支預算單位(" & dtbTemp.Rows(0)("BgtDepName") & "" & ") 和此筆補簽的預算單位不同，請重新輸入。"
                Else
                    ' When both units match, the tooltip keeps the root top word number, and both
                    ' the TBAcmNoPrv text and intDefAcmNoPrv receive the found acmNo.
                    TBAcmTopWordNum.ToolTip = dtbTemp.Rows(0)("acmTopWordNum")
                    TBObject = FindControl("TBAcmNoPrv")
                    If Not TBObject Is Nothing Then
                        TBObject.Text = dtbTemp.Rows(0)("acmNo")
                    End If
                    intDefAcmNoPrv = CInt(dtbTemp.Rows(0)("acmNo"))
                End If
            End If
        Else
            ' A blank top word number clears the tooltip and the previous number, so an earlier
            ' lookup does not stay linked.
            TBAcmTopWordNum.ToolTip = ""
            TBAcmNoPrv.Text = ""
        End If

        If TBEmpName.Text = "" Then
            If strErrMsg <> "" Then strErrMsg &= vbNewLine
            intErrCnt += 1
            strErrMsg &= intErrCnt & ".請輸入承辦人員。"
        End If

        strTempValue = ""
        ' The subject is required only when its textbox exists; its trimmed text is kept for the
        ' memo fall-back below.
        TBObject = FindControl("TBAcmSubMemo")
        If Not TBObject Is Nothing Then
            If TBObject.Text = "" Then
                If strErrMsg <> "" Then strErrMsg &= vbNewLine
                intErrCnt += 1
                strErrMsg &= intErrCnt & ".請輸入事由(名稱)。"
            Else
                strTempValue = Trim(TBObject.Text)
            End If
        End If
        TBObject = FindControl("TBAcmMemo")
        If Not TBObject Is Nothing Then
            ' A blank memo is filled from the subject, and an error is raised only when both are
            ' empty; for example, subject "X" with memo "  " leaves the memo as "X".
            If Trim(TBObject.Text) = "" Then
                If strTempValue <> "" Then
                    TBObject.Text = strTempValue
                Else
                    If strErrMsg <> "" Then strErrMsg &= vbNewLine
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".請輸入事由。"
                End If
            End If
        End If

        TBObject = FindControl("TBAcmRequireDate")
        If Not TBObject Is Nothing Then
            If TBObject.Text <> "" Then
                ' Only non-empty text is parsed; StrToDate returning nothing (empty after
                ' appending "") means the format is wrong, with "99/01/01" as the accepted
                ' pattern.
                If (WebDateFun.StrToDate(TBObject.Text, 0) & "") = "" Then
                    If strErrMsg <> "" Then strErrMsg &= vbNewLine
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".需求日期格式不正確。(範例：99/01/01)"
                End If
            End If
        End If

        '資料來源非明細帳,請購紀錄需有資料
        CBObject = FindControl("CBDocFlag")
        Dim cbitem As CheckBox = FindControl("CBAcmActKind")
        ' The purchase-record rule applies only when both CBDocFlag and CBAcmActKind are found and
        ' both are unchecked; if either lookup fails, the rule is skipped.
        If Not CBObject Is Nothing AndAlso Not CBObject.Checked AndAlso (Not cbitem Is Nothing AndAlso Not cbitem.Checked) Then
            If Not objCtrl1 Is Nothing Then
                ' With no rows in objCtrl1's grid the purchase data is missing; otherwise the
                ' purchase total is compared with the budget total.
                If objCtrl1.GetGrid2Cnt = 0 Then
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".請輸入請購資料。"
                Else
                    '金額與 visa相同
                    Dim dblProdTotalMoney As Double = 0, dblVisaTotalMoney As Double = 0
                    ' Val reads leading digits, so non-numeric text gives 0 and trips a zero
                    ' check; for example, budget 1000 with purchase 1000 passes, while purchase
                    ' 999 gives the "not equal" error, and only one of the three money errors can
                    ' appear.
                    dblProdTotalMoney = Val(objCtrl1.GetProdTotalMoney)
                    dblVisaTotalMoney = Val(objCtrl2.GetVisaTotalMoney & "")
                    If dblVisaTotalMoney = 0 Then
                        intErrCnt += 1
                        strErrMsg &= intErrCnt & ".預算金額不得為零。"
                    Else
                        If dblProdTotalMoney = 0 Then
                            intErrCnt += 1
                            strErrMsg &= intErrCnt & ".請購金額不得為零。"
                        Else
                            If dblProdTotalMoney <> dblVisaTotalMoney Then
                                intErrCnt += 1
                                strErrMsg &= intErrCnt & ".預算金額與請購金額不相等。"
                            End If
                        End If
                    End If
                End If
            End If
        End If

        '<<請示日期不可小於鎖帳日期>>
        Dim blChkMarkDate As Boolean = False
        '檢查請示日期格式
        If Trim(TBAcmMarkDate.Text) <> "" Then
            ' A bad format sets blChkMarkDate, which skips the lock-date comparison so CDate is
            ' never applied to text that does not parse.
            If WebDateFun.StrToDate(TBAcmMarkDate.Text, 0) Is Nothing Then
                If strErrMsg <> "" Then strErrMsg &= vbNewLine
                intErrCnt += 1
                strErrMsg &= intErrCnt & ".請示日期日期格式錯誤。"
                blChkMarkDate = True
            End If
        End If
        If Not blChkMarkDate Then
            Dim strTempMarkDate As String = WebDateFun.StrToDate(TBAcmMarkDate.Text, 0)
            ' A mark date earlier than the lock date is rejected; a blank one is not compared.
            If strTempMarkDate & "" <> "" AndAlso CDate(strTempMarkDate) < CDate(strLockDate) Then
                If strErrMsg <> "" Then strErrMsg &= vbNewLine
                intErrCnt += 1
                strErrMsg &= intErrCnt & ".所帳日期為：" & strLockDate & "，請示日期無法小於鎖帳日期。"
            End If
        End If

        '審核選項檢查, 因為 前端勾選"5.會計主任審核" , "4.秘書室複核" 需同時勾選 ,  所以在存檔前再檢查一次
        CBAcmPassFlag.Checked = CBAccPassFlag.Checked
        ' The accounting-approval state is copied into CBAcmPassFlag, and if either box is checked
        ' the secretary review box is forced on; this happens even when other errors are reported.
        If CBAccPassFlag.Checked OrElse CBAcmPassFlag.Checked Then CBSecrearyFlag.Checked = True

        '判斷零用金不可逕付
        CBObject = FindControl("CBAllowanceFlag")
        If Not CBObject Is Nothing Then
            ' Petty cash combined with automatic temporary payment is rejected, but only when both
            ' checkboxes are found on the page.
            If CBObject.Checked Then
                CBObject = FindControl("CBAutoTempPay")
                If Not CBObject Is Nothing Then
                    If CBObject.Checked Then
                        If strErrMsg <> "" Then strErrMsg &= vbNewLine
                        intErrCnt += 1
                        strErrMsg &= intErrCnt & ".零用金不得逕行暫付，零用金如需借錢，請自行填寫零用金借款單。"
                    End If
                End If
            End If
        End If
        '檢查預留資料
        CBObject = FindControl("CBAcmReserveFlag")
        If Not CBObject Is Nothing Then
            If CBObject.Checked Then
                ' Counts this year's actMain rows whose acmReserveWordNum equals this record's
                ' word number; any count above zero means another record already draws on this
                ' reservation.
                strSql = " Select Count(*) From actMain Where acmYear=" & intDefYear & " And acmReserveWordNum=@acmWordNum"
                Dim mySqlCollCnt As New DbClass.ParameterCollection
                Dim mySqlParamCnt As New SqlParameter
                mySqlParamCnt.ParameterName = "@acmWordNum"
                mySqlParamCnt.Value = TBAcmWordNum.Text
                mySqlCollCnt.Add(mySqlParamCnt)
                Dim lngCheckCnt As Integer = MsDbFun.GetDbVal(strSql, mySqlCollCnt)
                If lngCheckCnt > 0 Then
                    If strErrMsg <> "" Then strErrMsg &= vbNewLine
                    intErrCnt += 1
                    strErrMsg &= intErrCnt & ".本筆資料已被支用，無法異動。"
                End If
            End If
        End If

        ' Approval-state checks run only for user levels above 2.
        If CDbl(strDefUserLevel) > 2 Then
            '3.單位主管審核
            '4.秘書室複核
            '5.會計主任審核
            strSql = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf _
                     & "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf _
                     & "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf _
                     & "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf _
                     & "            , M.acmAutoPrePayFlag " & vbCrLf _
                     & "       From actMain M " & vbCrLf _
                     & "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf _
                     & "           Where M.acmYear= " & intDefYear & " And M.acmNo=" & Val(TBAcmWordNum.ToolTip)
            ' Reads the record by the acmNo in TBAcmWordNum.ToolTip; PCnt counts payment visas
            ' that reference it as acmNo or acmNoPrv, and only the actMainProd row with acmNo1=0
            ' is joined; when no row comes back, no approval rule is checked.
            dtbTemp = MsDbFun.GetDbTable(strSql)
            If dtbTemp.Rows.Count > 0 Then
                ' strModFlag decides which flags block the change: "3" only accounting approval,
                ' "5" adds the product approval, and every other value adds unit approval as well.
                Select Case strModFlag
                    Case "2" '表單類別更改-->刪除資料再新增
                        '檢查是否已報支
                        If Val(dtbTemp.Rows(0)("PCnt") & "") > 0 AndAlso Val(dtbTemp.Rows(0)("acmAutoPrePayFlag") & "") = 0 Then
                            If strErrMsg <> "" Then strErrMsg &= vbNewLine
                            intErrCnt += 1
                            strErrMsg &= intErrCnt & ".本筆簽證資料已報支，無法修改。"
                        End If

                    Case "3"
                        '會計主任審核
                        If dtbTemp.Rows(0)("acmPassFlag") & "" = "1" Then
                            If strErrMsg <> "" Then strErrMsg &= vbNewLine
                            intErrCnt += 1
                            strErrMsg &= intErrCnt & ".資料已被審核，無法變更。"
                        End If
                    Case "5"
                        '4.秘書室複核
                        If dtbTemp.Rows(0)("acmPassFlag") & "" = "1" OrElse dtbTemp.Rows(0)("acmProdAssFlag") & "" = "1" Then
                            If strErrMsg <> "" Then strErrMsg &= vbNewLine
                            intErrCnt += 1
                            strErrMsg &= intErrCnt & ".資料已被審核，無法變更。"
                        End If
                    Case Else
                        If dtbTemp.Rows(0)("acmPassFlag") & "" = "1" OrElse dtbTemp.Rows(0)("acmProdAssFlag") & "" = "1" OrElse dtbTemp.Rows(0)("acmUnitPassFlag") & "" = "1" Then
                            If strErrMsg <> "" Then strErrMsg &= vbNewLine
                            intErrCnt += 1
                            strErrMsg &= intErrCnt & ".資料已被審核，無法變更。"
                        End If
                End Select
            End If

        End If

        If strErrMsg = "" Then strErrMsg = "OK"
        Return strErrMsg
    End Function

    Private Function UpdateDeleteData() As String
        Dim sPriMsg, sReturn As String
        ' Every delete and execute below shares this transaction, so a failure in any step rolls
        ' back all of them.
        Dim objConn As SqlConnection = MsDbFun.NewConn()
        objConn.Open()
        Dim objComm As SqlCommand = objConn.CreateCommand
        objComm.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = objConn.BeginTransaction
        objComm.Connection = objConn
        objComm.Transaction = objTrans

        Try

            '先刪除
            DB.BaseSql.DAT.BaseAct.DeleteActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strLoginUserName, 0, Nothing, objTrans)
            If Not objCtrl1 Is Nothing Then objCtrl1.DeleteData(, objTrans)
            If Not objCtrl2 Is Nothing Then objCtrl2.DeleteData(, objTrans)
            If Not objCtrl3 Is Nothing Then objCtrl3.DeleteData(, objTrans)
            If Not objCtrl4 Is Nothing Then objCtrl4.DeleteData(, objTrans) '零用金
            If Not objCtrl5 Is Nothing Then objCtrl5.DeleteData(, objTrans) '旅差
            If Not objCtrl6 Is Nothing Then objCtrl6.DeleteData(, objTrans) 'ePayroll
            If Not objCtrl7 Is Nothing Then objCtrl7.DeleteData(, objTrans) '銀行貸款息
            Dim CBObject As CheckBox
            ' Whether the auto-bid and auto-temp-pay data are deleted depends on the checkbox
            ' being found, not on whether it is checked.
            CBObject = FindControl("CBAutoBid")
            If Not CBObject Is Nothing Then
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, objComm, objTrans, objConn)
            End If
            CBObject = FindControl("CBAutoTempPay")
            If Not CBObject Is Nothing Then
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, objComm, objTrans, objConn)
            End If

            '補回預留資料
            Dim mySqlColl As DbClass.ParameterCollection
            Dim mySqlParam As SqlParameter
            Dim strSql As String
            ' Reservation data is restored with the SQL in DeleteReserveData.txt, bound to the
            ' year, word number and acmNo; if that text fails to load, the error is swallowed and
            ' the step is skipped.
            CBObject = FindControl("CBAcmReserveFlag")
            If Not CBObject Is Nothing Then
                mySqlColl = New DbClass.ParameterCollection
                mySqlParam = New SqlParameter
                With mySqlParam
                    .ParameterName = "@acmYear"
                    .Value = intDefYear
                End With
                mySqlColl.Add(mySqlParam)
                mySqlParam = New SqlParameter
                With mySqlParam
                    .ParameterName = "@acmWordNum"
                    .Value = TBAcmWordNum.Text
                End With
                mySqlColl.Add(mySqlParam)
                mySqlParam = New SqlParameter
                With mySqlParam
                    .ParameterName = "@acmNo"
                    .Value = Val(TBAcmWordNum.ToolTip)
                End With
                mySqlColl.Add(mySqlParam)
                strSql = ""
                Try
                    strSql = GetSQLTxt("DeleteReserveData.txt", mySqlColl)
                Catch ex As Exception
                End Try
                If strSql <> "" Then MsDbFun.GetDbExec(strSql, mySqlColl, Nothing, objTrans)
            End If
            Dim TBObject As TextBox = FindControl("TBAcmReserveWordNum")
            ' When this record draws on a reservation, ChkReserveMoney.txt is run inside the
            ' transaction to see whether that reservation is now exceeded.
            If Not TBObject Is Nothing Then
                If TBObject.Text <> "" Then
                    '檢查是否會預算超支
                    Dim mySqlCollChk As DbClass.ParameterCollection
                    Dim mySqlParamChk As SqlParameter
                    Dim strSqlChk As String
                    Dim dtbChkMoneyDetail As DataTable
                    mySqlCollChk = New DbClass.ParameterCollection
                    mySqlParamChk = New SqlParameter
                    With mySqlParamChk
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    mySqlCollChk.Add(mySqlParamChk)
                    mySqlParamChk = New SqlParameter
                    With mySqlParamChk
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmReserveWordNum.Text
                    End With
                    mySqlCollChk.Add(mySqlParamChk)
                    mySqlParamChk = New SqlParameter
                    With mySqlParamChk
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    mySqlCollChk.Add(mySqlParamChk)
                    strSqlChk = ""
                    Try
                        ' A failure to load the SQL text goes on to the Catch below, which shows it
                        ' and rolls back.
                        strSqlChk = GetSQLTxt("ChkReserveMoney.txt", mySqlCollChk)
                    Catch ex As Exception
                        Throw
                    End Try
                    If strSqlChk <> "" Then dtbChkMoneyDetail = MsDbFun.GetDbTable(strSqlChk, mySqlCollChk, Nothing, objTrans)
                    ' Keeps only rows that had a reserved amount and now have a negative balance;
                    ' each such row adds one line naming its plan, subject and outlay codes.
                    dtbChkMoneyDetail.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dtbChkMoneyDetail.DefaultView.Count > 0 Then
                        For R As Integer = 0 To dtbChkMoneyDetail.DefaultView.Count - 1
                            If sPriMsg <> "" Then sPriMsg &= vbNewLine
                            sPriMsg &= "計畫代碼：" & dtbChkMoneyDetail.DefaultView(R)("acvBizCode") & ";會計科目：" & dtbChkMoneyDetail.DefaultView(R)("acvPlanCode") & ";用途別：" & dtbChkMoneyDetail.DefaultView(R)("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        ' Throwing sends the collected lines to the Catch, which shows them and
                        ' rolls back every delete made so far.
                        Throw New Exception(sPriMsg)
                    End If
                    Try
                        ' The same SQL text is loaded again and executed within the transaction; a
                        ' load failure here is swallowed and the execution is skipped.
                        strSqlChk = GetSQLTxt("ChkReserveMoney.txt", mySqlCollChk)
                    Catch ex As Exception
                    End Try
                    If strSqlChk <> "" Then Call MsDbFun.GetDbExec(strSqlChk, mySqlCollChk, Nothing, objTrans)
                End If
            End If
            ' Commit happens only after every step succeeds; the caller gets "Y" on commit and "N"
            ' on rollback.
            objTrans.Commit()
            sReturn = "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            objTrans.Rollback()
            sReturn = "N"
        Finally
            ' Runs on both the commit and the rollback path, so the connection is always closed
            ' and released.
            objComm.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
        Return sReturn
    End Function

End Class
