Imports System.Data.SqlClient
Imports System.Data
Imports Sys.FileUploadManager
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports TM.Controller
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports MyClassLibrary
Imports ToolsFun.DbClass

Imports BL.Act.WS
Imports MyWebTools.cls
Imports MyWebTools.ObjCtrlStd
Imports MyWebTools.Web
Imports MyWebTools.ObjCtrlTool

Imports DB.sysMenu.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.ActComFun.DAT
Imports DB.BaseSql.DAT
Imports DB.AttItems.DAT

Imports BL.ActFun.Biz

Imports BL.ActBudgetCheck.Biz
Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passed to EditActMainData as the department of the person saving.
    ''' </summary>
    Dim strLoginDepNo As String 'strLoginDepNo:登入者科組
    ''' <summary>
    ''' Passed to EditActMainData next to strLoginUserName as the editing user's identity.
    ''' </summary>
    Dim strLoginUserNo As String 'strLoginUserNo:登入者身份證字號

    ''' <summary>
    ''' When this is "1", UpdateEditData uses a fixed accounting year and month of 1 instead of
    ''' deriving them from the application date.
    ''' </summary>
    Dim strShowDDLOulYear As String

    ''' <summary>
    ''' Opens its own connection and transaction and returns "Y" or "N" instead of throwing, so
    ''' callers must check the returned string.
    ''' </summary>
    Private Function UpdateEditData() As String

        ' Every database call below gets tran, so the main record, child saves, bid, payment and
        ' reserve rows commit or roll back together.
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        cn.Open()
        Dim cm As SqlCommand = cn.CreateCommand
        cm.CommandType = CommandType.Text
        Dim tran As SqlTransaction = cn.BeginTransaction
        cm.Connection = cn
        cm.Transaction = tran
        Try
            '申請日期
            Dim strAcmMarkDate As String = WebDateFun.StrToDate(Me.TBAcmMarkDate.Text, 0) '2013/02/23
            ' Writes the normalized date back to the textbox in the short year form, as the sample
            ' values on these two lines show.
            Me.TBAcmMarkDate.Text = BaseBiz.WDateToCDate(strAcmMarkDate) '102/02/23

            '準備資料
            Dim StrDDLOulYear As String = "" '經費來源

            Dim intOulYear As Integer '年度
            Dim intOulMonth As Integer '月份

            ' The "1" branch also sets the funding source to "1". Otherwise the period comes from
            ' GetAccountDate, which is given the application date and the default year and month.
            If strShowDDLOulYear = "1" Then
                intOulYear = 1 '年度
                intOulMonth = 1 '月份
                StrDDLOulYear = "1" '經費來源
            Else
                BaseBiz.GetAccountDate(strAcmMarkDate, intDefYear, intDefMonth, intOulYear, intOulMonth, Nothing)
            End If

            Dim StrDDLWorkDep As String '立稿單位
            ' The budget department comes from objCtrl2. Later it is written to the main record
            ' only when it differs from DDLWorkDep.
            StrDDLWorkDep = objCtrl2.GetBgtDep
            '經費來源
            Dim StrAcmBudgetSN As String = ""
            Dim StrAcmOutlayCode As String = ""
            ' The checkbox ToolTip carries "budgetSN｜outlayCode". For example, "A1｜B2" gives A1
            ' and B2. If the separator is missing, or is the first character, both values stay
            ' empty.
            If CType(CBAcmUnitPassFlag, CheckBox).ToolTip.IndexOf("｜") > 0 Then
                StrAcmBudgetSN = CType(CBAcmUnitPassFlag, CheckBox).ToolTip.Split("｜")(0)
                StrAcmOutlayCode = CType(CBAcmUnitPassFlag, CheckBox).ToolTip.Split("｜")(1)
            End If

            ' Adding 1911 turns a year such as 102 into 2013. With the fixed "1" branch this
            ' yields "2013/1/1".
            Dim StrOutLayDate As String = intDefYear + 1911 & "/" & intOulYear & "/" & intOulMonth

            Dim StrTBPayName As String '下游廠商名稱
            Dim ObjctrlTMP As TextBox = Me.FindControl("TBPayName")
            Dim StrDDLStaffName As String '主控人員
            Dim ObjctrlDDL As DropDownList = Me.FindControl("DDLStaffName")
            ' The payee name comes from the TBPayName textbox when the page has one, otherwise
            ' from objCtrl1. If neither exists it stays Nothing.
            If ObjctrlTMP IsNot Nothing Then
                StrTBPayName = ObjctrlTMP.Text
            Else
                If objCtrl1 IsNot Nothing Then
                    StrTBPayName = objCtrl1.GetAcmProdFac
                End If
            End If
            If ObjctrlDDL IsNot Nothing Then
                StrDDLStaffName = ObjctrlDDL.SelectedValue
            End If

            '自動產生投標單 CBAutoBid.Checked,自動產生臨時撥款單 CBAutoTempPay.Checked
            Dim StrCBAllowanceFlag As String = ""
            Dim StrCBAutoBid As String = ""
            Dim StrCBAutoTempPay As String = ""
            Dim StrCBDocFlag As String = ""

            Dim StrCBSeparateFlag As String = "" '跨部會

            Dim StrDDLAcmVisaKind As String = ""
            Dim StrDDLAcmProdMethod As String = ""
            Dim StrTBAcmMemo As String = ""
            Dim StrTBAcmSubMemo As String = ""

            Dim strDDLAcmProdDepNoName As String = ""
            Dim strDDLAcmProdDepCode As String = ""
            Dim StrCBEPaymentFlag As String = ""
            Dim ObjctrlCB As CheckBox
            ' Every optional checkbox maps checked/unchecked to "1"/"0". An absent control leaves
            ' the flag as "", which is what EditActMainData then receives.
            ObjctrlCB = Me.FindControl("CBEPayment")
            If ObjctrlCB IsNot Nothing Then
                StrCBEPaymentFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ObjctrlCB = Me.FindControl("CBAutoBid")
            If ObjctrlCB IsNot Nothing Then
                StrCBAutoBid = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ObjctrlCB = Me.FindControl("CBAutoTempPay")
            If ObjctrlCB IsNot Nothing Then
                StrCBAutoTempPay = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ObjctrlCB = Me.FindControl("CBAllowanceFlag")
            If ObjctrlCB IsNot Nothing Then
                StrCBAllowanceFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ObjctrlCB = Me.FindControl("CBDocFlag")
            If ObjctrlCB IsNot Nothing Then
                StrCBDocFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ' CBAcmActKind is read through GetCtrlVal rather than FindControl and always yields
            ' "1" or "0".
            Dim StrCBAcmActKind As String = IIf(GetCtrlVal("CBAcmActKind") = True, "1", "0")

            ObjctrlCB = Me.FindControl("CBSeparateFlag")
            If ObjctrlCB IsNot Nothing Then
                StrCBSeparateFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            ObjctrlDDL = Me.FindControl("DDLAcmProdDepCode")
            If ObjctrlDDL IsNot Nothing Then
                ' A value such as "X:Y" splits into a name part X and a code Y. A value with no
                ' colon, or one starting with it, is used whole as the code.
                If ObjctrlDDL.SelectedValue.IndexOf(":") > 0 Then
                    strDDLAcmProdDepNoName = ObjctrlDDL.SelectedValue.Split(":")(0)
                    strDDLAcmProdDepCode = ObjctrlDDL.SelectedValue.Split(":")(1)
                Else
                    strDDLAcmProdDepCode = ObjctrlDDL.SelectedValue
                End If
            End If

            ObjctrlDDL = Me.FindControl("DDLAcmVisaKind")
            If ObjctrlDDL IsNot Nothing Then
                StrDDLAcmVisaKind = ObjctrlDDL.SelectedValue
            End If

            ObjctrlDDL = Me.FindControl("DDLAcmProdMethod")
            If ObjctrlDDL IsNot Nothing Then
                StrDDLAcmProdMethod = ObjctrlDDL.SelectedValue
            End If

            ObjctrlTMP = Me.FindControl("TBAcmMemo")
            If ObjctrlTMP IsNot Nothing Then
                StrTBAcmMemo = ObjctrlTMP.Text
            End If

            ObjctrlTMP = Me.FindControl("TBAcmSubMemo")
            If ObjctrlTMP IsNot Nothing Then
                StrTBAcmSubMemo = ObjctrlTMP.Text
            End If

            Dim StrAcpPayHour As Integer = 0
            Dim StrAcpReturnDate As String = ""
            ' Unlike the return date, which defaults to "", the prepay date stays Nothing when its
            ' textbox is absent.
            Dim StrAcpPrePayDate As String = Nothing

            ObjctrlTMP = Me.FindControl("TBAcpPayHour")
            If ObjctrlTMP IsNot Nothing Then
                ' Val parses the leading number only: "12abc" becomes 12, and an empty box becomes
                ' 0.
                StrAcpPayHour = Val(ObjctrlTMP.Text)
            End If
            ObjctrlTMP = Me.FindControl("TBAcpReturnDate")
            If ObjctrlTMP IsNot Nothing Then
                StrAcpReturnDate = ObjctrlTMP.Text
            End If
            ObjctrlTMP = Me.FindControl("TBAcpPrePayDate")
            If ObjctrlTMP IsNot Nothing Then
                StrAcpPrePayDate = ObjctrlTMP.Text
            End If

            Dim StrRequireDep As String = ""
            Dim strRequireUserName As String = ""
            Dim StrAcmRequireDate As String = ""
            ObjctrlDDL = Me.FindControl("DDLRequireDep")
            If ObjctrlDDL IsNot Nothing Then
                StrRequireDep = ObjctrlDDL.SelectedValue
            End If
            ObjctrlTMP = Me.FindControl("TBRequireUserName")
            If ObjctrlTMP IsNot Nothing Then
                strRequireUserName = CType(ObjctrlTMP, TextBox).Text
            End If
            ObjctrlTMP = Me.FindControl("TBAcmRequireDate")
            If ObjctrlTMP IsNot Nothing Then
                StrAcmRequireDate = ObjctrlTMP.Text
            End If

            Dim strAcmAccPassFlag As String = IIf(CBAccPassFlag.Checked = True, "1", "0")
            ' The flag passed on as the accounting pass flag ends up taken from CBAcmPassFlag.
            strAcmAccPassFlag = IIf(CBAcmPassFlag.Checked = True, "1", "0")


            '案件類別
            Dim strCateGrpFlag As String = ""
            ObjctrlTMP = Me.FindControl("TBCateGrpFlag")
            If ObjctrlTMP IsNot Nothing Then
                strCateGrpFlag = Trim(CType(ObjctrlTMP, TextBox).Text)
            End If
            ' A blank or missing TBCateGrpFlag falls back to the page field of the same name.
            If strCateGrpFlag = "" Then
                strCateGrpFlag = Me.strCateGrpFlag
            End If

            Dim strSelfProdFlag As String = "" '同部會自辦
            ObjctrlCB = Me.FindControl("CBSelfProdFlag")
            If ObjctrlCB IsNot Nothing Then
                strSelfProdFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If

            Dim strAcmReserveFlag As String '是否有申請數
            ObjctrlCB = Me.FindControl("CBAcmReserveFlag")
            If ObjctrlCB IsNot Nothing Then
                strAcmReserveFlag = IIf(ObjctrlCB.Checked, "1", "0")
            End If
            Dim strAcmReserveWordNum As String
            ObjctrlTMP = Me.FindControl("TBAcmReserveWordNum")
            If ObjctrlTMP IsNot Nothing Then
                strAcmReserveWordNum = CType(ObjctrlTMP, TextBox).Text
            End If


            Dim strAcmUnitPassFlag As String = IIf(CBAcmUnitPassFlag.Checked, "1", "0")

            ' In mode "5" the unit pass flag is saved as "0". The mode-5 branch after commit then
            ' decides whether to run DepPassProcess.
            If strModFlag = "5" Then
                strAcmUnitPassFlag = "0"
            End If

            ' The visa rows are captured before the update so the budget check can cover lines
            ' removed by this edit. The main-record call that follows strips thousands separators
            ' from the amount ("1,250" becomes 1250). It also passes Nothing as the budget
            ' department when that equals the selected work department.
            Dim dtActVisa As DataTable = ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), cn, tran)
            '更新MainProd表
            DB.BaseSql.DAT.BaseAct.EditActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefKidNum, intOulYear, intOulMonth, StrOutLayDate, Nothing, 0.0, 0.0, 0.0, CStr(IIf(StrDDLWorkDep = DDLWorkDep.SelectedValue, Nothing, StrDDLWorkDep)), Nothing, Nothing, TBAcmWordNum.Text, 0, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, strAcmMarkDate, strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing, TBEmpName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Val(Replace(TBAcmMoney.Text, ",", "")), StrTBAcmMemo, StrTBAcmSubMemo, 0, Nothing, 0, StrCBDocFlag, StrCBAllowanceFlag, StrCBSeparateFlag, StrTBPayName, 0, Nothing, Nothing, Nothing, Date.Now, strLoginUserName, strAcmAccPassFlag, Nothing, Nothing, strLoginUserName, Nothing, Nothing, Nothing, 0, Nothing, StrDDLStaffName, strAcmUnitPassFlag, Nothing, StrAcmOutlayCode, StrAcmBudgetSN, -1, Nothing, tran, Nothing, StrCBEPaymentFlag, StrCBAutoTempPay, Nothing, strDDLAcmProdDepCode, StrDDLAcmVisaKind, StrDDLAcmProdMethod, Format(Date.Now, "yyyy/MM/dd HH:m:ss"), StrCBAutoBid, StrAcpPayHour, StrAcpReturnDate, strDDLAcmProdDepNoName, StrAcpPrePayDate, StrRequireDep, strRequireUserName, strCateGrpFlag, StrAcmRequireDate, strSelfProdFlag, strAcmReserveFlag, strAcmReserveWordNum, StrCBAcmActKind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Child controls save after the main record, within the same transaction, so a failure
            ' in any of them undoes the main update.
            If objCtrl1 IsNot Nothing Then objCtrl1.SaveData(Nothing, tran)

            If objCtrl2 IsNot Nothing Then objCtrl2.SaveData(Nothing, tran)
            If objCtrl3 IsNot Nothing Then objCtrl3.SaveData(Nothing, tran)
            If objCtrl4 IsNot Nothing Then objCtrl4.SaveData(, tran)
            If objCtrl5 IsNot Nothing Then objCtrl5.SaveData(, tran)
            If objCtrl6 IsNot Nothing Then objCtrl6.SaveData(, tran)
            If objCtrl7 IsNot Nothing Then objCtrl7.SaveData(, tran)

            '更新本次可申請數
            DB.ActComFun.DAT.CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cm, cn, tran)
            ' Set to 1 only when the bid rows are regenerated, so the temporary-payment step knows
            ' a bid exists.
            Dim intAutoBid As Integer = 0 '自動產生投標單
            ObjctrlCB = Me.FindControl("CBAutoBid")
            If ObjctrlCB IsNot Nothing Then
                '先刪掉原來的
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cm, tran, cn)
                If ObjctrlCB.Checked = True Then
                    '再新增
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cm, tran, cn)
                    intAutoBid = 1
                End If
            End If

            ' Follows the same delete-then-recreate pattern for the temporary payment, passing
            ' whether an auto bid was just created.
            ObjctrlCB = Me.FindControl("CBAutoTempPay")
            If ObjctrlCB IsNot Nothing Then
                '先刪掉原來的
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 1, cm, tran, cn)
                If ObjctrlCB.Checked = True Then
                    '再新增
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, intAutoBid, IIf(intAutoBid > 0, 1, 0), 1, cm, tran, cn)
                End If
            End If

            ObjctrlCB = Me.FindControl("CBAcmReserveFlag")

            '申請數
            If ObjctrlCB IsNot Nothing Then
                ' Runs only when the reserve checkbox ToolTip parses to 1. If the script cannot be
                ' loaded, the error is swallowed, objSQL stays "" and the insert is skipped.
                If Val(ObjctrlCB.ToolTip) = 1 Then
                    Dim objparam As ToolsFun.DbClass.ParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    Dim objparam1 As SqlParameter
                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    objparam.Add(objparam1)

                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmWordNum.Text
                    End With
                    objparam.Add(objparam1)

                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    objparam.Add(objparam1)
                    Dim objSQL As String = ""
                    Try
                        objSQL = GetSQLTxt("InsertReserveData.txt", objparam, Nothing)
                    Catch ex As Exception
                    End Try
                    If objSQL <> "" Then
                        MsDbFun.GetDbExec(objSQL, objparam, Nothing, tran, -1)
                    End If
                End If
            End If

            '申請數

            ObjctrlTMP = Me.FindControl("TBAcmReserveWordNum")
            ' The reserve check runs only when a reserve word number was entered. Here a script
            ' load error is rethrown, which rolls back the whole save.
            If ObjctrlTMP IsNot Nothing Then
                '有申請數字才需要check可用數
                If CType(ObjctrlTMP, TextBox).Text <> "" Then
                    Dim objparam As ToolsFun.DbClass.ParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    Dim objparam1 As SqlParameter
                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    objparam.Add(objparam1)

                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmReserveWordNum.Text
                    End With
                    objparam.Add(objparam1)

                    objparam1 = New SqlParameter
                    With objparam1
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    objparam.Add(objparam1)
                    Dim objSQL As String = ""
                    Try
                        objSQL = GetSQLTxt("ChkReserveMoney.txt", objparam, Nothing)
                    Catch ex As Exception
                        Throw
                    End Try
                    Dim dtTemp As DataTable
                    If objSQL <> "" Then
                        dtTemp = MsDbFun.GetDbTable(objSQL, objparam, Nothing, tran, -1)
                    End If
                    ' A row fails when it had a positive reserve but its remaining money is
                    ' negative. For example, ReserveMoney 1000 with MoneyLeft -50 fails. Each
                    ' failing row adds one line to the message, and the throw leads to rollback
                    ' and "N".
                    dtTemp.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dtTemp.DefaultView.Count > 0 Then
                        Dim strMsg As String
                        For i As Integer = 0 To dtTemp.DefaultView.Count - 1
                            If strMsg <> "" Then
                                strMsg &= vbCrLf
                            End If
                            strMsg &= "計畫代碼：" & dtTemp.DefaultView(i)("acvBizCode") & ";會計科目：" & dtTemp.DefaultView(i)("acvPlanCode") & ";用途別：" & dtTemp.DefaultView(i)("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        Throw New Exception(strMsg)
                    End If


                    ' The same check script is loaded again and executed as a command inside the
                    ' transaction. If that load fails, the error is ignored and the execution
                    ' skipped.
                    Try
                        objSQL = GetSQLTxt("ChkReserveMoney.txt", objparam, Nothing)
                    Catch ex As Exception
                    End Try
                    If objSQL <> "" Then
                        MsDbFun.GetDbExec(objSQL, objparam, Nothing, tran, -1)
                    End If


                End If
            End If

            ' Merging the before and after visa rows and removing duplicates lets the over-budget
            ' check see both the old and the new budget lines.
            Dim dtActVisa2 As DataTable = ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), cn, tran)
            dtActVisa.Merge(dtActVisa2)
            dtActVisa = DataTableFun.GetDistinctDT(dtActVisa)

            '儲存成功
            ActCheckBudget.CheckOverBudget(dtActVisa, EnumFun.ActBudgetCheckType.立稿, cn, Nothing, tran)

            ' The approval steps below run after commit and receive no transaction. A failure
            ' there cannot undo the saved data.
            tran.Commit()
            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "3" Then
                SecPassProcess()
            ElseIf strModFlag = "5" Then
                ' The department pass runs only when CheckAutoDepPassByDepUser returns 0.
                Dim intChkPass As Integer = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefDepNo, Nothing, Nothing)
                If intChkPass = 0 Then
                    DepPassProcess()
                End If
            End If
            UpdateAcmReadyFlag()
            Return "Y"

        Catch ex As Exception
            ' After a successful commit, SqlTransaction.Connection is Nothing, so an exception
            ' from the post-commit steps skips the rollback. The method still returns "N".
            WebMsgFun.Show(ex.Message)
            '回復成交前的狀態
            If tran.Connection IsNot Nothing Then tran.Rollback()
            Return "N"
        Finally
            ' Runs on both paths, so the connection opened at the start is always closed and
            ' disposed.
            cm.Dispose()
            cn.Close()
            cn.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' These checkboxes are declared on the page, yet UpdateEditData still reads them through
    ''' FindControl, which allows for them being absent.
    ''' </summary>
    Protected WithEvents CBSeparateFlag As CheckBox
    Protected WithEvents CBEPayment As CheckBox

End Class
