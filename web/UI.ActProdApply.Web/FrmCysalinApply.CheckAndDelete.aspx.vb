' Validates the apply form before saving, and deletes a record together with its dependent data
' inside one transaction. CheckAllInputData gathers every failed rule into one numbered,
' line-separated message and returns "OK" when nothing fails. On the way it also writes values
' back to the page: the tooltip and TBAcmNoPrv, intDefAcmNoPrv, TBAcmMemo, and the pass and
' secretary checkboxes. UpdateDeleteData opens its own connection and deletes the main record,
' then each non-null objCtrl1 to objCtrl7, then the auto-bid, auto-temp-pay and reserve data, all
' under one transaction that commits only if no step throws. Both methods depend on page state set
' elsewhere: intDefYear, strLockDate, strModFlag, strDefUserLevel, and TBAcmWordNum.ToolTip
' holding the record's acmNo.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' No return type is declared, so callers get the message string typed as Object and must
    ''' compare it with "OK".
    ''' </summary>
    Private Function CheckAllInputData()
        ' strErr collects the messages and intTmp1 numbers them. With two failures the result is
        ' "1.…", a line break, then "2.…", and each check first adds a separator if strErr already
        ' has text.
        Dim strErr As String = ""
        Dim intErr As Boolean = False

        Dim dtTmp As DataTable
        Dim intTmp1 As Integer = 0

        Dim objM As System.Web.UI.WebControls.TextBox
        Dim objCB As System.Web.UI.WebControls.CheckBox
        Dim objCB1 As System.Web.UI.WebControls.CheckBox
        Dim strTmp As String = ""
        Dim strName As String

        If TBAcmTopWordNum.Text <> "" Then
            ' Looks up the original entry typed into TBAcmTopWordNum for the current year.
            ' acmTopWordNum falls back to acmWordNum when it is null or empty. The budget unit
            ' falls back to the work unit, and the BD join uses the same fallback so BgtDepName
            ' names that unit.
            strTmp = " Select acmWordNum , IsNull(NullIF(acmTopWordNum,''), acmWordNum) as acmTopWordNum , acmNo " & vbCrLf _
               & "               , IsNull(acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo, BD.dptName As BgtDepName " & vbCrLf _
               & "               , acmWorkUnitNo, WD.dptName As WorkDepName " & vbCrLf _
               & "               , M.acmKidNum " & vbCrLf _
               & "         From actMain M " & vbCrLf _
               & "               Left Join codDepartName BD On BD.dptCode = IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf _
               & "               Left Join codDepartName WD On WD.dptCode = M.acmWorkUnitNo " & vbCrLf _
               & "       Where acmYear=" & intDefYear & " And acmWordNum=@acmWordNum"
            Dim objTopPara As New DbClass.ParameterCollection
            objTopPara.Add(New SqlParameter("@acmWordNum", TBAcmTopWordNum.Text))
            dtTmp = GetDbTable(strTmp, objTopPara)

            ' Only the first problem found is reported: no row, then a work unit that differs from
            ' DDLWorkDep, then a budget unit that differs from objCtrl2.GetBgtDep. Only on a full
            ' match are the top word number and the previous acmNo copied onto the page.
            If dtTmp.Rows.Count <= 0 Then
                '抓不到資料
                If strErr <> "" Then strErr &= vbNewLine
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".補原動支號錯誤，請重新輸入。"

            ElseIf dtTmp.Rows(0)("acmWorkUnitNo") & "" <> DDLWorkDep.SelectedValue Then
                If strErr <> "" Then strErr &= vbNewLine
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".補原動支承辦單位(" & dtTmp.Rows(0)("WorkDepName") & "" & ") 和此筆補簽的承辦單位不同，請重新輸入。"

            ElseIf dtTmp.Rows(0)("acmBgtUnitNo") & "" <> objCtrl2.GetBgtDep Then
                If strErr <> "" Then strErr &= vbNewLine
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".補原動支預算單位(" & dtTmp.Rows(0)("BgtDepName") & "" & ") 和此筆補簽的預算單位不同，請重新輸入。"

            Else
                TBAcmTopWordNum.ToolTip = dtTmp.Rows(0)("acmTopWordNum")


                objM = FindControl("TBAcmNoPrv")
                If objM IsNot Nothing Then objM.Text = dtTmp.Rows(0)("acmNo")
                ' intDefAcmNoPrv is set even when the TBAcmNoPrv control is not found.
                intDefAcmNoPrv = dtTmp.Rows(0)("acmNo")

            End If
        Else
            ' An empty original number clears both the stored top number and the previous acmNo
            ' shown on the page.
            TBAcmTopWordNum.ToolTip = ""
            TBAcmNoPrv.Text = ""
        End If

        If TBEmpName.Text = "" Then
            If strErr <> "" Then strErr &= vbNewLine
            intTmp1 += 1
            strErr &= CStr(intTmp1) & ".請輸入承辦人員。"
        End If

        strName = ""
        ' strName holds the trimmed subject so that an empty TBAcmMemo is filled from it instead
        ' of being an error. The memo error appears only when both are empty, or when TBAcmSubMemo
        ' is absent and the memo is blank.
        objM = FindControl("TBAcmSubMemo")
        If objM IsNot Nothing Then
            If objM.Text = "" Then
                If strErr <> "" Then strErr &= vbNewLine
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".請輸入事由(名稱)。"

            Else
                strName = Trim(objM.Text)
            End If
        End If

        objM = FindControl("TBAcmMemo")
        If objM IsNot Nothing AndAlso Trim(objM.Text) = "" Then
            If strName <> "" Then
                objM.Text = strName
            Else
                If strErr <> "" Then strErr &= vbNewLine
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".請輸入事由。"
            End If
        End If


        objM = FindControl("TBAcmRequireDate")
        If objM IsNot Nothing Then
            If objM.Text <> "" Then
                ' The requirement date is optional; when given, StrToDate returning "" is treated
                ' as a bad format.
                If StrToDate(objM.Text) = "" Then
                    If strErr <> "" Then strErr &= vbNewLine
                    intTmp1 += 1
                    strErr &= CStr(intTmp1) & ".需求日期格式不正確。(範例：99/01/01)"
                End If
            End If
        End If

        objCB = FindControl("CBDocFlag")
        objCB1 = FindControl("CBAcmActKind")
        ' Purchase lines are required only when both CBDocFlag and CBAcmActKind exist and are
        ' unchecked.
        If objCB IsNot Nothing AndAlso objCB.Checked = False AndAlso objCB1 IsNot Nothing AndAlso objCB1.Checked = False Then

            If objCtrl1 IsNot Nothing Then
                If objCtrl1.GetGrid2Cnt = 0 Then
                    If strErr <> "" Then strErr &= vbNewLine
                    intTmp1 += 1
                    strErr &= CStr(intTmp1) & ".請輸入請購資料。"
                Else
                    Dim intProdTotalMoney As Double = 0
                    Dim intPayVisaTotalMoney As Double = 0
                    ' Val turns non-numeric text into 0, so an unreadable total counts as zero.
                    ' Only one of three errors is reported: zero budget first, then zero purchase,
                    ' then a mismatch. For example, 1000 against 1000 passes, while 1000 against
                    ' 900 gives the not-equal message.
                    intProdTotalMoney = Val(objCtrl1.GetProdTotalMoney)
                    intPayVisaTotalMoney = Val(objCtrl2.GetVisaTotalMoney & "")

                    If intPayVisaTotalMoney = 0 Then
                        '預算金額不得為零
                        If strErr <> "" Then strErr &= vbNewLine
                        intTmp1 += 1
                        strErr &= CStr(intTmp1) & ".預算金額不得為零。"

                    ElseIf intProdTotalMoney = 0 Then
                        '請購金額不得為零
                        If strErr <> "" Then strErr &= vbNewLine
                        intTmp1 += 1
                        strErr &= CStr(intTmp1) & ".請購金額不得為零。"

                    ElseIf intProdTotalMoney <> intPayVisaTotalMoney Then
                        '預算金額與請購金額不相等
                        If strErr <> "" Then strErr &= vbNewLine
                        intTmp1 += 1
                        strErr &= CStr(intTmp1) & ".預算金額與請購金額不相等。"
                    End If
                End If
            End If
        End If

        '所帳日期格式
        Dim bolErr As Boolean = False
        If Trim(Me.TBAcmMarkDate.Text) <> "" Then
            If StrToDate(Me.TBAcmMarkDate.Text) Is Nothing Then
                If strErr <> "" Then strErr &= vbCrLf
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".請示日期日期格式錯誤。"
                bolErr = True
            End If
        End If

        '所帳日期不得小於鎖帳日期
        If bolErr = False AndAlso Trim(Me.TBAcmMarkDate.Text) <> "" Then
            Dim strTmp2 As String = StrToDate(Me.TBAcmMarkDate.Text)
            ' A date earlier than strLockDate is rejected, and the message shows the lock date.
            ' strLockDate must itself be a date that CDate can read.
            If CDate(strTmp2) < CDate(strLockDate) Then
                If strErr <> "" Then strErr &= vbCrLf
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".所帳日期為：" & strLockDate & "，請示日期無法小於鎖帳日期。"
            End If
        End If

        ' These checkbox changes happen even when validation fails: CBAcmPassFlag copies
        ' CBAccPassFlag, and a checked pass flag forces CBSecrearyFlag on.
        Me.CBAcmPassFlag.Checked = Me.CBAccPassFlag.Checked
        If Me.CBAccPassFlag.Checked OrElse Me.CBAcmPassFlag.Checked Then
            Me.CBSecrearyFlag.Checked = True
        End If


        ' Petty cash and automatic temporary payment cannot both be checked.
        objCB = FindControl("CBAllowanceFlag")
        If objCB IsNot Nothing AndAlso objCB.Checked Then
            objCB = FindControl("CBAutoTempPay")
            If objCB IsNot Nothing AndAlso objCB.Checked Then
                If strErr <> "" Then strErr &= vbCrLf
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".零用金不得逕行暫付，零用金如需借錢，請自行填寫零用金借款單。"

            End If

        End If


        objCB = FindControl("CBAcmReserveFlag")
        If objCB IsNot Nothing AndAlso objCB.Checked Then
            ' With the reserve flag set, any row this year whose acmReserveWordNum equals this
            ' record's word number means the reserve is already in use, so the record is locked.
            strTmp = " Select Count(*) From actMain Where acmYear=" & intDefYear & " And acmReserveWordNum=@acmReserveWordNum"
            Dim objCntPara As New DbClass.ParameterCollection
            objCntPara.Add(New SqlParameter("@acmReserveWordNum", TBAcmWordNum.Text))
            Dim intTmp As Integer = MsDbFun.GetDbVal(strTmp, objCntPara)
            If intTmp > 0 Then
                If strErr <> "" Then strErr &= vbCrLf
                intTmp1 += 1
                strErr &= CStr(intTmp1) & ".本筆資料已被支用，無法異動。"
            End If
        End If


        ' Only users whose level is above 2 are checked against review state. The lookup uses
        ' Val(TBAcmWordNum.ToolTip) as acmNo. PCnt counts pay-visa rows that point at this acmNo
        ' directly or as their previous number, and the product join is limited to acmNo1=0.
        If CDbl(Me.strDefUserLevel) > 2 Then
            strTmp = " Select MP.acmProdAssFlag, MP.acmProdAssDate, MP.acmProdAssUser  " & vbCrLf _
               & "           , M.acmPassFlag, M.acmPassDate, M.acmPassUser  " & vbCrLf _
               & "           , M.acmUnitPassFlag, M.acmUnitPassDate, M.acmUnitPassUser   " & vbCrLf _
               & "           , (Select count(*) From actPayVisa PVD Where PVD.acmYear=M.acmYear And (PVD.acmNo=M.acmNo Or PVD.acmNoPrv=M.acmNo)  ) As PCnt " & vbCrLf _
               & "            , M.acmAutoPrePayFlag " & vbCrLf _
               & "       From actMain M " & vbCrLf _
               & "               Left Join actMainProd MP On MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And MP.acmNo1=0  " & vbCrLf _
               & "           Where M.acmYear= " & intDefYear & " And M.acmNo=" & Val(TBAcmWordNum.ToolTip)
            dtTmp = GetDbTable(strTmp)

            If dtTmp.Rows.Count > 0 Then
                ' Each mode checks different flags. Mode "2" blocks only when payments exist and
                ' acmAutoPrePayFlag is 0. Mode "3" checks only the main pass flag, "5" adds the
                ' product review flag, and any other mode also adds the unit pass flag.
                Select Case strModFlag
                    Case "2"
                        If Val(dtTmp.Rows(0)("PCnt") & "") > 0 AndAlso Val(dtTmp.Rows(0)("acmAutoPrePayFlag") & "") = 0 Then
                            If strErr <> "" Then strErr &= vbNewLine
                            intTmp1 += 1
                            strErr &= CStr(intTmp1) & ".本筆簽證資料已報支，無法修改。"
                        End If

                    Case "3"
                        If dtTmp.Rows(0)("acmPassFlag") & "" = "1" Then
                            If strErr <> "" Then strErr &= vbCrLf
                            intTmp1 += 1
                            strErr &= CStr(intTmp1) & ".資料已被審核，無法變更。"
                        End If


                    Case "5"
                        If dtTmp.Rows(0)("acmPassFlag") & "" = "1" OrElse dtTmp.Rows(0)("acmProdAssFlag") & "" = "1" Then
                            If strErr <> "" Then strErr &= vbCrLf
                            intTmp1 += 1
                            strErr &= CStr(intTmp1) & ".資料已被審核，無法變更。"
                        End If

                    Case Else
                        If (dtTmp.Rows(0)("acmPassFlag") & "" = "1" OrElse dtTmp.Rows(0)("acmProdAssFlag") & "" = "1") _
                            OrElse dtTmp.Rows(0)("acmUnitPassFlag") & "" = "1" Then
                            If strErr <> "" Then strErr &= vbCrLf
                            intTmp1 += 1
                            strErr &= CStr(intTmp1) & ".資料已被審核，無法變更。"
                        End If
                End Select
            End If
        End If


        ' Callers test for the "OK" marker rather than an empty string.
        If strErr = "" Then strErr = "OK"

        Return strErr
    End Function


    ''' <summary>
    ''' Returns "Y" after a commit, or "N" after showing the error message and rolling back.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim conn As SqlConnection = ToolsFun.MsDbFun.NewConn
        conn.Open()
        Dim cmd As SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.Text

        Dim trans As System.Data.SqlClient.SqlTransaction
        ' The command carries the transaction, so the helpers that receive cmd, trans and conn
        ' work inside the same unit of work.
        trans = conn.BeginTransaction
        cmd.Connection = conn
        cmd.Transaction = trans
        Try


            ' The record key is the trimmed TBAcmWordNum.ToolTip. The main record is removed
            ' first, then each sub-control deletes its own data with the same transaction.
            DB.BaseSql.DAT.BaseAct.DeleteActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strLoginUserName, 0, , trans)
            If objCtrl1 IsNot Nothing Then objCtrl1.DeleteData(, trans)
            If objCtrl2 IsNot Nothing Then objCtrl2.DeleteData(, trans)
            If objCtrl3 IsNot Nothing Then objCtrl3.DeleteData(, trans)
            If objCtrl4 IsNot Nothing Then objCtrl4.DeleteData(, trans)
            If objCtrl5 IsNot Nothing Then objCtrl5.DeleteData(, trans)
            If objCtrl6 IsNot Nothing Then objCtrl6.DeleteData(, trans)
            If objCtrl7 IsNot Nothing Then objCtrl7.DeleteData(, trans)

            Dim CB1 As System.Web.UI.WebControls.CheckBox
            ' Auto-bid and auto-temp-pay cleanup run whenever the checkbox control exists on the
            ' page, whether or not it is checked.
            CB1 = FindControl("CBAutoBid")
            If CB1 IsNot Nothing Then
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmd, trans, conn)
            End If

            CB1 = FindControl("CBAutoTempPay")
            If CB1 IsNot Nothing Then
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, cmd, trans, conn)
            End If


            ' The reserve cleanup script is loaded from DeleteReserveData.txt with year, word
            ' number and acmNo as parameters. A load failure is swallowed, which leaves strSQL
            ' empty, so the step is skipped.
            CB1 = FindControl("CBAcmReserveFlag")
            If CB1 IsNot Nothing Then
                Dim objDbPara As New DbClass.ParameterCollection
                Dim sp As New SqlParameter
                With sp
                    .ParameterName = "@acmYear"
                    .Value = intDefYear
                End With
                objDbPara.Add(sp)

                sp = New SqlParameter
                With sp
                    .ParameterName = "@acmWordNum"
                    .Value = Me.TBAcmWordNum.Text
                End With
                objDbPara.Add(sp)

                sp = New SqlParameter
                With sp
                    .ParameterName = "@acmNo"
                    .Value = Val(Me.TBAcmWordNum.ToolTip)
                End With
                objDbPara.Add(sp)

                Dim strSQL As String = ""
                Try
                    strSQL = GetSQLTxt("DeleteReserveData.txt", objDbPara)
                Catch ex As Exception

                End Try


                If strSQL <> "" Then
                    ToolsFun.MsDbFun.GetDbExec(strSQL, objDbPara, Nothing, trans)
                End If
            End If

            Dim objM As System.Web.UI.WebControls.TextBox
            ' When this record draws on a reserve, ChkReserveMoney.txt is loaded. Here a load
            ' failure is rethrown, so the whole delete rolls back.
            objM = FindControl("TBAcmReserveWordNum")
            If objM IsNot Nothing Then
                If objM.Text <> "" Then
                    Dim objDbPara As New DbClass.ParameterCollection
                    Dim sp As New SqlParameter
                    With sp
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    objDbPara.Add(sp)

                    sp = New SqlParameter
                    With sp
                        .ParameterName = "@acmWordNum"
                        .Value = Me.TBAcmReserveWordNum.Text
                    End With
                    objDbPara.Add(sp)

                    sp = New SqlParameter
                    With sp
                        .ParameterName = "@acmNo"
                        .Value = Val(Me.TBAcmWordNum.ToolTip)
                    End With
                    objDbPara.Add(sp)

                    Dim strSQL As String = ""
                    Try
                        strSQL = GetSQLTxt("ChkReserveMoney.txt", objDbPara)
                    Catch ex As Exception
                        Throw

                    End Try

                    Dim dtTmp3 As System.Data.DataTable
                    If strSQL <> "" Then
                        dtTmp3 = ToolsFun.MsDbFun.GetDbTable(strSQL, objDbPara, Nothing, trans)
                    End If

                    ' The filter keeps rows with a positive reserved amount but negative money
                    ' left. Each row adds a line naming its plan, account and outlay codes, and
                    ' throwing aborts the transaction so nothing is committed.
                    dtTmp3.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    Dim intCnt As Integer

                    Dim strErr As String
                    If dtTmp3.DefaultView.Count > 0 Then
                        For intCnt = 0 To dtTmp3.DefaultView.Count - 1
                            If strErr <> "" Then strErr &= vbNewLine
                            strErr &= "計畫代碼：" & dtTmp3.DefaultView(intCnt)("acvBizCode") & ";會計科目：" & dtTmp3.DefaultView(intCnt)("acvPlanCode") & ";用途別：" & dtTmp3.DefaultView(intCnt)("acvOutlayCode") & " 超出當初所預框的金額"

                        Next
                        Throw New Exception(strErr)
                    End If

                    Try
                        ' The same script text is loaded again, with errors swallowed, and
                        ' executed inside the transaction when it is non-empty.
                        strSQL = GetSQLTxt("ChkReserveMoney.txt", objDbPara)
                    Catch ex As Exception

                    End Try


                    If strSQL <> "" Then
                        ToolsFun.MsDbFun.GetDbExec(strSQL, objDbPara, Nothing, trans)
                    End If
                End If
            End If


            ' The commit is reached only when every step above finished without an exception.
            trans.Commit()

            Return "Y"

        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            trans.Rollback()
            Return "N"

        Finally
            ' The command and connection are released on both the success path and the rollback
            ' path.
            cmd.Dispose()
            conn.Close()
            conn.Dispose()

        End Try

    End Function


End Class
