' Saves a new application from the page's controls as one database transaction and then runs the
' follow-up review steps. UpdateAddData reads the form, looking up many controls by name with
' FindControl so that absent ones leave their defaults. It derives the accounting date and
' department values, inserts the main record, has each present child control save on the same
' transaction, and then handles auto bid, auto temporary payment and the reservation checks. Only
' after the commit does it run the review branch chosen by strModFlag, refresh the ready flag and
' recheck the word number. The check box handler reruns the accounting review when the page is
' outside add and edit mode.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    '送出申請
    Private Function UpdateAddData()
        Dim strGetDate, strGetTime As String
        Dim intGetYear, intGetMonth As Integer
        Dim strOulYear, strTmpSubKind As String

        Dim strStaffNumber As String
        ' The command is bound to both the connection and the transaction, so every helper below
        ' that takes Comm or Trans writes inside one unit that commits or rolls back as a whole.
        Dim Conn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn
        Dim Trans As SqlTransaction
        Conn.Open()
        Dim Comm As SqlCommand = Conn.CreateCommand
        Comm.CommandType = CommandType.Text
        Trans = Conn.BeginTransaction()
        Comm.Connection = Conn
        Comm.Transaction = Trans
        Try
            strGetDate = ToolsFun.WebDateFun.StrToDate(TBAcmMarkDate.Text)
            strOulYear = ""
            ' When strShowDDLOulYear is "1", the accounting year and month are fixed at 1 and
            ' strOulYear is set to "1". Otherwise they come from GetAccountDate, which is given
            ' the mark date and the default year and month.
            If strShowDDLOulYear = "1" Then
                intGetYear = 1
                intGetMonth = 1
                strOulYear = "1"
            Else
                DB.Base.BIZ.BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intGetYear, intGetMonth)
            End If

            Dim strDepNo As String
            strDepNo = objCtrl2.GetBgtDep

            Dim strAccDate As String
            ' Adds 1911 to the default year and appends the two accounting values. For example,
            ' with intDefYear 112 and both values at 1, the result is "2023/1/1".
            strAccDate = (intDefYear + 1911) & "/" & intGetYear & "/" & intGetMonth

            Dim ctl As TextBox
            Dim ddl As DropDownList

            Dim strPayName As String
            ' If the payee text box is not on the page, the payee name comes from objCtrl1's
            ' GetAcmProdFac instead.
            ctl = Me.FindControl("TBPayName")
            If Not ctl Is Nothing Then
                strPayName = ctl.Text
            Else
                strPayName = objCtrl1.GetAcmProdFac
            End If

            ' strStaffNumber is assigned only when the staff drop-down exists.
            ddl = Me.FindControl("DDLStaffName")
            If Not ddl Is Nothing Then
                strStaffNumber = ddl.SelectedValue
            End If

            Dim strEPayFlag As String
            Dim strTempPayFlag As String
            Dim strAcmAutoBid As String
            Dim strAcmAccDepCode As String
            Dim strAcmVisaKind As String
            Dim strAcmProdMethod As String
            Dim strAcmMemo As String
            Dim strAcmSubMemo As String
            Dim strAcmOtherFlag As String
            Dim strAcpSepFlag As String
            Dim strAcmActKind As String
            Dim strProdAllowanceFlag As String
            Dim ch As CheckBox
            ' Every flag starts as an empty string, so a control that is not on the page sends ""
            ' to the insert, while a present check box always gives "1" or "0".
            strEPayFlag = ""
            strTempPayFlag = ""
            strAcmAutoBid = ""
            strAcmVisaKind = ""
            strAcmProdMethod = ""
            strAcmAccDepCode = ""
            strTmpSubKind = ""
            strAcmMemo = ""
            strAcmSubMemo = ""
            strProdAllowanceFlag = ""
            strAcmOtherFlag = ""
            strAcpSepFlag = ""
            ch = Me.FindControl("CBEPayment")
            If Not ch Is Nothing Then
                strEPayFlag = IIf(ch.Checked, "1", "0")
            End If
            ch = Me.FindControl("CBAutoBid")
            If Not ch Is Nothing Then
                strAcmAutoBid = IIf(ch.Checked, "1", "0")
            End If
            ch = Me.FindControl("CBAutoTempPay")
            If Not ch Is Nothing Then
                strTempPayFlag = IIf(ch.Checked, "1", "0")
            End If
            ch = Me.FindControl("CBAllowanceFlag")
            If Not ch Is Nothing Then
                strProdAllowanceFlag = IIf(ch.Checked, "1", "0")
            End If
            ch = Me.FindControl("CBDocFlag")
            If Not ch Is Nothing Then
                strAcmOtherFlag = IIf(ch.Checked, "1", "0")
            End If


            ' This flag is read through ObjCtrlTool.GetCtrlVal rather than FindControl, so it is
            ' always "1" or "0" and never left empty.
            strAcmActKind = IIf(MyWebTools.ObjCtrlTool.GetCtrlVal("CBAcmActKind") = True, "1", "0")

            ch = Me.FindControl("CBSeparateFlag")
            If Not ch Is Nothing Then
                strAcpSepFlag = IIf(ch.Checked, "1", "0")
            End If

            ddl = Me.FindControl("DDLAcmProdDepCode")
            If Not ddl Is Nothing Then
                ' A value such as "A:123" is split into sub kind "A" and department code "123".
                ' The test is > 0, so a value with no colon, or one that starts with a colon, is
                ' kept whole as the department code.
                If ddl.SelectedValue.IndexOf(":") > 0 Then
                    strTmpSubKind = ddl.SelectedValue.Split(":")(0)
                    strAcmAccDepCode = ddl.SelectedValue.Split(":")(1)
                Else
                    strAcmAccDepCode = ddl.SelectedValue
                End If
            End If
            ddl = Me.FindControl("DDLAcmVisaKind")
            If Not ddl Is Nothing Then
                strAcmVisaKind = ddl.SelectedValue
            End If

            ddl = Me.FindControl("DDLAcmProdMethod")
            If Not ddl Is Nothing Then
                strAcmProdMethod = ddl.SelectedValue
            End If

            ctl = Me.FindControl("TBAcmMemo")
            If Not ctl Is Nothing Then
                strAcmMemo = ctl.Text
            End If
            ctl = Me.FindControl("TBAcmSubMemo")
            If Not ctl Is Nothing Then
                strAcmSubMemo = ctl.Text
            End If



            Dim intAcpPayHour As Integer = 0

            Dim strAcpReturnDate As String = ""
            Dim strAcpPrePayDate As String = ""
            ctl = Me.FindControl("TBAcpPayHour")
            If Not ctl Is Nothing Then
                ' Val reads leading digits and gives 0 for non-numeric text. For example, "12h"
                ' becomes 12 and "" becomes 0.
                intAcpPayHour = Val(ctl.Text)
            End If
            ctl = Me.FindControl("TBAcpReturnDate")
            If Not ctl Is Nothing Then
                strAcpReturnDate = ctl.Text
            End If
            ctl = Me.FindControl("TBAcpPrePayDate")
            If Not ctl Is Nothing Then
                strAcpPrePayDate = ctl.Text
            End If

            ' A new word number is generated for the default year and written into the text box.
            ' The insert and later steps read the number from Text and the record key from
            ' ToolTip.
            Me.TBAcmWordNum.Text = DB.BaseSql.DAT.BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, intDefYear, 0)

            Dim strAcvWordSubNum As String
            strAcvWordSubNum = "0" '正常不分字別

            ctl = Me.FindControl("TBWordSubNum")
            If Not ctl Is Nothing Then
                strAcvWordSubNum = "0" '正常不分字別
            Else
                strAcvWordSubNum = "0" '正常不分字別
            End If

            Dim strRequireDep, strRequireUserName, strAcmRequireDate As String
            strRequireDep = "" : strRequireUserName = "" : strAcmRequireDate = ""
            ddl = Me.FindControl("DDLRequireDep")
            If Not ddl Is Nothing Then
                strRequireDep = ddl.SelectedValue
            End If
            ctl = Me.FindControl("TBRequireUserName")
            If Not ctl Is Nothing Then
                strRequireUserName = ctl.Text
            End If
            ctl = Me.FindControl("TBAcmRequireDate") '需求日期
            If Not ctl Is Nothing Then
                strAcmRequireDate = ctl.Text
            End If

            Dim strChk1, strChk2 As String
            strChk1 = IIf(Me.CBAccPassFlag.Checked, "1", "0")
            strChk2 = IIf(Me.CBAcmPassFlag.Checked, "1", "0")

            Dim strCateGrpFlag As String
            strCateGrpFlag = ""

            ctl = Me.FindControl("TBCateGrpFlag")
            If Not ctl Is Nothing Then
                strCateGrpFlag = Trim(ctl.Text)
            End If

            Dim strSelfProdFlag As String
            strSelfProdFlag = ""
            ch = Me.FindControl("CBSelfProdFlag")
            If Not ch Is Nothing Then
                strSelfProdFlag = IIf(ch.Checked, "1", "0")
            End If


            Dim strAcmReserveFlag As String
            Dim strAcmReserveWordNum As String
            ' A blank or missing category text box falls back to the page-level strCateGrpFlag
            ' field. Trim above makes a value of only spaces count as blank.
            If strCateGrpFlag = "" Then
                strCateGrpFlag = Me.strCateGrpFlag
            End If

            ch = Me.FindControl("CBAcmReserveFlag")
            If Not ch Is Nothing Then
                strAcmReserveFlag = IIf(ch.Checked, "1", "0")
            End If

            ctl = Me.FindControl("TBAcmReserveWordNum")
            If Not ctl Is Nothing Then
                strAcmReserveWordNum = ctl.Text
            End If

            ' Inserts the main record on the open transaction. The money text has its commas
            ' stripped before Val, so "1,234" is stored as 1234. The department argument is
            ' Nothing when the work department equals the budget department from objCtrl2, and
            ' strDepNo otherwise.
            DB.BaseSql.DAT.BaseAct.InsertActMainData(intDefYear, Trim(Me.TBAcmWordNum.ToolTip), Me.strDefKidNum, intGetYear, intGetMonth, strAccDate, strOulYear, 0, 0, 0, _
                                         IIf(Me.DDLWorkDep.SelectedValue = strDepNo, Nothing, strDepNo), Nothing, Nothing, Me.TBAcmWordNum.Text, CInt(strAcvWordSubNum), Me.TBAcmTopWordNum.Text, Me.TBAcmTopWordNum.Text, strGetDate, _
                                       strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, Me.DDLWorkDep.SelectedValue, Nothing, Me.TBEmpName.Text, _
                                       Nothing, Nothing, Nothing, Nothing, Nothing, _
                                       Nothing, Val(Replace(Me.TBAcmMoney.Text, ",", "")), _
                                       strAcmMemo, strAcmSubMemo, 0, Nothing, 0, _
                                       strAcmOtherFlag, strProdAllowanceFlag, strAcpSepFlag, strPayName, 0, _
                                        Nothing, Now(), strLoginUserName, _
                                            Now(), strLoginUserName, _
                                            strChk2, Nothing, Nothing, _
                                            strLoginUserName, Nothing, Nothing, Nothing, 0, _
                                       Nothing, strStaffNumber, Nothing, Nothing, Nothing, _
                                       strLoginUserName, -1, Nothing, Trans, Nothing, _
                                       strEPayFlag, strTempPayFlag, Nothing, strAcmAccDepCode, strAcmVisaKind, _
                                      strAcmProdMethod, Format(Now, "yyyy/MM/dd HH:mm:ss"), strAcmAutoBid, intAcpPayHour, strAcpReturnDate, _
                                      strTmpSubKind, strAcpPrePayDate, strRequireDep, strRequireUserName, strCateGrpFlag, _
                                      strAcmRequireDate, strSelfProdFlag, strAcmReserveFlag, strAcmReserveWordNum, strAcmActKind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Each child control that exists saves its rows with the same transaction, so a
            ' failure in any one of them rolls back the main record as well.
            If Not objCtrl1 Is Nothing Then
                objCtrl1.SaveData(Nothing, Trans)
            End If

            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(Nothing, Trans)
            End If
            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(Nothing, Trans)
            End If
            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(, Trans)
            End If
            If Not objCtrl5 Is Nothing Then
                objCtrl5.SaveData(, Trans)
            End If
            If Not objCtrl6 Is Nothing Then
                objCtrl6.SaveData(, Trans)
            End If
            If Not objCtrl7 Is Nothing Then
                objCtrl7.SaveData(, Trans)
            End If

            '2007/5/29 新增  清出未用到的預算
            Call DB.ActComFun.DAT.CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(Me.TBAcmWordNum.ToolTip), Me.TBAcmTopWordNum.Text, Comm, Conn, Trans)

            ' inAutoBid becomes 1 only when a bid record is created here, and SaveAutoTempPay then
            ' receives that value in two arguments. With auto bid checked, both are 1; without it,
            ' both are 0.
            Dim inAutoBid As Integer = 0
            ch = Me.FindControl("CBAutoBid")
            If Not ch Is Nothing Then
                If ch.Checked = True Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(Me.TBAcmWordNum.ToolTip), 0, Comm, Trans, Conn)
                    inAutoBid = 1
                End If
            End If

            ch = Me.FindControl("CBAutoTempPay")
            If Not ch Is Nothing Then
                If ch.Checked = True Then
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(Me.TBAcmWordNum.ToolTip), 0, inAutoBid, IIf(inAutoBid > 0, inAutoBid, 0), 1, Comm, Trans, Conn)
                End If
            End If
            Dim dt As DataTable
            ch = Me.FindControl("CBAcmReserveFlag")
            Dim ht As ToolsFun.DbClass.ParameterCollection
            Dim ps As SqlParameter
            Dim strSql As String
            If Not ch Is Nothing Then
                ' The reservation insert is gated by the check box's ToolTip being 1, not by
                ' whether it is checked.
                If Val(ch.ToolTip) = 1 Then
                    '檢查該案是否有設定 使用預約 如果有才作動 insert
                    ht = New ToolsFun.DbClass.ParameterCollection
                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    ht.Add(ps)

                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmWordNum"
                        .Value = Me.TBAcmWordNum.Text
                    End With
                    ht.Add(ps)

                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmNo"
                        .Value = Val(Me.TBAcmWordNum.ToolTip)
                    End With
                    ht.Add(ps)

                    strSql = ""
                    'ChkReserveMoney 這個sql有用到insert 內的資料 所以select 先去載入資料
                    Try
                        ' A failure while loading the script is swallowed, which leaves strSql
                        ' empty so the insert below is skipped rather than aborting the save.
                        strSql = GetSQLTxt("InsertReserveData.txt", ht, Nothing)
                    Catch ex As Exception

                    End Try

                    If strSql <> "" Then
                        ToolsFun.MsDbFun.GetDbExec(strSql, ht, Nothing, Trans)
                    End If

                End If
            End If
            Dim strMsg As String
            '檢查是否有使用到預約 作檢查 如果有的話 檢查預約的使用金額有無超過所跟會計人員預控的金額
            ctl = Me.TBAcmReserveWordNum
            If Not ctl Is Nothing Then
                If ctl.Text <> "" Then
                    ht = New ToolsFun.DbClass.ParameterCollection
                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    ht.Add(ps)

                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmWordNum"
                        .Value = Me.TBAcmReserveWordNum.Text
                    End With
                    ht.Add(ps)

                    ps = New SqlParameter
                    With ps
                        .ParameterName = "@acmNo"
                        .Value = Val(Me.TBAcmWordNum.ToolTip)
                    End With
                    ht.Add(ps)

                    strSql = ""
                    Try
                        ' Unlike the load above, a failure here is rethrown, which reaches the
                        ' outer Catch and rolls the whole save back.
                        strSql = GetSQLTxt("ChkReserveMoney.txt", ht, Nothing)
                    Catch ex As Exception
                        Throw
                    End Try

                    If strSql <> "" Then
                        dt = ToolsFun.MsDbFun.GetDbTable(strSql, ht, Nothing, Trans)
                    End If

                    ' Keeps only the rows that had a reserved amount but now show a negative
                    ' remainder. For example, ReserveMoney 1000 with MoneyLeft -200 is kept, while
                    ' ReserveMoney 0 is ignored.
                    dt.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dt.DefaultView.Count > 0 Then
                        For intCount As Integer = 0 To dt.DefaultView.Count - 1

                            If strMsg <> "" Then
                                strMsg = strMsg & vbCrLf
                            End If
                            ' Each offending row adds one line naming its plan code, account and
                            ' outlay codes. The thrown exception then carries all of those lines
                            ' to the outer Catch, which shows them and rolls back.
                            strMsg = strMsg & "計畫代碼：" & dt.DefaultView(intCount).Item("acvBizCode") & ";會計科目：" & dt.DefaultView(intCount).Item("acvPlanCode") & ";用途別：" & dt.DefaultView(intCount).Item("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        Throw New Exception(strMsg)
                    End If

                    Try
                        strSql = GetSQLTxt("ChkReserveMoney.txt", ht, Nothing)
                    Catch ex As Exception
                    End Try

                    If strSql <> "" Then
                        ToolsFun.MsDbFun.GetDbExec(strSql, ht, Nothing, Trans)
                    End If
                End If
            End If

            ' Commit happens before the review steps, so those steps and the ready-flag update run
            ' on their own, outside this transaction.
            Trans.Commit()

            ' strModFlag picks which review runs after saving. For "5", the department review runs
            ' only when CheckAutoDepPassByDepUser returns 0.
            If Me.strModFlag = "2" Then
                Call AccPassProcess() '會計科審核
            ElseIf Me.strModFlag = "3" Then
                Call SecPassProcess() '副座審核
            ElseIf Me.strModFlag = "5" Then
                Dim strPassFlag As Integer
                strPassFlag = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(Me.TBAcmWordNum.ToolTip), strDefDepNo, Nothing, Nothing)
                If strPassFlag = 0 Then
                    Call DepPassProcess() '承辦組長 XX組 
                End If
            End If
            Call UpdateAcmReadyFlag()

            ' Rechecks the new word number against the default year and the record key once
            ' everything has been committed.
            DB.DbSum.DAT.BudgetDT.ChkWordNum(TBAcmWordNum.Text, "0", , , 0, , , intDefYear, Trim(Me.TBAcmWordNum.ToolTip), True)
            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            ' After a commit or rollback, an ADO.NET transaction's Connection is Nothing. This
            ' means an error in the post-commit review steps skips the rollback, and the committed
            ' record stays.
            If Not Trans.Connection Is Nothing Then Trans.Rollback()
            Return "N"
        Finally
            ' Runs on both the success and failure paths, so the connection is closed whichever
            ' value is returned.
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Shows the product number for the current record, with the key read from the word number's
    ''' ToolTip through Val.
    ''' </summary>
    Private Sub ShowProdNum()
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.GetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
    End Sub

    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        ' Acts only when the page is in neither add nor edit mode, which leaves toggling review to
        ' an already saved record.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            ' CheckedChanged can fire on any postback once the box's state differs, so comparing
            ' the posted event source with this box's UniqueID limits the work to clicks on this
            ' box itself.
            If Me.CBAccPassFlag.Enabled AndAlso Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then
                ' strBtnFlag holds this marker only while the review and the ready-flag update
                ' run, and it is cleared right after.
                Me.strBtnFlag = "會計"

                Dim strGetStatus As String = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(intDefYear, Me.TBAcmWordNum.ToolTip, Me.TBAcmWordNum.Text, 0)
                ' The review runs only when the pay-data status check returns 0. Any other value
                ' leaves the record unchanged and shows the message instead.
                If Val(strGetStatus) = 0 Then
                    Call AccPassProcess() '會計科審核
                    Call UpdateAcmReadyFlag()
                Else
                    ToolsFun.WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
                End If

                Me.strBtnFlag = ""
            End If
        End If
    End Sub
End Class
