' Saves the edited application record in one SQL transaction and reports the outcome as "Y" or
' "N". Values come from page controls, and most are looked up by ID with FindControl, so a missing
' control leaves an empty or zero default instead of failing. The main record is written first
' through BaseAct.EditActMainData, then each sub-control that exists (objCtrl1 to objCtrl7) saves
' with the same transaction, and the auto-bid, temporary-pay and reserve rows are refreshed. After
' the commit, strModFlag picks an approval step, and UpdateAcmReadyFlag runs last.
Imports System.Web.UI.WebControls
Imports ToolsFun.WebDateFun
Imports ToolsFun.CtrlFun
Imports ToolsFun.WebMsgFun
Imports DB.BaseSql.DAT
Imports DB.ActComFun.DAT
Imports DB.ActComFun.BIZ
Imports DB.sysMenu.DAT
Imports BL.ActFun.Biz
Imports DB.SystemData.DAT
Imports DB.DbSum.DAT
Imports ToolsFun.MsDbFun
Imports ToolsFun.DbClass
Imports DB.LSBAct.DAT
Imports BL.Act.WS
Imports MyClassLibrary
Imports BL.ActBudgetCheck
Imports BL.ActBudgetCheck.Biz
Imports MyWebTools.ObjCtrlTool
Imports MyExtensionsTools
Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page




    ''' <summary>
    ''' Opens its own connection and transaction, so every write before the Commit below succeeds or
    ''' fails together. Any exception shows its message, rolls back if possible and returns "N". The
    ''' connection is always closed in Finally.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()

        Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
        cmd.CommandType = CommandType.Text
        ' The same transaction is given to cmd and passed to every save call below, so all of them
        ' join one unit of work on this connection.
        Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = tran

        Try

            Dim strDefDocDate As String = StrToDate(TBAcmMarkDate.Text, 0)
            Dim strAccYear As String = ""
            Dim intAcmMonth, intAccMonth As Integer
            ' When strShowDDLOulYear is "1", both months are fixed at 1 and GetAccountDate is not
            ' called. Otherwise GetAccountDate gets TBAcmMarkDate.Text together with intDefYear
            ' and intDefMonth to derive intAcmMonth and intAccMonth.
            If strShowDDLOulYear = "1" Then
                intAcmMonth = 1
                intAccMonth = 1
                strAccYear = "1"
            Else
                DB.Base.BIZ.BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intAcmMonth, intAccMonth, Nothing)
            End If

            ' strCtrlBgtDep comes from objCtrl2, which is used here without a Nothing check. The
            ' save calls further down do check objCtrl2 for Nothing.
            Dim strCtrlBgtDep, strBgtDep, strBgtUnit As String
            strCtrlBgtDep = objCtrl2.GetBgtDep
            strBgtDep = ""
            strBgtUnit = ""
            ' The ToolTip holds department and unit split by a full-width vertical bar: "A｜B"
            ' gives strBgtDep "A" and strBgtUnit "B". The test is "> 0", so a bar at position 0 or
            ' no bar at all leaves both empty.
            If CBAcmUnitPassFlag.ToolTip.IndexOf("｜") > 0 Then
                strBgtDep = CBAcmUnitPassFlag.ToolTip.Split("｜")(0)
                strBgtUnit = CBAcmUnitPassFlag.ToolTip.Split("｜")(1)
            End If
            Dim strAcmMarkDate As String
            Dim strPayName As String
            ' Numeric addition runs before string concatenation. For example, intDefYear 112 with
            ' months 3 and 5 gives "2023/3/5".
            strAcmMarkDate = intDefYear + 1911 & "/" & intAcmMonth & "/" & intAccMonth

            Dim objTmp As TextBox
            Dim objTmpDDL As DropDownList
            ' If there is no TBPayName control on the page, the payee name comes from objCtrl1
            ' instead.
            objTmp = FindControl("TBPayName")
            If objTmp IsNot Nothing Then
                strPayName = objTmp.Text
            Else
                strPayName = objCtrl1.GetAcmProdFac
            End If

            objTmpDDL = FindControl("DDLStaffName")
            Dim strAccUserNo As String
            If objTmpDDL IsNot Nothing Then
                strAccUserNo = objTmpDDL.SelectedValue
            End If

            Dim strEPayment As String = ""
            Dim strAutoTempPay As String = ""
            Dim strAutoBid As String = ""
            Dim strAllowanceFlag As String = ""
            Dim strSeparateFlag As String = ""
            Dim strAcmDepCode As String = ""
            Dim strAcmDepName As String = ""
            Dim strAcmVisaKind As String = ""
            Dim strAcmProdMethod As String = ""
            Dim strAcmMemo As String = ""
            Dim strAcmSubMemo As String = ""


            ' Each checkbox flag becomes "1" or "0" when its control exists and stays "" when it
            ' is absent, and that value is passed on unchanged.
            Dim objTmpCB As CheckBox
            objTmpCB = FindControl("CBEPayment")
            If objTmpCB IsNot Nothing Then
                strEPayment = IIf(objTmpCB.Checked, "1", "0")
            End If
            objTmpCB = FindControl("CBAutoBid")
            If objTmpCB IsNot Nothing Then
                strAutoBid = IIf(objTmpCB.Checked, "1", "0")
            End If
            objTmpCB = FindControl("CBAutoTempPay")
            If objTmpCB IsNot Nothing Then
                strAutoTempPay = IIf(objTmpCB.Checked, "1", "0")
            End If

            objTmpCB = FindControl("CBAllowanceFlag")
            If objTmpCB IsNot Nothing Then
                strAllowanceFlag = IIf(objTmpCB.Checked, "1", "0")
            End If

            Dim strDocFlag As String = ""
            objTmpCB = FindControl("CBDocFlag")
            If objTmpCB IsNot Nothing Then
                strDocFlag = IIf(objTmpCB.Checked, "1", "0")
            End If

            Dim strAcmActKind As String = IIf(GetCtrlVal("CBAcmActKind") = True, "1", "0")

            objTmpCB = FindControl("CBSeparateFlag")
            If objTmpCB IsNot Nothing Then
                strSeparateFlag = IIf(objTmpCB.Checked, "1", "0")
            End If
            objTmpDDL = FindControl("DDLAcmProdDepCode")
            If objTmpDDL IsNot Nothing Then
                ' A value such as "Name:Code" is split with the name first and the code second. A
                ' value without a colon after position 0 is taken whole as the code.
                If objTmpDDL.SelectedValue.IndexOf(":") > 0 Then
                    strAcmDepName = objTmpDDL.SelectedValue.Split(":")(0)
                    strAcmDepCode = objTmpDDL.SelectedValue.Split(":")(1)
                Else
                    strAcmDepCode = objTmpDDL.SelectedValue
                End If
            End If

            objTmpDDL = FindControl("DDLAcmVisaKind")
            If objTmpDDL IsNot Nothing Then
                strAcmVisaKind = objTmpDDL.SelectedValue
            End If
            objTmpDDL = FindControl("DDLAcmProdMethod")
            If objTmpDDL IsNot Nothing Then
                strAcmProdMethod = objTmpDDL.SelectedValue
            End If

            objTmp = FindControl("TBAcmMemo")
            If objTmp IsNot Nothing Then
                strAcmMemo = objTmp.Text
            End If

            objTmp = FindControl("TBAcmSubMemo")
            If objTmp IsNot Nothing Then
                strAcmSubMemo = objTmp.Text
            End If

            Dim intAcpPayHour As Integer = 0
            Dim strAcpReturnDate As String = ""
            Dim strAcpPrePayDate As String = Nothing

            objTmp = FindControl("TBAcpPayHour")
            If objTmp IsNot Nothing Then
                ' Val reads the leading number, so "12abc" gives 12 and non-numeric text gives 0,
                ' instead of throwing.
                intAcpPayHour = Val(objTmp.Text)
            End If
            objTmp = FindControl("TBAcpReturnDate")
            If objTmp IsNot Nothing Then
                strAcpReturnDate = objTmp.Text
            End If
            objTmp = FindControl("TBAcpPrePayDate")
            If objTmp IsNot Nothing Then
                strAcpPrePayDate = objTmp.Text
            End If
            Dim strAcmRequireFac As String = ""
            Dim strRequireUserName As String = ""
            Dim strAcmRequireDate As String = ""
            objTmpDDL = FindControl("DDLRequireDep")
            If objTmpDDL IsNot Nothing Then
                strAcmRequireFac = objTmpDDL.SelectedValue
            End If

            objTmp = FindControl("TBRequireUserName")
            If objTmp IsNot Nothing Then
                strRequireUserName = objTmp.Text
            End If

            objTmp = FindControl("TBAcmRequireDate")
            If objTmp IsNot Nothing Then
                strAcmRequireDate = objTmp.Text
            End If

            Dim strAcpPass As String
            strAcpPass = IIf(CBAccPassFlag.Checked, "1", "0")
            strAcpPass = IIf(CBAcmPassFlag.Checked, "1", "0")

            Dim strAcmCateGrpFlag As String = ""
            objTmp = FindControl("TBCateGrpFlag")
            If objTmp IsNot Nothing Then
                strAcmCateGrpFlag = Trim(objTmp.Text)
            End If
            ' A blank or missing TBCateGrpFlag falls back to the page-level strCateGrpFlag.
            If strAcmCateGrpFlag = "" Then strAcmCateGrpFlag = strCateGrpFlag
            Dim strSelfProdFlag As String = ""
            objTmpCB = FindControl("CBSelfProdFlag")
            If objTmpCB IsNot Nothing Then
                strSelfProdFlag = IIf(objTmpCB.Checked, "1", "0")
            End If
            Dim strAcmReserveFlag As String
            objTmpCB = FindControl("CBAcmReserveFlag")
            If objTmpCB IsNot Nothing Then
                strAcmReserveFlag = IIf(objTmpCB.Checked, "1", "0")
            End If
            Dim strAcmReserveWordNum As String
            objTmp = FindControl("TBAcmReserveWordNum")
            If objTmp IsNot Nothing Then
                strAcmReserveWordNum = objTmp.Text
            End If

            Dim strAcmUnitPassFlag As String = IIf(CBAcmUnitPassFlag.Checked, "1", "0")

            ' Mode "5" always saves the unit pass flag as "0", whatever the checkbox shows. That
            ' mode's department pass is decided after the commit.
            If IsNothing(strModFlag) = False Then
                If strModFlag = "5" Then
                    strAcmUnitPassFlag = "0"
                End If
            End If

            ' The record key is CInt(Trim(TBAcmWordNum.ToolTip)). If the ToolTip is not numeric
            ' this throws, which sends control to the Catch and a rollback. The budget department
            ' is passed as Nothing when it equals the selected work department. Money has its
            ' commas removed before Val, so "1,234" becomes 1234.
            BaseAct.EditActMainData(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), strDefKidNum, intAcmMonth, intAccMonth, strAcmMarkDate, Nothing, 0, 0, 0, IIf(strCtrlBgtDep = DDLWorkDep.SelectedValue, Nothing, strCtrlBgtDep), Nothing, Nothing, TBAcmWordNum.Text, 0, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, strDefDocDate, strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing, TBEmpName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Val(Replace(TBAcmMoney.Text, ",", "")), strAcmMemo, strAcmSubMemo, 0, Nothing, 0, strDocFlag, strAllowanceFlag, strSeparateFlag, strPayName, 0, Nothing, Nothing, Nothing, Now(), strLoginUserName, strAcpPass, Nothing, Nothing, strLoginUserName, Nothing, Nothing, Nothing, 0, Nothing, strAccUserNo, strAcmUnitPassFlag, Nothing, strBgtUnit, strBgtDep, -1, Nothing, tran, Nothing, strEPayment, strAutoTempPay, Nothing, strAcmDepCode, strAcmVisaKind, strAcmProdMethod, Format(Now(), "yyyy/MM/dd HH:m:ss"), strAutoBid, intAcpPayHour, strAcpReturnDate, strAcmDepName, strAcpPrePayDate, strAcmRequireFac, strRequireUserName, strAcmCateGrpFlag, strAcmRequireDate, strSelfProdFlag, strAcmReserveFlag, strAcmReserveWordNum, strAcmActKind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Sub-controls save after the main record and inside the same transaction. A control
            ' that is not loaded is skipped.
            If IsNothing(objCtrl1) = False Then
                objCtrl1.SaveData(cmd:=Nothing, tran:=tran)
            End If


            If IsNothing(objCtrl2) = False Then
                objCtrl2.SaveData(Nothing, tran)
            End If

            If IsNothing(objCtrl3) = False Then
                objCtrl3.SaveData(cmd:=Nothing, tran:=tran)
            End If
            If IsNothing(objCtrl4) = False Then
                objCtrl4.SaveData(, tran)
            End If

            If IsNothing(objCtrl5) = False Then
                objCtrl5.SaveData(, tran)
            End If


            If IsNothing(objCtrl6) = False Then
                objCtrl6.SaveData(, tran)
            End If

            If IsNothing(objCtrl7) = False Then
                objCtrl7.SaveData(, tran)
            End If

            ' This gets the same year, record number and top word number as the main record, plus
            ' the shared command and transaction.
            DB.ActComFun.DAT.CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cmd, cn, tran)

            ' Auto-bid rows are always deleted and then re-inserted only when checked, so
            ' unchecking removes them. intAutoBid is set here because the temporary-pay step below
            ' needs it, so this block must run first.
            Dim intAutoBid As Integer = 0
            objTmpCB = FindControl("CBAutoBid")
            If objTmpCB IsNot Nothing Then
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, cmd, tran, cn)

                If objTmpCB.Checked = True Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, cmd, tran, cn)
                    intAutoBid = 1
                End If
            End If
            objTmpCB = FindControl("CBAutoTempPay")
            If objTmpCB IsNot Nothing Then

                ' This uses the same delete-then-recreate pattern as the auto-bid block.
                ' SaveAutoTempPay receives intAutoBid and a matching 1/0, so it reflects whether
                ' auto-bid rows were just saved.
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, 1, cmd, tran, cn)
                If objTmpCB.Checked = True Then
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, intAutoBid, IIf(intAutoBid > 0, 1, 0), 1, cmd, tran, cn)
                End If
            End If
            ' Reserve data is inserted only when the checkbox ToolTip reads 1. That comes from the
            ' ToolTip, not from the Checked state.
            objTmpCB = FindControl("CBAcmReserveFlag")
            If objTmpCB IsNot Nothing Then
                If Val(objTmpCB.ToolTip) = 1 Then
                    Dim objParams As New ToolsFun.DbClass.ParameterCollection
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmYear", .Value = intDefYear})
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmWordNum", .Value = Me.TBAcmWordNum.Text})
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmNo", .Value = Val(Me.TBAcmWordNum.ToolTip)})
                    Dim strCmdTxt As String = ""
                    ' A failure loading this SQL text is swallowed, which leaves strCmdTxt empty,
                    ' so the insert is skipped and the save goes on.
                    Try
                        strCmdTxt = GetSQLTxt("InsertReserveData.txt", objParams, Nothing)
                    Catch ex As Exception

                    End Try
                    If strCmdTxt <> "" Then GetDbExec(strCmdTxt, objParams, Nothing, tran, -1)
                End If
            End If
            ' When a reserve word number is entered, the reserved amounts are checked against this
            ' record inside the transaction. An overrun aborts the whole save.
            objTmp = FindControl("TBAcmReserveWordNum")
            If objTmp IsNot Nothing Then
                If objTmp.Text <> "" Then
                    Dim objParams As New ToolsFun.DbClass.ParameterCollection
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmYear", .Value = Me.intDefYear})
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmWordNum", .Value = Me.TBAcmReserveWordNum.Text})
                    objParams.Add(New SqlClient.SqlParameter With {.ParameterName = "@acmNo", .Value = Val(Me.TBAcmWordNum.ToolTip)})
                    Dim strCmdTxt As String = ""
                    ' Unlike the insert above, a failure loading the check SQL is rethrown, so it
                    ' rolls back the transaction.
                    Try
                        strCmdTxt = GetSQLTxt("ChkReserveMoney.txt", objParams, Nothing)
                    Catch ex As Exception
                        Throw

                    End Try
                    Dim objDT As DataTable
                    If strCmdTxt <> "" Then objDT = GetDbTable(strCmdTxt, objParams, Nothing, tran, -1)
                    ' Only rows that had a reserved amount and now show a negative remainder count
                    ' as overruns.
                    objDT.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    Dim strMessage As String = ""
                    If objDT.DefaultView.Count > 0 Then
                        For rowIndex As Integer = 0 To objDT.DefaultView.Count - 1
                            If strMessage <> "" Then strMessage = strMessage & vbCrLf
                            strMessage = strMessage & "計畫代碼：" & objDT.DefaultView(rowIndex).Item("acvBizCode") & ";會計科目：" & objDT.DefaultView(rowIndex).Item("acvPlanCode") & ";用途別：" & objDT.DefaultView(rowIndex).Item("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        ' Each overrun row adds one line naming its plan code, accounting subject
                        ' and usage category, with lines joined by CRLF. The Catch shows the
                        ' combined text and rolls back.
                        Throw New Exception(strMessage)
                    End If
                    Try
                        strCmdTxt = GetSQLTxt("ChkReserveMoney.txt", objParams, Nothing)
                    Catch ex As Exception

                    End Try
                    If strCmdTxt <> "" Then GetDbExec(strCmdTxt, objParams, Nothing, tran, -1)
                End If
            End If
            ' Everything above is committed here. The approval steps below run after the commit,
            ' so they are not part of this transaction.
            tran.Commit()
            ' strModFlag chooses which pass step follows the save: "2" calls AccPassProcess, "3"
            ' calls SecPassProcess, and "5" calls DepPassProcess only when
            ' CheckAutoDepPassByDepUser returns 0.
            If strModFlag = "2" Then        ''直接送出
                AccPassProcess()
            ElseIf strModFlag = "3" Then        ''直接送出
                SecPassProcess()
            ElseIf strModFlag = "5" Then        ''直接送出
                Dim intPass As Integer
                intPass = DataChecker.CheckAutoDepPassByDepUser(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), strDefDepNo, Nothing, Nothing)
                If intPass = 0 Then
                    DepPassProcess()
                End If
            End If

            ' UpdateAcmReadyFlag runs on every successful path, whichever mode was chosen.
            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            ' SqlTransaction.Connection becomes Nothing once the transaction is committed or
            ' rolled back. Because of that check, an error raised after the Commit only shows its
            ' message and returns "N", and no rollback is attempted.
            If tran.Connection IsNot Nothing Then tran.Rollback()
            Return "N"
        Finally
            ' The connection is closed and disposed whether the save returned "Y" or "N".
            cmd.Dispose()
            cn.Close()
            cn.Dispose()

        End Try
    End Function


End Class
