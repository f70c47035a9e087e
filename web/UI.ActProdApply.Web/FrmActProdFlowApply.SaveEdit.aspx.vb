' Saves the edited header of an application form, with all its dependent sections, inside one SQL
' transaction. UpdateEditData reads values from the page's controls and passes them to
' BaseAct.EditActMainData. Many controls are found with FindControl, so an absent control just
' leaves a default. It then has each present sub-control save, rebuilds the auto-bid and
' auto-temp-payment rows, handles reserve-fund data, runs a budget check over visa rows taken
' before and after the writes, saves uploaded files and commits. Only after the commit does it run
' the approval step picked by strModFlag and then UpdateAcmReadyFlag.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.DbClass
Imports ToolsFun.Base64

Imports DB.BaseSql.DAT
Imports DB.ActComFun.DAT
Imports DB.Base.BIZ
Imports DB.AttItems.DAT

Imports BL.Act.WS
Imports BL.ActFun.Biz
Imports TM.Controller

Imports Sys.BusinessLayer.Info

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region "儲存單頭資料"

#Region "儲存單頭資料"
    ''' <summary>
    ''' Returns "Y" when the whole save, including the post-commit steps, finishes. Returns "N"
    ''' after showing the exception message to the user.
    ''' </summary>
    Private Function UpdateEditData() As String

        Dim cntSqlTran As SqlClient.SqlConnection
        Dim cmdSqlTran As SqlClient.SqlCommand
        Dim tranSql As SqlClient.SqlTransaction

        ' One connection and one transaction carry every write below, so a failure anywhere before
        ' the commit undoes the header and every section together.
        cntSqlTran = NewConn(Nothing, Nothing)
        cntSqlTran.Open()
        cmdSqlTran = cntSqlTran.CreateCommand()
        cmdSqlTran.CommandType = CommandType.Text
        tranSql = cntSqlTran.BeginTransaction
        cmdSqlTran.Connection = cntSqlTran
        ' SqlClient refuses to run a command on a connection with a pending transaction unless the
        ' command carries that transaction, so this binding is needed before cmdSqlTran is handed
        ' to helpers.
        cmdSqlTran.Transaction = tranSql

        Try

            Dim strAcmMarkDay As String
            ' The converted date goes back into TBAcmMarkDate through BaseBiz.WDateToCDate, so the
            ' box shows the converted form even if the save later fails.
            strAcmMarkDay = StrToDate(TBAcmMarkDate.Text, 0)
            TBAcmMarkDate.Text = BaseBiz.WDateToCDate(strAcmMarkDay)

            Dim strStaffDepCode As String
            Dim intOulYear As Integer
            Dim intOulMonth As Integer

            Dim strShowMsg As String = ""
            ' When strShowDDLOulYear is "1", the outlay year and month are both forced to 1.
            ' Otherwise BaseBiz.GetAccountDate works them out from the mark date and
            ' intDefYear/intDefMonth.
            If strShowDDLOulYear = "1" Then
                intOulYear = 1
                intOulMonth = 1
                strShowMsg = "1"
            Else
                BaseBiz.GetAccountDate(strAcmMarkDay, intDefYear, intDefMonth, intOulYear, intOulMonth, Nothing)
            End If

            strStaffDepCode = objCtrl2.GetBgtDep
            '' 判斷AcmUnitPassFlag
            Dim strSDepCode As String = ""
            Dim strSDepWPCName As String = ""

            ' The tooltip holds a code and a name joined by a full-width bar. IndexOf > 0 needs at
            ' least one character before the bar, so "A01｜Name" gives "A01" and "Name", while a
            ' tooltip with no bar, or one starting with it, leaves both values empty.
            If (CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0) Then
                strSDepCode = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                strSDepWPCName = CBAcmUnitPassFlag.ToolTip.Split("｜")(1)
            End If

            Dim strAcmOulDate As String


            ' The year part is intDefYear plus 1911, followed by the outlay year and month with no
            ' zero padding. For example, intDefYear 112, intOulYear 3 and intOulMonth 7 give
            ' "2023/3/7".
            strAcmOulDate = CStr(intDefYear + 1911) & "/" & intOulYear & "/" & intOulMonth
            Dim strPayName As String
            Dim objTB As TextBox
            ' TBPayName takes priority and objCtrl1.GetAcmProdFac is the fallback. If neither
            ' exists, strPayName stays Nothing.
            objTB = FindControl("TBPayName")
            If Not (objTB Is Nothing) Then
                strPayName = objTB.Text
            Else
                If Not (objCtrl1 Is Nothing) Then
                    strPayName = objCtrl1.GetAcmProdFac
                End If
            End If


            Dim strPost As String
            Dim objDDL As DropDownList
            ' strPost stays Nothing when DDLStaffName is absent.
            objDDL = FindControl("DDLStaffName")
            If Not (objDDL Is Nothing) Then
                strPost = objDDL.SelectedValue
            End If

            Dim strAcmEPayment As String = ""
            Dim strAcmAutoTempPay As String = ""
            Dim strAcmAutoBid As String = ""
            Dim strAcmDepCode As String = ""
            Dim strAcmVisaKind As String = ""
            Dim strAcmProdMethod As String = ""
            Dim strAcmMemo As String = ""
            Dim strAcmSubMemo As String = ""
            Dim strAcmWPCCode As String = ""
            Dim strAllowanceFlag As String = ""
            Dim strAcmDocFlag As String = ""
            Dim strAcmSeparateFlag As String = ""

            Dim objChk As CheckBox
            ' Each flag is stored as "1" or "0". A missing checkbox leaves the flag as "" rather
            ' than "0", and that empty value is what reaches EditActMainData.
            objChk = FindControl("CBEPayment")
            If Not (objChk Is Nothing) Then
                strAcmEPayment = IIf(objChk.Checked, "1", "0")
            End If
            objChk = FindControl("CBAutoBid")
            If Not (objChk Is Nothing) Then
                strAcmAutoBid = IIf(objChk.Checked, "1", "0")
            End If
            objChk = FindControl("CBAutoTempPay")
            If Not (objChk Is Nothing) Then
                strAcmAutoTempPay = IIf(objChk.Checked, "1", "0")
            End If
            objChk = FindControl("CBAllowanceFlag")
            If Not (objChk Is Nothing) Then
                strAllowanceFlag = IIf(objChk.Checked, "1", "0")
            End If
            objChk = FindControl("CBDocFlag")
            If Not (objChk Is Nothing) Then
                strAcmDocFlag = IIf(objChk.Checked, "1", "0")
            End If
            ' CBAcmActKind is read through MyWebTools.ObjCtrlTool.GetCtrlVal rather than
            ' FindControl, so it always gets "1" or "0".
            Dim strAcmActKind As String = IIf(MyWebTools.ObjCtrlTool.GetCtrlVal("CBAcmActKind") = True, "1", "0")

            objChk = FindControl("CBSeparateFlag")
            If Not (objChk Is Nothing) Then
                strAcmSeparateFlag = IIf(objChk.Checked, "1", "0")
            End If


            '作業費科目代碼
            objDDL = FindControl("DDLAcmProdDepCode")
            If Not (objDDL Is Nothing) Then
                ' A value of the form "code:dep" is split in two. For example, "5101:A20" gives
                ' WPC code "5101" and dep code "A20". A value with no colon, or one starting with
                ' a colon, becomes the dep code whole and leaves the WPC code "".
                If objDDL.SelectedValue.IndexOf(":") > 0 Then
                    strAcmWPCCode = objDDL.SelectedValue.Split(":")(0)
                    strAcmDepCode = objDDL.SelectedValue.Split(":")(1)
                Else
                    strAcmDepCode = objDDL.SelectedValue
                End If
            End If

            objDDL = FindControl("DDLAcmVisaKind")
            If Not (objDDL Is Nothing) Then
                strAcmVisaKind = objDDL.SelectedValue
            End If

            objDDL = FindControl("DDLAcmProdMethod")
            If Not (objDDL Is Nothing) Then
                strAcmProdMethod = objDDL.SelectedValue
            End If

            objTB = FindControl("TBAcmMemo")
            If Not (objTB Is Nothing) Then
                strAcmMemo = objTB.Text
            End If

            objTB = FindControl("TBAcmSubMemo")
            If Not (objTB Is Nothing) Then
                strAcmSubMemo = objTB.Text
            End If

            Dim intAcpPayHour As Integer = 0
            Dim strAcpReturnDate As String = ""
            ' This starts as Nothing, not "", so an absent TBAcpPrePayDate passes Nothing to the
            ' save.
            Dim strAcpPrePayDate As String = Nothing

            objTB = FindControl("TBAcpPayHour")
            If Not (objTB Is Nothing) Then
                ' Val parses the leading numeric part, so "12h" gives 12 and "" gives 0. The
                ' Double is then rounded to Integer with banker's rounding, so "7.5" gives 8 and
                ' "6.5" gives 6.
                intAcpPayHour = Val(objTB.Text)
            End If

            objTB = FindControl("TBAcpReturnDate")
            If Not (objTB Is Nothing) Then
                strAcpReturnDate = objTB.Text
            End If

            objTB = FindControl("TBAcpPrePayDate")
            If Not (objTB Is Nothing) Then
                strAcpPrePayDate = objTB.Text
            End If

            Dim strRequireDepCode As String = ""
            Dim strRequireUserName As String = ""
            Dim strAcmRequireDate As String = ""

            objDDL = FindControl("DDLRequireDep")
            If Not (objDDL Is Nothing) Then
                strRequireDepCode = objDDL.SelectedValue
            End If
            objTB = FindControl("TBRequireUserName")
            If Not (objTB Is Nothing) Then
                strRequireUserName = objTB.Text
            End If
            objTB = FindControl("TBAcmRequireDate")
            If Not (objTB Is Nothing) Then
                strAcmRequireDate = objTB.Text
            End If

            Dim strAccPassFlag As String = IIf(CBAccPassFlag.Checked = True, "1", "0")
            Dim strAcmPassFlag As String = IIf(CBAcmPassFlag.Checked = True, "1", "0")

            Dim strCateGrpFlag As String = ""

            objTB = FindControl("TBCateGrpFlag")

            If Not (objTB Is Nothing) Then
                strCateGrpFlag = Trim(objTB.Text)
            End If

            ' A missing or blank TBCateGrpFlag falls back to the page-level strCateGrpFlag field.
            If strCateGrpFlag = "" Then
                strCateGrpFlag = Me.strCateGrpFlag
            End If

            Dim strAcmSelfProdFlag As String = ""

            objChk = FindControl("CBSelfProdFlag")

            If Not (objChk Is Nothing) Then
                strAcmSelfProdFlag = IIf(objChk.Checked = True, "1", "0")
            End If

            Dim strAcmReserveFlag As String

            '保留款請款單 / 正常流程請款單
            objChk = FindControl("CBAcmReserveFlag")
            If Not (objChk Is Nothing) Then
                strAcmReserveFlag = IIf(objChk.Checked, "1", "0")
            End If


            Dim strAcmReserveWordNum As String

            objTB = FindControl("TBAcmReserveWordNum")
            If Not (objTB Is Nothing) Then
                strAcmReserveWordNum = objTB.Text
            End If

            Dim strEmpMail As String = ""
            objTB = FindControl("txtAcmExt")
            If Not (objTB Is Nothing) Then strEmpMail = objTB.Text

            Dim objFUM As Sys.FileUploadManager.ServerControl.FileUploadManagerX
            objFUM = FindControl("FileUploadManagerX1")

            Dim strFUMKey As String

            If Not objFUM Is Nothing Then
                strFUMKey = objFUM.Key
            End If

            Dim strAcmDocNo As String
            objDDL = FindControl("DDLAcmFormName")

            ' A document number is taken only when strAcmDocFlag is exactly "0". If CBDocFlag is
            ' checked, or absent (flag ""), strAcmDocNo is set to "".
            If strAcmDocFlag = "0" Then '非發包單
                If Not objDDL Is Nothing Then
                    strAcmDocNo = objDDL.SelectedValue
                End If
            Else
                strAcmDocNo = ""
            End If

            Dim strAcmAddInMisFlag As String
            objChk = FindControl("CBAcmAddInMisFlag")
            If Not (objChk Is Nothing) Then
                strAcmAddInMisFlag = IIf(objChk.Checked, "1", "0")
            End If


            Dim strAcmUnitPassFlag As String = IIf(CBAcmUnitPassFlag.Checked, "1", "0")

            ' In mode "5" the unit pass flag is always saved as "0", whatever the checkbox shows.
            If strModFlag = "5" Then
                strAcmUnitPassFlag = "0"
            End If

            ' This snapshots the case's visa rows before any write, read inside the transaction.
            ' It is merged later with the post-save snapshot so the budget check covers both the
            ' old rows and the new ones.
            Dim dtSumAccount1 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), cntSqlTran, tranSql)


            Dim strAcmMoney As String


            ' When strCheckModFlag is "9", the amount comes from TBAcmMoney1 instead of
            ' TBAcmMoney.
            If strCheckModFlag = "9" Then
                strAcmMoney = TBAcmMoney1.Text
            Else
                strAcmMoney = TBAcmMoney.Text
            End If


            Dim strEmpName As String

            objDDL = FindControl("DDLStaffName")
            If Not objDDL Is Nothing Then
                ' Split() with no argument splits on whitespace, and the second token becomes the
                ' name: "E001 Name" gives "Name". A one-token item leaves strEmpName as Nothing.
                ' TBEmpName is used only when the dropdown is absent.
                Dim arrEmpName As String() = objDDL.SelectedItem.Text.Split()

                If arrEmpName.Length > 1 Then
                    strEmpName = arrEmpName(1)
                End If

            Else
                strEmpName = TBEmpName.Text
            End If


            Dim strBPMAccount As String
            Dim strBPMName As String

            objDDL = FindControl("DDLBPMAccount")
            If Not objDDL Is Nothing Then
                strBPMAccount = objDDL.SelectedItem.Value
            End If

            objDDL = FindControl("DDLBPMAccount")
            If Not objDDL Is Nothing Then
                strBPMName = objDDL.SelectedItem.Text
            End If

            ' The BPM name is cleared when the selected value is empty, so the text of an
            ' empty-value item is not stored as a name.
            If strBPMAccount = "" Then
                strBPMName = ""
            End If


            ' The staff dep code from objCtrl2 is passed only when it differs from the selected
            ' work dep, and Nothing otherwise. The amount has its commas stripped before Val, so
            ' "1,234.5" gives 1234.5. TBAcmTopWordNum.Text fills two argument slots, and tranSql
            ' ties the header update to the shared transaction.
            BaseAct.EditActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefKidNum, intOulYear, intOulMonth, strAcmOulDate, _
                            Nothing, 0, 0, 0, IIf(strStaffDepCode = DDLWorkDep.SelectedValue, Nothing, strStaffDepCode), Nothing, Nothing, TBAcmWordNum.Text, 0, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, _
                            strAcmMarkDay, strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing, strEmpName, _
                             Nothing, Nothing, _
                             Nothing, _
                             Nothing, _
                             Nothing, _
                             Nothing, Val(Replace(strAcmMoney, ",", "")), strAcmMemo, strAcmSubMemo, 0, Nothing, 0, strAcmDocFlag, strAllowanceFlag, strAcmSeparateFlag, _
                            strPayName, 0, Nothing, Nothing, Nothing, CStr(Now), strLoginUserName, strAcmPassFlag, Nothing, Nothing, strLoginUserName, Nothing, Nothing, Nothing, _
                            0, Nothing, strPost, strAcmUnitPassFlag, Nothing, strSDepWPCName, _
                            strSDepCode, -1, Nothing, tranSql, Nothing, strAcmEPayment, _
                            strAcmAutoTempPay, Nothing, strAcmDepCode, strAcmVisaKind, strAcmProdMethod, _
                            Strings.Format(Now, "yyyy/MM/dd HH:m:ss"), _
                            strAcmAutoBid, intAcpPayHour, strAcpReturnDate, _
                            strAcmWPCCode, strAcpPrePayDate, _
                            strRequireDepCode, strRequireUserName, _
                            strCateGrpFlag, strAcmRequireDate, _
                            strAcmSelfProdFlag, strAcmReserveFlag, strAcmReserveWordNum, strAcmActKind, Nothing, strEmpMail, strFUMKey, _
                            strAcmDocNo, _
                            strAcmAddInMisFlag, strBPMAccount, strBPMName)

            '計畫書
            If Not (objCtrl1 Is Nothing) Then
                ' Each sub-control saves with the same transaction, so an exception from any of
                ' them rolls back the header written above.
                objCtrl1.SaveData(Nothing, tranSql)
            End If


            'Visa資料
            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(Nothing, tranSql)
            End If
            '獎項資料
            If Not (objCtrl3 Is Nothing) Then
                objCtrl3.SaveData(Nothing, tranSql)
            End If

            '發票資料
            If Not (objCtrl4 Is Nothing) Then
                objCtrl4.SaveData(, tranSql)
            End If
            '預定行程
            If Not (objCtrl5 Is Nothing) Then
                objCtrl5.SaveData(, tranSql)
            End If
            '後續送帶
            If Not (objCtrl6 Is Nothing) Then
                objCtrl6.SaveData(, tranSql)
            End If
            '上傳資料
            If Not (objCtrl7 Is Nothing) Then
                objCtrl7.SaveData(, tranSql)
            End If

            ' This runs after every sub-control has saved, so it works on their rows as they now
            ' stand inside the transaction.
            DB.ActComFun.DAT.CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cmdSqlTran, cntSqlTran, tranSql)


            Dim intAutoSetNo As Integer = 0

            ' The delete runs whenever CBAutoBid exists, so unchecking the box removes the earlier
            ' auto-bid rows. Rows are added back only when it is checked, and intAutoSetNo records
            ' that for the temp-payment step below.
            objChk = FindControl("CBAutoBid")
            If Not (objChk Is Nothing) Then

                '設定自動設定編列資料

                '先刪除原有的資料
                BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmdSqlTran, tranSql, cntSqlTran)

                If objChk.Checked Then
                    '新增現在的資料
                    BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmdSqlTran, tranSql, cntSqlTran)
                    intAutoSetNo = 1
                End If
            End If


            objChk = FindControl("CBAutoTempPay")
            If Not (objChk Is Nothing) Then
                '設定自動設定暫付款資料
                '先刪除原有的資料
                BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, cmdSqlTran, tranSql, cntSqlTran)

                ' The auto-bid result is passed on. Example: with both boxes checked,
                ' SaveAutoTempPay receives 1 and 1; with only this box checked, it receives 0 and
                ' 0. As above, the old rows are deleted whenever the checkbox exists.
                If objChk.Checked Then
                    '新增現在的資料

                    BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, intAutoSetNo, IIf(intAutoSetNo > 0, 1, 0), 1, _
                        cmdSqlTran, tranSql, cntSqlTran)

                End If
            End If

            '保留款請款單
            Dim strSql As String
            Dim cont As SqlParameter
            Dim CollParam As ParameterCollection


            objChk = FindControl("CBAcmReserveFlag")

            If Not (objChk Is Nothing) Then
                ' The checkbox's ToolTip, not its Checked state, decides whether reserve data is
                ' inserted: it must parse to 1. @acmWordNum takes the visible word number, and
                ' @acmNo takes the numeric number held in the ToolTip.
                If Val(objChk.ToolTip) = 1 Then
                    '包含保留款
                    CollParam = New ParameterCollection()
                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    CollParam.Add(cont)

                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmWordNum.Text
                    End With
                    CollParam.Add(cont)

                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    CollParam.Add(cont)

                    strSql = ""
                    Try
                        ' If the script cannot be loaded, the exception is swallowed and strSql
                        ' stays "", so the insert is skipped and the save carries on.
                        strSql = GetSQLTxt("InsertReserveData.txt", CollParam, Nothing)
                    Catch ex As Exception

                    End Try

                    If strSql <> "" Then
                        GetDbExec(strSql, CollParam, Nothing, tranSql, -1)
                    End If

                End If
            End If

            objTB = FindControl("TBAcmReserveWordNum")

            If Not (objTB Is Nothing) Then
                ' Any non-blank reserve word number triggers the remaining-amount check. Here
                ' @acmWordNum is the reserve form's number, while @acmNo is still this form's
                ' number.
                If objTB.Text <> "" Then
                    '1.檢查可編列金額
                    CollParam = New ParameterCollection()
                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    CollParam.Add(cont)

                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmReserveWordNum.Text
                    End With
                    CollParam.Add(cont)

                    cont = New SqlParameter
                    With cont
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    CollParam.Add(cont)

                    strSql = ""
                    Try
                        strSql = GetSQLTxt("ChkReserveMoney.txt", CollParam, Nothing)
                    Catch ex As Exception
                        ' Unlike the insert above, a load failure here is rethrown, which ends the
                        ' whole save in the outer Catch and rolls it back.
                        Throw

                    End Try

                    Dim tblCheckData As DataTable
                    Dim strErrMsg As String

                    If strSql <> "" Then
                        tblCheckData = GetDbTable(strSql, CollParam, Nothing, tranSql, -1)
                    End If

                    ' Only rows with a positive reserve and a negative remaining amount count as
                    ' violations. Each one adds a line naming its plan, account and use codes, and
                    ' throwing the joined message rolls back everything saved so far.
                    tblCheckData.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "

                    If tblCheckData.DefaultView.Count > 0 Then
                        Dim intCount As Integer
                        For intCount = 0 To tblCheckData.DefaultView.Count - 1
                            If strErrMsg <> "" Then
                                strErrMsg = strErrMsg & vbNewLine
                            End If
                            strErrMsg &= "計畫代碼：" & tblCheckData.DefaultView(intCount)("acvBizCode") & _
                                ";會計科目：" & tblCheckData.DefaultView(intCount)("acvPlanCode") & _
                                ";用途別：" & tblCheckData.DefaultView(intCount)("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        Throw New Exception(strErrMsg)
                    Else
                        ' With no violations, the same script is fetched again and run through
                        ' GetDbExec inside the transaction. A load failure at this point is
                        ' swallowed and the execution is skipped.
                        Try
                            strSql = GetSQLTxt("ChkReserveMoney.txt", CollParam, Nothing)
                        Catch ex As Exception

                        End Try

                        If strSql <> "" Then
                            GetDbExec(strSql, CollParam, Nothing, tranSql, -1)
                        End If

                    End If


                End If
            End If


            '檢查此案所有未請款的Visa單是否超出編列金額

            Dim dtSumAccount2 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), cntSqlTran, tranSql)


            ' The before and after tables are merged, then reduced by GetDistinctDT so rows common
            ' to both are checked once. Any exception from CheckOverBudget reaches the outer Catch
            ' before the commit and undoes every write.
            dtSumAccount1.Merge(dtSumAccount2)
            dtSumAccount1 = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(dtSumAccount1)
            BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(dtSumAccount1, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.Visa, cntSqlTran, Nothing, tranSql)


            If Not objFUM Is Nothing Then
                ' Uploaded files are saved last inside the transaction, stamped with the session
                ' user's name and number.
                Dim objFUMData As New Sys.FileUploadManager.FileUploadManagerData
                objFUMData.CreateUserName = SysSessions.default_UserName
                objFUMData.CreateUserNo = SysSessions.default_UserSysNo

                objFUM.Save(objFUMData, tranSql)
            End If

            ' Everything after this line runs outside the transaction. A failure in the approval
            ' steps or in UpdateAcmReadyFlag leaves the data saved but still returns "N".
            tranSql.Commit()

            '進行主管檢查
            If strModFlag = "2" Then
                ' Mode "2" runs AccPassProcess and mode "3" runs SecPassProcess. Mode "5" runs
                ' DepPassProcess only when CheckAutoDepPassByDepUser returns 0. Any other mode
                ' runs no approval step.
                AccPassProcess()
            ElseIf strModFlag = "3" Then
                SecPassProcess()
            ElseIf strModFlag = "5" Then
                Dim strAutoDepPassFlag As Integer
                strAutoDepPassFlag = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefDepNo, Nothing, Nothing)
                If strAutoDepPassFlag = 0 Then
                    '自動寄發主管
                    DepPassProcess()
                End If
            End If

            ' This runs for every mode once the commit has succeeded.
            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            ' After a commit or rollback, SqlTransaction.Connection becomes Nothing. This test
            ' therefore skips the rollback for failures that happen after the commit.
            If tranSql.Connection IsNot Nothing Then tranSql.Rollback()
            Return "N"

        Finally
            ' The Finally block closes and disposes the command and connection on success and
            ' failure alike.
            cmdSqlTran.Dispose()
            cntSqlTran.Close()
            cntSqlTran.Dispose()
        End Try

    End Function
#End Region

#End Region

End Class
