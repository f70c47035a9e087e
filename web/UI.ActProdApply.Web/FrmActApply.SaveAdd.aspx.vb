' Saves a new application as one SQL transaction built from the page's form controls, then runs
' the approval steps that follow. UpdateAddData reads each optional control through FindControl
' and falls back to a default when the control is missing. It inserts the main row and lets each
' attached sub-control save its own part on the same transaction. It can also generate bid,
' prepayment and reserve records, then checks the budget before committing. Approval processing
' and the ready-flag update run only after the commit. A checkbox handler reruns accounting
' approval, and only while no payment data for the record has been reviewed.
Imports DB.BasicData.DAT.PubMDL
Imports ToolsFun.ComFun
Imports ToolsFun.DbClass
Imports Sys.BusinessLayer.Info
Imports System.Data.sqlclient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebDateFun
Imports MyClassLibrary
Imports DB.BasicData.DAT
Imports ToolsFun.WebMsgFun
Imports DB.ActComFun.DAT
Imports DB.DbSum.DAT
Imports AppCtrls
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports DB.DbSum.DAT.BudgetDT

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the string "Y" when every write commits. On any exception it shows the message,
    ''' rolls back if the transaction is still open, and returns "N". Every database call in the Try
    ''' must take trans (or DbCmd, which is bound to it). A call made without it would run outside
    ''' the transaction, and the Catch could not undo it.
    ''' </summary>
    Private Function UpdateAddData()
        ' The connection is opened and the transaction is started before the Try, so the Finally
        ' block can always dispose them.
        Dim DbCn As SqlClient.sqlConnection = ToolsFun.MsDbFun.NewConn()
        DbCn.Open()
        Dim DbCmd As SqlCommand = DbCn.CreateCommand
        DbCmd.CommandType = CommandType.Text
        Dim trans As sqlClient.sqlTransaction
        trans = DbCn.BeginTransaction
        DbCmd.Connection = DbCn
        DbCmd.Transaction = trans

        Try
            ' The date typed in the box is parsed into AcmRcvDate, and the box is then rewritten
            ' through WDateToCDate. The parsed value is what gets stored and passed to
            ' GetAccountDate.
            Dim AcmRcvDate As String = ToolsFun.WebDateFun.StrToDate(TBAcmMarkDate.Text)
            TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(AcmRcvDate)

            Dim AcpDataKind As String = ""

            Dim AcmDocKind, AcmAccMonth, AcmGovExpFlag, AcmGovExpNo As String
            Dim AcmNo, AcmNoCode As String
            Dim AcmAccYear As String
            Dim AcmBgtExecDate As String
            Dim AcvRcvMonth, AcvPaidMonth As Integer

            Dim strAcmReadyFlag As String ' 待確定旗號
            Dim strAcmOrgYear As String '來源年度
            Dim strAcmOrgWordNum As String '來源流水號
            Dim objProgID As String '功能ID

            ' In the "1" mode both month values are fixed at 1 and the data kind is marked "1".
            ' Otherwise GetAccountDate is given the receive date and the default year and month to
            ' work out AcvRcvMonth and AcvPaidMonth.
            If strShowDDLOulYear = "1" Then
                AcvRcvMonth = 1
                AcvPaidMonth = 1
                AcpDataKind = "1"
            Else
                DB.Base.BIZ.BaseBiz.GetAccountDate(AcmRcvDate, intDefYear, intDefMonth, AcvRcvMonth, AcvPaidMonth)
            End If

            ' The budget department comes from objCtrl2. At insert time it is stored as Nothing
            ' when it matches the selected work department.
            Dim AcmBgtDepNo As String = objCtrl2.GetBgtDep

            ' Example: intDefYear 112, AcvRcvMonth 3 and AcvPaidMonth 5 give "2023/3/5". With the
            ' "1" mode above, the result is always "<year+1911>/1/1".
            AcmBgtExecDate = intDefYear + 1911 & "/" & AcvRcvMonth & "/" & AcvPaidMonth

            '受款人填寫
            Dim AcmPayeeName As String

            Dim objTextBox As TextBox

            ' The payee is taken from TBPayName when that box exists, and otherwise from objCtrl1.
            ' If neither exists, AcmPayeeName stays Nothing.
            objTextBox = Me.FindControl("TBPayName")
            If objTextBox IsNot Nothing Then
                AcmPayeeName = objTextBox.Text
            Else
                If objCtrl1 IsNot Nothing Then
                    AcmPayeeName = objCtrl1.GetAcmProdFac()
                End If
            End If

            '承辦人員
            Dim AcmCaseManagerNo As String
            Dim objLabel As Label
            Dim objDropDownList As DropDownList
            ' When DDLStaffName is absent, AcmCaseManagerNo stays Nothing and is passed to the
            ' insert that way.
            objDropDownList = Me.FindControl("DDLStaffName")
            If objDropDownList IsNot Nothing Then
                AcmCaseManagerNo = objDropDownList.SelectedValue
            End If

            Dim AcmEpayExpFlag As String = "", AcmAutoTempPay As String = "", AcmAutoBid As String = ""

            Dim AcmProdDepNo As String = "", AcmProdDepName As String = ""
            Dim AcmVisaKind As String = ""
            Dim AcmProdMethod As String = ""
            Dim AcmMemo As String = "", AcmSubMemo As String = ""
            Dim AcmWordSubNum As String
            Dim strAcmRequireDepNo, strAcmRequireDepName, strAcmRequireUserName, strAcmRequireDate As String '需求單位
            Dim AcmReturnFlag As String
            Dim strCateGrpFlag As String

            Dim AcmAllowanceFlag As String = ""
            Dim AcmDocFlag As String = ""
            Dim AcmSeparateFlag As String = ""
            Dim strSelfProdFlag As String '是否自辦

            Dim chkCBoxList As CheckBoxList
            Dim chkCBox As CheckBox

            ' Each flag checkbox maps Checked to "1" and unchecked to "0". A checkbox missing from
            ' the page leaves its flag as the empty string it was given above.
            chkCBox = Me.FindControl("CBEPayment")
            If chkCBox IsNot Nothing Then
                AcmEpayExpFlag = IIf(chkCBox.Checked, "1", "0")
            End If
            chkCBox = Me.FindControl("CBAutoBid")
            If chkCBox IsNot Nothing Then
                AcmAutoBid = IIf(chkCBox.Checked, "1", "0")
            End If
            chkCBox = Me.FindControl("CBAutoTempPay")
            If chkCBox IsNot Nothing Then
                AcmAutoTempPay = IIf(chkCBox.Checked, "1", "0")
            End If

            chkCBox = Me.FindControl("CBAllowanceFlag")
            If chkCBox IsNot Nothing Then
                AcmAllowanceFlag = IIf(chkCBox.Checked, "1", "0")
            End If
            chkCBox = Me.FindControl("CBDocFlag")
            If chkCBox IsNot Nothing Then
                AcmDocFlag = IIf(chkCBox.Checked, "1", "0")
            End If

            Dim strAcmActKind As String = IIf(MyWebTools.ObjCtrlTool.GetCtrlVal("CBAcmActKind") = True, "1", "0")

            chkCBox = Me.FindControl("CBSeparateFlag")
            If chkCBox IsNot Nothing Then
                AcmSeparateFlag = IIf(chkCBox.Checked, "1", "0")
            End If

            '承辦科室
            Dim objDDL As DropDownList = Me.FindControl("DDLAcmProdDepCode")
            If objDDL IsNot Nothing Then
                ' Values shaped "name:code" are split into name and number. For example,
                ' "Finance:A01" gives the name "Finance" and the number "A01". The test is > 0, so
                ' a value that starts with ":" is not split and is stored whole as the number,
                ' with the name left empty.
                If objDDL.SelectedValue.IndexOf(":") > 0 Then
                    AcmProdDepName = objDDL.SelectedValue.Split(":")(0)
                    AcmProdDepNo = objDDL.SelectedValue.Split(":")(1)
                Else
                    AcmProdDepNo = objDDL.SelectedValue
                End If
            End If

            '舊薦/方式
            objDDL = Me.FindControl("DDLAcmVisaKind")
            If objDDL IsNot Nothing Then
                AcmVisaKind = objDDL.SelectedValue       '核准總表.舊薦 / 新辦代碼
            End If

            '辦理方式 
            objDDL = Me.FindControl("DDLAcmProdMethod")
            If objDDL IsNot Nothing Then
                AcmProdMethod = objDDL.SelectedValue
            End If

            '會辦部門
            objTextBox = Me.FindControl("TBAcmMemo")
            If objTextBox IsNot Nothing Then
                AcmMemo = objTextBox.Text
            End If

            '摘要
            objTextBox = Me.FindControl("TBAcmSubMemo")
            If objTextBox IsNot Nothing Then
                AcmSubMemo = objTextBox.Text
            End If

            '服務時數
            Dim intAcpPayHour As Integer = 0
            '客戶退件日
            Dim strAcpReturnDate As String = ""
            '預付金日期
            Dim strAcpPrePayDate As String = ""

            objTextBox = Me.FindControl("TBAcpPayHour")
            If objTextBox IsNot Nothing Then
                ' Val reads only the leading numeric part, so blank or non-numeric text gives 0
                ' hours instead of throwing.
                intAcpPayHour = Val(objTextBox.Text)
            End If

            objTextBox = Me.FindControl("TBAcpReturnDate")
            If objTextBox IsNot Nothing Then
                strAcpReturnDate = objTextBox.Text
            End If

            objTextBox = Me.FindControl("TBAcpPrePayDate")
            If objTextBox IsNot Nothing Then
                strAcpPrePayDate = objTextBox.Text
            End If

            ' A fresh word number for the default year is written into TBAcmWordNum.Text. The
            ' numeric record key used by every later call is read from TBAcmWordNum.ToolTip, not
            ' from this text.
            TBAcmWordNum.Text = DB.BaseSql.DAT.BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, intDefYear, 0)
            '副號
            AcmWordSubNum = "0"
            ' AcmWordSubNum is "0" on every path, whether or not TBWordSubNum exists.
            objTextBox = Me.FindControl("TBWordSubNum")
            If objTextBox IsNot Nothing Then
                AcmWordSubNum = "0"
            Else
                AcmWordSubNum = "0"
            End If

            '需求單位
            strAcmRequireDepNo = "" : strAcmRequireUserName = "" : strAcmRequireDate = ""
            objDDL = Me.FindControl("DDLRequireDep")
            If objDDL IsNot Nothing Then
                strAcmRequireDepNo = objDDL.SelectedValue
            End If

            objTextBox = Me.FindControl("TBRequireUserName")
            If objTextBox IsNot Nothing Then
                strAcmRequireUserName = objTextBox.Text
            End If

            objTextBox = Me.FindControl("TBAcmRequireDate")
            If objTextBox IsNot Nothing Then
                strAcmRequireDate = objTextBox.Text
            End If


            AcmReturnFlag = IIf(Me.CBAccPassFlag.Checked = True, "1", "0")
            AcmReturnFlag = IIf(Me.CBAcmPassFlag.Checked = True, "1", "0")

            strCateGrpFlag = ""
            objTextBox = Me.FindControl("TBCateGrpFlag")
            If objTextBox IsNot Nothing Then
                strCateGrpFlag = Trim(objTextBox.Text)
            End If

            strSelfProdFlag = ""
            chkCBox = Me.FindControl("CBSelfProdFlag")
            If chkCBox IsNot Nothing Then
                strSelfProdFlag = IIf(chkCBox.Checked, "1", "0")
            End If


            ' When TBCateGrpFlag is missing or holds only spaces, the page-level strCateGrpFlag is
            ' used instead.
            If strCateGrpFlag = "" Then strCateGrpFlag = Me.strCateGrpFlag


            Dim strAcmReserve As String
            Dim strAcmReserveWordNum As String



            ' When these reserve controls are absent, strAcmReserve and strAcmReserveWordNum stay
            ' Nothing and are inserted that way.
            chkCBox = Me.FindControl("CBAcmReserveFlag")
            If chkCBox IsNot Nothing Then
                strAcmReserve = IIf(chkCBox.Checked, "1", "0")
            End If

            objTextBox = Me.FindControl("TBAcmReserveWordNum")
            If objTextBox IsNot Nothing Then
                strAcmReserveWordNum = objTextBox.Text
            End If


            ' The visa rows are captured before anything is written. Later they are merged with
            ' the rows read after the writes, so the budget check sees both the earlier and the
            ' new allocations. The main-row insert follows, and the sub-controls then save their
            ' data.
            Dim dt = BL.ActBudgetCheck.Biz.ActDataFun.GetActVisaDT(Me.intDefYear, Val(Me.TBAcmWordNum.ToolTip), DbCn, trans)

            '新增資料
            DB.BaseSql.DAT.BaseAct.InsertActMainData( _
                          intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), strDefKidNum, _
                          AcvRcvMonth, AcvPaidMonth, AcmBgtExecDate _
                         , AcpDataKind, 0 _
                         , 0, 0, IIf(AcmBgtDepNo = DDLWorkDep.SelectedValue, Nothing, AcmBgtDepNo) _
                         , Nothing, Nothing, TBAcmWordNum.Text _
                         , AcmWordSubNum, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, AcmRcvDate _
                         , strDefTeamNo, strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing _
                         , TBEmpName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing _
                         , Val(Replace(TBAcmMoney.Text, ",", "")), AcmMemo, AcmSubMemo, 0, Nothing, 0 _
                         , AcmDocFlag, AcmAllowanceFlag, AcmSeparateFlag, AcmPayeeName, 0 _
                         , Nothing, Now, strLoginUserName, Now, strLoginUserName _
                         , AcmReturnFlag, Nothing, Nothing, strLoginUserName _
                         , Nothing, Nothing, Nothing, 0, Nothing, AcmCaseManagerNo _
                         , Nothing, Nothing, Nothing, strLoginUserName, -1, Nothing, trans, Nothing _
                         , AcmEpayExpFlag, AcmAutoTempPay _
                         , Nothing, AcmProdDepNo, AcmVisaKind, AcmProdMethod, Format(Now, "yyyy/MM/dd HH:mm:ss") _
                         , AcmAutoBid, intAcpPayHour, strAcpReturnDate, AcmProdDepName, strAcpPrePayDate _
                         , strAcmRequireDepNo, strAcmRequireUserName, strCateGrpFlag, strAcmRequireDate, strSelfProdFlag _
                         , strAcmReserve, strAcmReserveWordNum, strAcmActKind)

            ' Each attached sub-control that is present saves on the same transaction, in the
            ' fixed order 1 to 7. Controls that are Nothing are skipped.
            If Not objCtrl1 Is Nothing Then
                objCtrl1.SaveData(Nothing, trans)
            End If

            If Not objCtrl2 Is Nothing Then
                objCtrl2.SaveData(, trans)
            End If


            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(Nothing, trans)
            End If

            If Not objCtrl4 Is Nothing Then
                objCtrl4.SaveData(, trans)
            End If

            If Not objCtrl5 Is Nothing Then
                objCtrl5.SaveData(, trans)
            End If

            If Not objCtrl6 Is Nothing Then
                objCtrl6.SaveData(, trans)
            End If

            If Not objCtrl7 Is Nothing Then
                objCtrl7.SaveData(, trans)
            End If


            ' The top word number is recorded on the visa data for this record. This happens after
            ' the main insert and the sub-control saves, inside the transaction.
            CoreFun.UpdateAcmNoPrvInActVisa(Me.intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, DbCmd, DbCn, trans)

            '自動產生投標文件
            Dim intAddBidNum As Integer = 0

            ' When auto bid is checked, bid documents are generated and intAddBidNum becomes 1.
            ' The prepayment step below receives that count in two arguments, and it is 0 when no
            ' bid was made.
            Dim chkCBAutoBid As CheckBox = Me.FindControl("CBAutoBid")
            If chkCBAutoBid IsNot Nothing Then
                If chkCBAutoBid.Checked Then
                    BaseBidMDL.SaveAutoBidData(Me.intDefYear, Trim(TBAcmWordNum.ToolTip), 0, DbCmd, trans _
                                        , DbCn)
                    intAddBidNum = 1
                End If
            End If

            '自動產生預付相關資料
            Dim chkCBAutoTempPay As CheckBox = Me.FindControl("CBAutoTempPay")
            If chkCBAutoTempPay IsNot Nothing Then
                If chkCBAutoTempPay.Checked Then
                    BasePayMDL.SaveAutoTempPay(Me.intDefYear, Trim(TBAcmWordNum.ToolTip), 0, intAddBidNum, IIf(intAddBidNum > 0, intAddBidNum, 0), 1 _
                                        , DbCmd, trans, DbCn)
                End If
            End If

            '自動寫入預付款
            chkCBox = Me.FindControl("CBAcmReserveFlag")
            If chkCBox IsNot Nothing Then
                ' The reserve insert is triggered by the checkbox's ToolTip being "1", not by its
                ' Checked state. If loading InsertReserveData.txt throws, the error is swallowed,
                ' strSqlCmd stays empty, and nothing runs.
                If Val(chkCBox.ToolTip) = 1 Then

                    Dim pmsReserve As New ToolsFun.DbClass.ParameterCollection

                    Dim prmYear As New SqlClient.SqlParameter
                    With prmYear
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    pmsReserve.Add(prmYear)

                    Dim prmAcmWordNum As New SqlClient.SqlParameter
                    With prmAcmWordNum
                        .ParameterName = "@acmWordNum"
                        .Value = Me.TBAcmWordNum.Text
                    End With
                    pmsReserve.Add(prmAcmWordNum)

                    Dim prmAcmNo As New SqlClient.SqlParameter
                    With prmAcmNo
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    pmsReserve.Add(prmAcmNo)

                    Dim strSqlCmd As String = ""
                    Try
                        strSqlCmd = GetSQLTxt("InsertReserveData.txt", pmsReserve)
                    Catch ex As Exception
                    End Try

                    If strSqlCmd <> "" Then
                        ToolsFun.MsDbFun.GetDbExec(strSqlCmd, pmsReserve, Nothing, trans)
                    End If
                End If
            End If


            Dim strReserveWord As String

            objTextBox = Me.TBAcmReserveWordNum
            ' When a reserve word number is entered, the reserve balances are queried inside the
            ' transaction. Every row with ReserveMoney > 0 and MoneyLeft < 0 adds one line naming
            ' its plan, account and use codes. For example, a reserve of 100 with MoneyLeft -20
            ' adds a line. Any such row throws, which sends control to the Catch and rolls back
            ' all the writes above.
            If objTextBox IsNot Nothing Then
                If objTextBox.Text <> "" Then
                    Dim pmsReserve As New ToolsFun.DbClass.ParameterCollection

                    Dim prmYear As New SqlClient.SqlParameter
                    With prmYear
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    pmsReserve.Add(prmYear)

                    Dim prmAcmWordNum As New SqlClient.SqlParameter
                    With prmAcmWordNum
                        .ParameterName = "@acmWordNum"
                        .Value = Me.TBAcmReserveWordNum.Text
                    End With
                    pmsReserve.Add(prmAcmWordNum)

                    Dim prmAcmNo As New SqlClient.SqlParameter
                    With prmAcmNo
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    pmsReserve.Add(prmAcmNo)

                    Dim strSqlCmd As String = ""
                    Try
                        strSqlCmd = GetSQLTxt("ChkReserveMoney.txt", pmsReserve)
                    Catch ex As Exception
                        ' Unlike the other script loads, a failure to load ChkReserveMoney.txt
                        ' here is rethrown and aborts the save.
                        Throw
                    End Try

                    Dim dtRes As DataTable
                    If strSqlCmd <> "" Then
                        dtRes = ToolsFun.MsDbFun.GetDbTable(strSqlCmd, pmsReserve, Nothing, trans)
                    End If

                    dtRes.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dtRes.DefaultView.Count > 0 Then
                        For i As Integer = 0 To dtRes.DefaultView.Count - 1
                            If strReserveWord <> "" Then strReserveWord = strReserveWord & vbCrLf
                            strReserveWord = strReserveWord & "計畫代碼：" & dtRes.DefaultView.Item(i).Item("acvBizCode") & ";會計科目：" & dtRes.DefaultView.Item(i).Item("acvPlanCode") & ";用途別：" & dtRes.DefaultView.Item(i).Item("acvOutlayCode") & " 超出當初所預框的金額"
                        Next

                        Throw New Exception(strReserveWord)

                    End If

                    ' The same ChkReserveMoney script is built again and executed within the
                    ' transaction. A load failure at this point is ignored.
                    Try
                        strSqlCmd = GetSQLTxt("ChkReserveMoney.txt", pmsReserve)
                    Catch ex As Exception
                    End Try

                    If strSqlCmd <> "" Then
                        ToolsFun.MsDbFun.GetDbExec(strSqlCmd, pmsReserve, Nothing, trans)
                    End If

                End If
            End If

            ' Rows from before and after the save are merged and de-duplicated, then checked under
            ' the form-application type. Any exception from this check reaches the Catch before
            ' Commit.
            Dim dtNew = BL.ActBudgetCheck.Biz.ActDataFun.GetActVisaDT(Me.intDefYear, Val(Me.TBAcmWordNum.ToolTip), DbCn, trans)
            dt.Merge(dtNew)
            dt = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(dt)


            BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(dt, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.表單填寫申請, DbCn, , trans)

            '執行系統通過核准後續程序
            trans.Commit()

            ' These steps run after Commit, outside the transaction. If they throw,
            ' trans.Connection is already Nothing, so the Catch skips Rollback and the committed
            ' data remains. The mode "2" runs accounting approval, "3" runs the section step, and
            ' "5" runs department approval.
            If StrModFlag = "2" Then
                AccPassProcess()
            ElseIf StrModFlag = "3" Then
                SecPassProcess()
            ElseIf StrModFlag = "5" Then
                Dim intCkAutoPassFlag As Integer = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(Me.intDefYear, Trim(TBAcmWordNum.ToolTip), Me.strDefDepNo, , )
                ' Department approval runs only when CheckAutoDepPassByDepUser returns 0 for this
                ' record and department.
                If intCkAutoPassFlag = 0 Then
                    DepPassProcess()
                End If
            End If

            ' The ready flag is updated after whichever approval step ran, so it reflects the
            ' post-approval state.
            UpdateAcmReadyFlag()

            ' The sub-number check runs last, on the committed record, using the displayed word
            ' number and the ToolTip key.
            DB.DbSum.DAT.BudgetDT.ChkWordNum(Me.TBAcmWordNum.Text, "0", Nothing, Nothing, 0, Nothing, Nothing, Me.intDefYear, Trim(TBAcmWordNum.ToolTip), True) '自動檢查確保副號為複號

            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            ' The guard skips Rollback when the transaction has already committed or ended, since
            ' its Connection is then Nothing.
            If trans.Connection IsNot Nothing Then trans.Rollback()
            Return "N"
        Finally
            ' Runs on both success and failure, so the connection is always closed and released.
            DbCmd.Dispose()
            DbCn.Close()
            DbCn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Shows the count returned by GetAcmProdNum for the current year and record key taken from the
    ''' ToolTip.
    ''' </summary>
    Private Sub ShowProdNum()
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.GetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
    End Sub

    '修改會計資料賦露燈號
	Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
		' The handler does nothing while the page's ViewState marks it as in add or edit mode. It
		' acts only when the enabled CBAccPassFlag itself caused the postback, which is checked by
		' comparing the posted event source with its UniqueID.
		If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then

			'透過查詢核准總表(扣除行政，才會檢查會計)
			'解決設定行政開啟後，只要會計儲存，就會把會計資料寫入核准總表
			If Me.CBAccPassFlag.Enabled AndAlso Request.Form(postEventSourceID) = Me.CBAccPassFlag.UniqueID Then

				Dim strPayDataPassFlag As String	'核銷單是否被審核
				' A result whose Val is 0 means no payment data for this record has been reviewed.
				' Only then is accounting approval reprocessed, followed by the ready-flag update
				' in the same order UpdateAddData uses.
				strPayDataPassFlag = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(Me.intDefYear, Me.TBAcmWordNum.ToolTip, Me.TBAcmWordNum.Text, 0)
				If Val(strPayDataPassFlag) = 0 Then

					'取消審核
					Call AccPassProcess()

					'更新待確定單號
					Call UpdateAcmReadyFlag()
				Else
					' When payment data has already been reviewed, only the message is shown and
					' no approval state changes.
					ToolsFun.WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
				End If
			End If


		End If
	End Sub

End Class
