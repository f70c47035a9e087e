' Saves a new request from the form in one database transaction and, through a checkbox handler,
' runs the accounting approval step for an existing request. UpdateAddData reads every optional
' control with FindControl, so a control that is absent leaves its value at its default. It then
' inserts the main row, lets each present sub-control save its part, and writes bid,
' temporary-payment and reserve data. A budget check runs over the request's rows from before and
' after the writes. Commit follows; approval steps, the ready flag and the word-number check then
' run outside the transaction.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports BL.ActBudgetCheck.Biz
Imports ToolsFun.MsDbFun

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region " Web 表單設計工具產生的程式碼 "

#End Region

    ''' <summary>
    ''' Saves the new request and related data. It returns "Y" on success, or shows the error and
    ''' returns "N", rolling back when the transaction is not yet committed.
    ''' </summary>
    Private Function UpdateAddData() As Object
        Dim acmYear As Integer
        Dim acmMonth As Integer
        Dim strYMD As String
        Dim acmPayableDep, acmPayee, acmReviewer, acmProdKind, acmProdDepNo, acmProdTeamNo, acmProdWay As String
        Dim acpAutoBid, acpAutoTempPayFlag, acpAutoProdPayFlag As String
        Dim acmRequireDep, acmRequireMan, acmRequireDate, acmAccPassFlag, acmCateGrpFlag, acmReserveFlag, acmReserveWordNum As String
        Dim strAgentNo, strFindQry As String
        Dim strExtCode As String
        Dim dt As DataTable

        ' One connection and one transaction are opened before the Try. Every write below is
        ' passed trans, so all inserts commit or roll back together. The Finally block closes and
        ' disposes the connection on both the "Y" and the "N" paths.
        Dim conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        conn.Open()
        Dim cmd As SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.Text
        Dim trans As System.Data.SqlClient.SqlTransaction
        trans = conn.BeginTransaction
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            ' The mark date is parsed once. The textbox is then rewritten with
            ' BaseBiz.WDateToCDate of that value, so the page shows the converted form while the
            ' insert uses acmMarkDate.
            Dim acmMarkDate As String = ToolsFun.WebDateFun.StrToDate(TBAcmMarkDate.Text)
            TBAcmMarkDate.Text = BaseBiz.WDateToCDate(acmMarkDate)
            Dim acmTransKey As String = "" '車馬費的id欄位
            ' When strShowDDLOulYear is "1", the accounting year and month are fixed at 1 and
            ' acmTransKey becomes "1". Otherwise GetAccountDate is given the mark date and
            ' acmYear/acmMonth, which strYMD then uses.
            If strShowDDLOulYear = "1" Then
                acmYear = 1
                acmMonth = 1
                acmTransKey = "1"
            Else
                BaseBiz.GetAccountDate(acmMarkDate, intDefYear, intDefMonth, acmYear, acmMonth)
            End If
            acmPayableDep = objCtrl2.GetBgtDep

            ' The + is evaluated before the & operators. For example, intDefYear 113 with acmYear
            ' 1 and acmMonth 1 gives "2024/1/1".
            strYMD = intDefYear + 1911 & "/" & acmYear & "/" & acmMonth

            ' The payee comes from TBPayName when that control exists, otherwise from objCtrl1. If
            ' neither exists, acmPayee stays Nothing.
            Dim TBPayName As TextBox = Me.FindControl("TBPayName")
            If TBPayName IsNot Nothing Then
                acmPayee = TBPayName.Text
            Else
                If Not objCtrl1 Is Nothing Then
                    acmPayee = objCtrl1.GetAcmProdFac
                End If
            End If

            Dim DDLStaffName As DropDownList = Me.FindControl("DDLStaffName")
            If DDLStaffName IsNot Nothing Then
                acmReviewer = DDLStaffName.SelectedValue
            End If
            acpAutoProdPayFlag = ""
            acpAutoTempPayFlag = ""
            acpAutoBid = ""
            acmProdKind = ""
            acmProdDepNo = ""
            acmProdTeamNo = ""
            acmProdWay = ""

            Dim strAllowanceFlag As String = ""
            Dim strActDocFlag As String = ""
            Dim strSeparateFlag As String = ""

            ' Each optional checkbox yields "1" or "0" only when it is on the page; otherwise its
            ' flag keeps the "" set above. The same CheckBox variable is reused for every lookup.
            Dim CBEPayment As CheckBox = Me.FindControl("CBEPayment")
            If CBEPayment IsNot Nothing Then
                acpAutoProdPayFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            CBEPayment = Me.FindControl("CBAutoBid")
            If CBEPayment IsNot Nothing Then
                acpAutoBid = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            CBEPayment = Me.FindControl("CBAutoTempPay")
            If CBEPayment IsNot Nothing Then
                acpAutoTempPayFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            CBEPayment = Me.FindControl("CBAllowanceFlag")
            If CBEPayment IsNot Nothing Then
                strAllowanceFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            CBEPayment = Me.FindControl("CBDocFlag")
            If CBEPayment IsNot Nothing Then
                strActDocFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            Dim strSearchActFlag As String = IIf(MyWebTools.ObjCtrlTool.GetCtrlVal("CBAcmActKind") = True, "1", "0")

            CBEPayment = Me.FindControl("CBSeparateFlag")
            If CBEPayment IsNot Nothing Then
                strSeparateFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            DDLStaffName = Me.FindControl("DDLAcmProdDepCode")
            ' The selected value may hold "team:dept". For example, "T01:D05" gives team "T01" and
            ' dept "D05". A value with no colon, or with the colon at position 0 (IndexOf is not >
            ' 0), is taken whole as the dept number and the team stays "".
            If DDLStaffName IsNot Nothing Then 'acmProdTeamNo
                If DDLStaffName.SelectedValue.IndexOf(":") > 0 Then
                    acmProdTeamNo = DDLStaffName.SelectedValue.Split(":")(0)
                    acmProdDepNo = DDLStaffName.SelectedValue.Split(":")(1)
                Else
                    acmProdDepNo = DDLStaffName.SelectedValue
                End If

            End If

            DDLStaffName = Me.FindControl("DDLAcmVisaKind")
            If DDLStaffName IsNot Nothing Then
                acmProdKind = DDLStaffName.SelectedValue
            End If
            DDLStaffName = Me.FindControl("DDLAcmProdMethod")
            If DDLStaffName IsNot Nothing Then
                acmProdWay = DDLStaffName.SelectedValue
            End If

            Dim acmMemo, acmSubMemo As String
            acmMemo = ""
            acmSubMemo = ""
            Dim TBX As TextBox = Me.FindControl("TBAcmMemo")
            If TBX IsNot Nothing Then
                acmMemo = TBX.Text
            End If
            TBX = Me.FindControl("TBAcmSubMemo")
            If TBX IsNot Nothing Then
                acmSubMemo = TBX.Text
            End If

            Dim acpPayHour As Integer = 0
            Dim acpReturnDate, acpPrePayDate As String
            acpReturnDate = ""
            acpPrePayDate = ""
            TBX = Me.FindControl("TBAcpPayHour")
            If TBX IsNot Nothing Then
                ' Val reads leading digits only: "12h" gives 12, and "" or text gives 0.
                acpPayHour = Val(TBX.Text)
            End If

            TBX = Me.FindControl("TBAcpReturnDate")
            If TBX IsNot Nothing Then
                acpReturnDate = TBX.Text
            End If

            TBX = Me.FindControl("TBAcpPrePayDate")
            If TBX IsNot Nothing Then
                acpPrePayDate = TBX.Text
            End If

            ' A new word number is fetched for intDefYear and shown in TBAcmWordNum.Text before
            ' the insert. The TBAcmWordNum.ToolTip value, read with Val or Trim, is the record
            ' number passed to the later calls.
            TBAcmWordNum.Text = DB.BaseSql.DAT.BasicActFun.GetNewAcmWordNum(, , 0, , , intDefYear, ,)
            Dim acmSubWordNum As String = "0"
            TBX = Me.FindControl("TBWordSubNum")
            If TBX IsNot Nothing Then
                acmSubWordNum = "0"
            Else
                acmSubWordNum = "0"
            End If

            acmRequireDep = ""
            acmRequireMan = ""
            acmRequireDate = ""

            DDLStaffName = Me.FindControl("DDLRequireDep")
            If DDLStaffName IsNot Nothing Then
                acmRequireDep = DDLStaffName.SelectedValue
            End If
            TBX = Me.FindControl("TBRequireUserName")
            If TBX IsNot Nothing Then
                acmRequireMan = TBX.Text
            End If

            TBX = Me.FindControl("TBAcmRequireDate")
            If TBX IsNot Nothing Then
                acmRequireDate = TBX.Text
            End If

            acmAccPassFlag = IIf(CBAccPassFlag.Checked = True, "1", "0")
            acmAccPassFlag = IIf(CBAcmPassFlag.Checked = True, "1", "0")
            acmCateGrpFlag = ""
            TBX = Me.FindControl("TBCateGrpFlag")
            If TBX IsNot Nothing Then
                acmCateGrpFlag = Trim(TBX.Text)
            End If
            Dim strSelfProdFlag As String = ""
            CBEPayment = Me.FindControl("CBSelfProdFlag")
            If CBEPayment IsNot Nothing Then
                strSelfProdFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If
            ' An empty category group flag from the page falls back to strCateGrpFlag.
            If acmCateGrpFlag = "" Then
                acmCateGrpFlag = strCateGrpFlag
            End If

            CBEPayment = Me.FindControl("CBAcmReserveFlag")
            If CBEPayment IsNot Nothing Then
                ' acmReserveFlag is never initialised, so it stays Nothing when CBAcmReserveFlag
                ' is missing, unlike the flags preset to "".
                acmReserveFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            TBX = Me.FindControl("TBAcmReserveWordNum")
            If TBX IsNot Nothing Then
                acmReserveWordNum = TBX.Text
            End If

            strExtCode = ""

            TBX = Me.FindControl("txtAcmExt")
            If TBX IsNot Nothing Then
                strExtCode = TBX.Text
            End If

            ' The visa rows for this record number are read before any write. They are merged with
            ' the rows read after the writes, so the budget check sees both the old and the new
            ' state.
            Dim dtPre As DataTable = ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), conn, trans)

            Dim FileUploadManagerX As Sys.FileUploadManager.ServerControl.FileUploadManagerX
            Dim FileUploadManagerKey As String = Nothing
            FileUploadManagerX = Me.FindControl("FileUploadManagerX1")
            If FileUploadManagerX IsNot Nothing Then
                FileUploadManagerKey = FileUploadManagerX.Key
            End If

            Dim FormName As String = Nothing
            DDLStaffName = Me.FindControl("DDLAcmFormName")
            ' The form name is taken only when the doc flag is "0". A doc flag of "1", or "" when
            ' CBDocFlag is absent, gives FormName "".
            If strActDocFlag = "0" Then
                If DDLStaffName IsNot Nothing Then
                    FormName = DDLStaffName.SelectedValue
                End If
            Else
                FormName = ""
            End If

            Dim strAcmAddInMisFlag As String
            CBEPayment = Me.FindControl("CBAcmAddInMisFlag")
            If CBEPayment IsNot Nothing Then
                strAcmAddInMisFlag = IIf(CBEPayment.Checked = True, "1", "0")
            End If

            Dim strActMoney As String
            ' When strCheckModFlag is "9", the amount comes from TBAcmMoney1 instead of
            ' TBAcmMoney.
            If strCheckModFlag = "9" Then
                strActMoney = TBAcmMoney1.Text
            Else
                strActMoney = TBAcmMoney.Text
            End If
            Dim strCreditKind As String

            DDLStaffName = Me.FindControl("DDLStaffName")
            If DDLStaffName IsNot Nothing Then
                ' Split with no arguments splits on whitespace, and the second token becomes the
                ' agent number. For example, item text "A B" gives "B". A one-token text leaves
                ' strAgentNo unset.
                Dim strAry() As String = DDLStaffName.SelectedItem.Text.Split()
                If strAry.Length > 1 Then
                    strAgentNo = strAry(1)
                End If
            Else '如果系統管理員可變更原估人員
                strAgentNo = TBEmpName.Text
            End If

            DDLStaffName = Me.FindControl("DDLBPMAccount")
            If DDLStaffName IsNot Nothing Then
                strCreditKind = DDLStaffName.SelectedItem.Value
            End If
            DDLStaffName = Me.FindControl("DDLBPMAccount")
            If DDLStaffName IsNot Nothing Then
                strFindQry = DDLStaffName.SelectedItem.Text
            End If
            ' Appending "" treats Nothing and empty alike. Without a credit kind, the query text
            ' is cleared so neither value is passed on its own.
            If strCreditKind & "" = "" Then
                strFindQry = ""
            End If
            ' The main row is inserted first. The payable department is passed as Nothing when it
            ' equals the selected work department. The amount has its commas stripped before Val,
            ' so "1,250" becomes 1250.
            DB.BaseSql.DAT.BaseAct.InsertActMainData(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefKidNum, acmYear, acmMonth, _
                        strYMD, acmTransKey, 0, 0, 0, _
                        IIf(acmPayableDep = DDLWorkDep.SelectedValue, Nothing, acmPayableDep), _
                        Nothing, Nothing, TBAcmWordNum.Text, acmSubWordNum, TBAcmTopWordNum.Text, TBAcmTopWordNum.Text, acmMarkDate, strDefTeamNo, _
                        strLoginDepNo, Nothing, strLoginUserNo, DDLWorkDep.SelectedValue, Nothing, strAgentNo, Nothing, Nothing, Nothing, Nothing, _
                        Nothing, Nothing, Val(Replace(strActMoney, ",", "")), acmMemo, acmSubMemo, 0, Nothing, 0, _
                        strActDocFlag, strAllowanceFlag, strSeparateFlag, acmPayee, 0, Nothing, Now(), strLoginUserName, Now(), _
                        strLoginUserName, acmAccPassFlag, Nothing, Nothing, strLoginUserName, Nothing, Nothing, Nothing, _
                        0, Nothing, acmReviewer, Nothing, Nothing, Nothing, strLoginUserName, -1, Nothing, trans, , _
                        acpAutoProdPayFlag, acpAutoTempPayFlag, Nothing, acmProdDepNo, acmProdKind, acmProdWay, Format(Now, "yyyy/MM/dd HH:mm:ss"), acpAutoBid, _
                        acpPayHour, acpReturnDate, acmProdTeamNo, acpPrePayDate, acmRequireDep, acmRequireMan, acmCateGrpFlag, acmRequireDate, strSelfProdFlag, acmReserveFlag, acmReserveWordNum, strSearchActFlag, , strExtCode, FileUploadManagerKey, FormName, strAcmAddInMisFlag, strCreditKind, strFindQry)
            ' Each sub-control that is present saves its own data under the same transaction, in
            ' order 1 to 7, after the main row exists.
            If Not objCtrl1 Is Nothing Then '產品代墊的資料
                objCtrl1.SaveData(, trans)
            End If

            If Not objCtrl2 Is Nothing Then '簽證備查資料
                objCtrl2.SaveData(, trans)
            End If
            If Not objCtrl3 Is Nothing Then
                objCtrl3.SaveData(, trans)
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

            DB.ActComFun.DAT.CoreFun.UpdateAcmNoPrvInActVisa(intDefYear, Val(TBAcmWordNum.ToolTip), TBAcmTopWordNum.Text, cmd, conn, trans)
            Dim acpBid As Integer = 0
            CBEPayment = Me.FindControl("CBAutoBid")
            ' acpBid becomes 1 only when the auto-bid data was saved. The temporary-payment save
            ' below receives that value, so it knows whether a bid was created in this call.
            If CBEPayment IsNot Nothing Then
                If CBEPayment.Checked = True Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, cmd, trans, conn)
                    acpBid = 1
                End If
            End If
            CBEPayment = Me.FindControl("CBAutoTempPay")
            If CBEPayment IsNot Nothing Then
                If CBEPayment.Checked = True Then
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, acpBid, IIf(acpBid > 0, acpBid, 0), 1, cmd, trans, conn)
                End If
            End If
            '保留款項
            CBEPayment = Me.FindControl("CBAcmReserveFlag")
            If CBEPayment IsNot Nothing Then
                ' The reserve insert runs only when the checkbox ToolTip parses to 1. A failure in
                ' GetSQLTxt is swallowed and leaves strGetSQL empty, so the insert is then skipped
                ' rather than aborting the save.
                If Val(CBEPayment.ToolTip) = 1 Then
                    Dim dtp As New ToolsFun.DbClass.ParameterCollection
                    Dim prmParm As SqlParameter

                    prmParm = New SqlParameter()
                    With prmParm
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    dtp.Add(prmParm)
                    prmParm = New SqlParameter

                    With prmParm
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmWordNum.Text
                    End With
                    dtp.Add(prmParm)
                    prmParm = New SqlParameter

                    With prmParm
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    dtp.Add(prmParm)
                    Dim strGetSQL As String = ""
                    Try
                        strGetSQL = GetSQLTxt("InsertReserveData.txt", dtp)
                    Catch ex As Exception
                    End Try
                    If strGetSQL <> "" Then
                        GetDbExec(strGetSQL, dtp, Nothing, trans)
                    End If

                End If
            End If
            ' The reserve check runs only when a reserve word number was typed. Here @acmWordNum
            ' carries that reserve number, not the new word number. A failure to load this SQL
            ' text is rethrown, so it rolls back the whole save.
            TBX = Me.TBAcmReserveWordNum
            If TBX IsNot Nothing Then
                '保留款項金額填入才做
                If TBX.Text <> "" Then
                    Dim dtp As New ToolsFun.DbClass.ParameterCollection
                    Dim prmParm As SqlParameter

                    prmParm = New SqlParameter()
                    With prmParm
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    dtp.Add(prmParm)
                    prmParm = New SqlParameter

                    With prmParm
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmReserveWordNum.Text
                    End With
                    dtp.Add(prmParm)
                    prmParm = New SqlParameter

                    With prmParm
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With

                    dtp.Add(prmParm)
                    Dim strGetSQL As String = ""
                    Try
                        strGetSQL = GetSQLTxt("ChkReserveMoney.txt", dtp)
                    Catch ex As Exception
                        Throw
                    End Try
                    If strGetSQL <> "" Then
                        dt = GetDbTable(strGetSQL, dtp, Nothing, trans)
                    End If

                    ' Only rows with a positive reserve and a negative remainder are kept. Each
                    ' kept row adds a line naming its plan, account and outlay codes, joined by
                    ' CRLF. The thrown exception reaches the outer Catch, which shows the lines
                    ' and rolls back.
                    dt.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dt.DefaultView.Count > 0 Then
                        Dim strMsg As String = ""
                        For ii As Integer = 0 To dt.DefaultView.Count - 1
                            If strMsg <> "" Then
                                strMsg = strMsg & vbCrLf
                            End If
                            strMsg = strMsg & "計畫代碼：" & dt.DefaultView(ii).Item("acvBizCode") & ";會計科目：" & dt.DefaultView(ii).Item("acvPlanCode") & ";用途別：" & dt.DefaultView(ii).Item("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        Throw New Exception(strMsg)
                    End If
                    Try
                        strGetSQL = GetSQLTxt("ChkReserveMoney.txt", dtp)
                    Catch ex As Exception
                    End Try

                    If strGetSQL <> "" Then
                        GetDbExec(strGetSQL, dtp, Nothing, trans)
                    End If
                End If
            End If

            ' The merged set is reduced to distinct rows before CheckOverBudget with the
            ' OutSourceAdd type. Any exception from that check is also caught below, before
            ' Commit, and undoes every write.
            Dim dtCur As DataTable = ActDataFun.GetActVisaDT(intDefYear, Val(TBAcmWordNum.ToolTip), conn, trans)
            dtPre.Merge(dtCur)
            dtPre = DataTableFun.GetDistinctDT(dtPre)
            ActCheckBudget.CheckOverBudget(dtPre, EnumFun.ActBudgetCheckType.OutSourceAdd, conn, , trans)

            ' Attachments are saved inside the same transaction, stamped with the session user's
            ' name and number.
            If Not FileUploadManagerX Is Nothing Then
                Dim Fd As New Sys.FileUploadManager.FileUploadManagerData
                Fd.CreateUserName = Sys.BusinessLayer.Info.SysSessions.default_UserName
                Fd.CreateUserNo = Sys.BusinessLayer.Info.SysSessions.default_UserSysNo
                FileUploadManagerX.Save(Fd, trans)
            End If
            ' Everything below runs after Commit. After a commit, SqlTransaction.Connection is
            ' Nothing, so a failure from here on returns "N" without a rollback and the saved
            ' request remains.
            trans.Commit()

            ' Mode "2" runs the accounting pass and mode "3" the second pass. Mode "5" runs the
            ' department pass only when CheckAutoDepPassByDepUser returns 0 for this record and
            ' department.
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then
                Call SecPassProcess()
            ElseIf strModFlag = "5" Then
                Dim intAcmAutoDepPassFlag As Integer
                intAcmAutoDepPassFlag = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefDepNo)
                If intAcmAutoDepPassFlag = 0 Then
                    Call DepPassProcess()
                End If
            End If
            Call UpdateAcmReadyFlag()
            DB.DbSum.DAT.BudgetDT.ChkWordNum(TBAcmWordNum.Text, 0, , , 0, , , intDefYear, Trim(TBAcmWordNum.ToolTip), True)
            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            If trans.Connection IsNot Nothing Then trans.Rollback()
            Return "N"
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Shows the product number that GetAcmProdNum returns for the current year and the record
    ''' number held in the word-number ToolTip.
    ''' </summary>
    Private Sub ShowProdNum()
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.GetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
    End Sub


    ''' <summary>
    ''' Exits in add or edit mode, when the checkbox is disabled, or when the posted event source is
    ''' not this checkbox. The approval therefore runs only on a direct user change. A pay-data
    ''' status that parses to 0, including an empty one, runs the accounting pass and then updates
    ''' the ready flag. Any other status only shows a message that already-reviewed data cannot be
    ''' unapproved.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBAccPassFlag.CheckedChanged
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Then Exit Sub
        If CBAccPassFlag.Enabled = False Then Exit Sub
        If Request.Form(postEventSourceID) <> CBAccPassFlag.UniqueID Then Exit Sub
        Dim strACPStatus As String = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text)
        If Val(strACPStatus & "") = 0 Then
            Call AccPassProcess()
            Call UpdateAcmReadyFlag()
        Else
            ToolsFun.WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
        End If
    End Sub
End Class
