' Writes the approval flags for one application record, keyed by the year intDefYear and the
' number in TBAcmWordNum.ToolTip. It covers three kinds of approval: accounting (CBAccPassFlag),
' section head (CBSecrearyFlag) and funding unit (CBAcmUnitPassFlag). Each approval writes the
' "actMain" row, and it also writes the "actMain2" row when CBAutoBid is checked and the "actPay"
' row when CBAutoTempPay is checked. AccPassProcess and SetSecPass run all their writes on one
' connection, command and transaction, so either all of them commit or all roll back. Checkbox
' handlers act only outside add/edit mode and only when that checkbox raised the postback, then
' refresh the review status through UpdateAcmReadyFlag. The remaining helpers load SQL text from
' files under SQLFiles and fill in year and WHERE placeholders.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools.DBSQLTool
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebEditFun
Imports ToolsFun.WebDateFun

Imports DB.BasicData.DAT
Imports DB.BasicData
Imports DB.BaseSql
Imports DB.BaseSql.DAT
Imports DB.BaseSql.DAT.BasePayMDL
Imports DB.LSBAct.DAT
Imports DB.DbSum
Imports DB.DbSum.DAT
Imports UI.FlowWebService.Web
Imports DB.ActComFun.DAT

Imports BL.Act.WS
Imports BL.ActFun.Biz
Imports BL.ActBudgetCheck.Biz
Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    Private Sub AccPassProcess()  '審核處理
        Dim lngConn As SqlConnection
        Dim lngTrans As SqlTransaction
        Dim lngCmd As SqlCommand

        ' The connection and transaction exist before Try so the Finally block can always dispose
        ' them. Every update below shares them, so a failure in any write undoes all of them.
        lngConn = NewConn(Nothing, Nothing)
        lngConn.Open()

        lngCmd = lngConn.CreateCommand
        lngCmd.CommandType = CommandType.Text
        lngTrans = lngConn.BeginTransaction

        lngCmd.Connection = lngConn
        lngCmd.Transaction = lngTrans

        Try
            Dim objCBUsr As CheckBox
            Dim objTBUsr As TextBox

            Dim strPassName As String = ""  '審核人姓名
            Dim strPassDate As String = ""  '會計核章日期
            Dim strAcmPassName As String = ""  '會計人員
            Dim strPassUserName As String = strLoginUserName  '審核人員
            Dim strPassTime As String = ""
            Dim strSecrearyPassName As String = ""  '處核姓名

            ' -1 is the value sent when the amount box is blank or when accounting approval is
            ' being cleared.
            Dim dblAcmPassMoney As Double = -1  '實支決算數
            Dim strAcmPassMemo As String = ""

            objTBUsr = FindControl("TBAcmPassMemo")  '會計決算註記
            If objTBUsr IsNot Nothing Then strAcmPassMemo = objTBUsr.Text

            objCBUsr = FindControl("CBAccPassFlag")
            If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked Then
                '-----會計日期-----
                objTBUsr = FindControl("TBAcmPassDate")
                If objTBUsr IsNot Nothing AndAlso Trim(objTBUsr.Text) <> "" Then
                    ' Appending "" turns a Nothing result from StrToDate into an empty string,
                    ' which the next line then replaces with today's date.
                    strPassDate = StrToDate(Trim(objTBUsr.Text), 0) & ""
                End If
                If strPassDate = "" Then strPassDate = Date.Today.Date

                objTBUsr = FindControl("TBAcmPassMoney")  '實支決算數
                If objTBUsr IsNot Nothing Then
                    If Trim(objTBUsr.Text) = "" Then
                        dblAcmPassMoney = -1
                    Else
                        ' Thousands separators are removed before Val, so "12,500" gives 12500.
                        ' Val stops at the first character it cannot read and gives 0 when there
                        ' are no leading digits.
                        dblAcmPassMoney = Val(Replace(Trim(objTBUsr.Text), ",", ""))
                    End If
                End If

                '****(自動)生產單位/經費單位/處核不用了****
                CBAcmUnitPassFlag.Checked = True  '一併設定
                CBSecrearyFlag.Checked = True  '一併設定

            Else  '取消會計核章
                ' Clearing accounting resets the date and amount so the accounting row is written
                ' back as unapproved.
                strPassDate = ""
                strPassName = ""
                strAcmPassName = ""
                dblAcmPassMoney = -1

                If CBSecrearyFlag.Visible = True Then  '1-處核代
                    If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBSecrearyFlag.ToolTip = ""
                        CBSecrearyFlag.Checked = False
                        If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then  '單位
                            CBAcmUnitPassFlag.ToolTip = ""
                            CBAcmUnitPassFlag.Checked = False
                        End If
                    End If
                Else  '2-會計代 or 4-經費單位代

                    If strBtnFlag = "會計" Then
                        If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > -1 Then  '處
                            CBSecrearyFlag.ToolTip = ""
                            CBSecrearyFlag.Checked = False
                        End If
                    End If
                    If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then  '單位
                        CBAcmUnitPassFlag.ToolTip = ""
                        CBAcmUnitPassFlag.Checked = False
                    End If

                End If
            End If
            '得到另一筆資料
            Dim intNumber_p As Integer = 0
            ' intNumber_b becomes 1 once the purchase-request row has been written. It is then
            ' passed, along with intNumber_p, to the temporary-payment write.
            Dim intNumber_b As Integer = 0
            '****(自動)生產單位/經費單位/處核不用了****

            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then  '只沒有代核經單時，才判斷-(代)的狀況
                '-----處核-----
                UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName & "-(代)", Nothing, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)

            End If

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then  '只沒有代核經單時，才判斷-(代)的狀況
                '-----單位核-----
                UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strPassDate, strLoginUserName & "-(代)", dblAcmPassMoney, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位

                ' The electronic-receipt choice is locked as soon as unit approval has been
                ' written.
                objCBUsr = FindControl("CBEPayment")  '電子收據
                If objCBUsr IsNot Nothing Then objCBUsr.Enabled = False  '不給改

                objCBUsr = FindControl("CBAutoBid")  '產生請購單
                If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                    UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strPassDate, strLoginUserName & "-(代)", dblAcmPassMoney, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位
                    intNumber_b = 1   '單位核報資料給請購單
                End If

                objCBUsr = FindControl("CBAutoTempPay")  '產生暫付款
                If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                    ' The temporary-payment row is written after the purchase-request row, so
                    ' intNumber_b already shows whether that row was written.
                    UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strPassDate, strLoginUserName & "-(代)", dblAcmPassMoney, intNumber_p, intNumber_b, intDefYear, 1, -1, Nothing, lngConn, lngCmd, lngTrans)   '更新經費單位核印欄位
                End If
            End If

            '-----會計-----
            BaseAct.UpdateAccPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked = True, "1", "0"), strPassDate, strLoginUserName, dblAcmPassMoney, -1, -1, strAcmPassMemo, lngConn, lngCmd, lngTrans, Nothing)
            ' This is repeated here because the unit block above is skipped when the unit approval
            ' already has an approver.
            objCBUsr = FindControl("CBEPayment")  '電子收據
            If objCBUsr IsNot Nothing Then objCBUsr.Enabled = False  '不給改

            objCBUsr = FindControl("CBAutoBid")  '產生請購單
            If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                ' The purchase-request row's accounting write sends -1 as the amount and no memo,
                ' unlike the main row.
                BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked = True, "1", "0"), strPassDate, strLoginUserName, -1, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)
                intNumber_b = 1   '單位核報資料給請購單
            End If

            objCBUsr = FindControl("CBAutoTempPay")  '產生暫付款
            If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                ' The temporary-payment accounting write uses the user's own name with no "-(代)"
                ' marker, because this is the direct accounting approval.
                BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), intDefYear, 1, IIf(CBAccPassFlag.Checked = True, "1", "0"), strPassDate, -1, 0, Nothing, strLoginUserName, intNumber_p, intNumber_b, lngConn, lngCmd, lngTrans, Nothing)
            End If

            ' The commit is reached only after every write has succeeded. Checkbox and ToolTip
            ' changes made above stay on the page even when the writes roll back.
            lngTrans.Commit()

        Catch ex As Exception
            lngTrans.Rollback()
            ' The error is shown to the user instead of being rethrown, so the caller carries on
            ' after a rollback.
            WebMsgFun.Show(ex.Message)

        Finally
            lngTrans.Dispose()
            lngCmd.Dispose()
            lngConn.Close()
            lngConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The add/edit test keeps approvals from being written while the form is being filled in. The
    ''' form-field test makes sure this checkbox itself raised the postback, not a later event that
    ''' only carries its changed state.
    ''' </summary>
    Protected Sub CBSecrearyFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBSecrearyFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled AndAlso Request.Form(Page.postEventSourceID) = CBSecrearyFlag.UniqueID Then
                SecPassProcess()  '處核處理
                UpdateAcmReadyFlag()
            End If

        End If
    End Sub

    Private Sub SetSecPass()  '處
        Dim lngConn As SqlConnection
        Dim lngTrans As SqlTransaction
        Dim lngCmd As SqlCommand

        lngConn = NewConn(Nothing, Nothing)
        lngConn.Open()

        lngCmd = lngConn.CreateCommand
        lngCmd.CommandType = CommandType.Text
        lngTrans = lngConn.BeginTransaction

        lngCmd.Connection = lngConn
        lngCmd.Transaction = lngTrans

        Try
            Dim objCBUsr As CheckBox

            Dim strSecrearyDate As String  '處核名章日期

            ' The date comes from objCtrl3.GetAcmQuotDate. An empty or unparsable value falls back
            ' to today's date.
            strSecrearyDate = objCtrl3.GetAcmQuotDate()  '報價單日期

            If strSecrearyDate = "" Then
                strSecrearyDate = Date.Today.Date
            Else
                strSecrearyDate = StrToDate(strSecrearyDate, 0) & ""
                If strSecrearyDate = "" Then
                    strSecrearyDate = Date.Today.Date
                End If
            End If

            '****(自動)生產單位/經費單位/處核不用了****
            If CBSecrearyFlag.Checked = True Then  '一併設定
                ' Unit approval follows the section-head check. On cancel, a unit approval made by
                ' a named approver (no marker after position 0) is left untouched.
                CBAcmUnitPassFlag.Checked = True  '一併設定
            Else  '取消處核核印
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then  '單位
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If
            End If

            '得到另一筆資料
            Dim intNumber_p As Integer = 0
            Dim intNumber_b As Integer = 0
            '****(自動)生產單位/經費單位/處核不用了****

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then  '只沒有代核經單時，才判斷-(代)的狀況
                '-----單位核-----
                UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位

                ' The receipt choice is locked as soon as the unit approval has been written here
                ' as well.
                objCBUsr = FindControl("CBEPayment")  '電子收據
                If objCBUsr IsNot Nothing Then objCBUsr.Enabled = False  '不給改

                objCBUsr = FindControl("CBAutoBid")  '產生請購單
                If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                    ' The unit writes on this path send 0 as the amount, where AccPassProcess
                    ' sends the entered settled amount.
                    UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位
                    intNumber_b = 1   '單位核報資料給請購單
                End If

                objCBUsr = FindControl("CBAutoTempPay")  '產生暫付款
                If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                    ' The temporary-payment unit write sends -1 in the amount position instead of
                    ' 0.
                    UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName & "-(代)", -1, intNumber_p, intNumber_b, intDefYear, 1, -1, Nothing, lngConn, lngCmd, lngTrans)   '更新經費單位核印欄位
                End If

            End If

            '-----處核-----
            UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName, Nothing, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)

            lngTrans.Commit()

        Catch ex As Exception
            lngTrans.Rollback()
            ' Because the error is caught here, SecPassProcess still refreshes the review status
            ' after a rollback.
            WebMsgFun.Show(ex.Message)

        Finally
            lngTrans.Dispose()
            lngCmd.Dispose()
            lngConn.Close()
            lngConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Approval goes ahead only if a production number can be generated first. If none is produced,
    ''' nothing is written. Cancelling skips numbering and always writes.
    ''' </summary>
    Private Sub SecPassProcess()  '處核處理
        If CBSecrearyFlag.Checked = True Then  '一併設定
            If SetProdNum() = "Y" Then  '產生日期編碼
                SetSecPass()
            End If
        Else  '取消處核核印
            SetSecPass()
        End If
        UpdateAcmReadyFlag()
    End Sub

    ''' <summary>
    ''' Asks BaseAct.SetAcmProdNum for the record's number and shows it in LBProdNum. Returns "Y"
    ''' when a number came back, otherwise "N".
    ''' </summary>
    Private Function SetProdNum() As String  '設定生產編號
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.SetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
        Return IIf(LBProdNum.Text <> "", "Y", "N")
    End Function

    Protected Sub CBAcmUnitPassFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled AndAlso Request.Form(Page.postEventSourceID) = CBAcmUnitPassFlag.UniqueID Then

                ' Only a result of 0 lets approval continue. Any other value shows the same
                ' message about other units' budgets.
                Dim intDep As Integer = BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefDepNo, Nothing, Nothing)

                If intDep = 0 Then   'OK為0,1(已設定).2(沒權限).其他(未完成填寫)
                    ' The plan check must return exactly "OK". Any other text is shown to the user
                    ' as the reason for refusing.
                    Dim strPlan As String = ChkPlanOulDataM(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text)  '單位核檢查內容
                    If strPlan = "OK" Then
                        DepPassProcess()  '經費單位核處理
                        UpdateAcmReadyFlag()
                    Else
                        WebMsgFun.Show(strPlan)
                    End If
                Else
                    WebMsgFun.Show("本筆資料有使用到其他經費單位的預算，無法審核。")
                End If
            End If
        End If
    End Sub

    Private Sub DepPassProcess()  '經費單位核處理
        Dim lngConn As SqlConnection
        Dim lngCmd As SqlCommand
        Dim lngTrans As SqlTransaction

        Dim blnOpenTrans As Boolean  '是否要自行開交易
        blnOpenTrans = CheckConnection(lngCmd, lngTrans, lngConn)

        Try
            Dim strSecrearyDate As String  '處核印日期

            ' The date is always empty when the inner check runs, so approval uses today's date
            ' and cancellation sends an empty date.
            strSecrearyDate = ""
            If CBAcmUnitPassFlag.Checked = True Then  '經費單位核
                If strSecrearyDate = "" Then  '沒有設的話，就帶當天的....
                    strSecrearyDate = Date.Today.Date
                End If
            Else  '取消經費單位核印
                strSecrearyDate = ""
            End If

            UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName, 0, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位

            '得到另一筆資料
            Dim intNumber_p As Integer = 0
            Dim intNumber_b As Integer = 0

            ' The receipt choice is locked whether approval is being set or cleared.
            Dim objCBUsr As CheckBox = FindControl("CBEPayment")  '電子收據
            If objCBUsr IsNot Nothing Then objCBUsr.Enabled = False  '不給改

            objCBUsr = FindControl("CBAutoBid")  '產生請購單
            If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName, 0, -1, -1, Nothing, lngConn, lngCmd, lngTrans, Nothing)  '更新經費單位核印欄位
                intNumber_b = 1   '單位核報資料給請購單
            End If

            objCBUsr = FindControl("CBAutoTempPay")  '產生暫付款
            If objCBUsr IsNot Nothing AndAlso objCBUsr.Checked = True Then
                ' intNumber_b is 1 here only if the purchase-request row was written just above.
                UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strSecrearyDate, strLoginUserName, -1, intNumber_p, intNumber_b, intDefYear, 1, -1, Nothing, lngConn, lngCmd, lngTrans)   '更新經費單位核印欄位
            End If

            If blnOpenTrans = True Then lngTrans.Commit()

        Catch ex As Exception
            If blnOpenTrans = True Then lngTrans.Rollback()
            WebMsgFun.Show(ex.Message)

        Finally
            If blnOpenTrans = True Then lngTrans.Dispose()
            If blnOpenTrans = True Then lngCmd.Dispose()
            If blnOpenTrans = True Then lngConn.Close()
            If blnOpenTrans = True Then lngConn.Dispose()
        End Try
    End Sub

    Private Sub AutoSetBgtDepData()  '自動設定預算書的單位
        ' Stores the selected department's value in objCtrl2 under the department's display text.
        objCtrl2(DDLWorkDep.SelectedItem.Text) = DDLWorkDep.SelectedValue
    End Sub

    '選好審核狀態後顯示資料，並帶出編號/名稱
    Protected Sub DDLSortPassFlag_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        LoadSortData()
    End Sub

    Private Sub LoadSortData()  '載入排序資料
        ' The grid index is cleared before rebinding so that no row stays selected from the
        ' previous filter.
        ClearGrid1Index()  '清除 Grid1  Index
        ' The selected month is passed as both the start and the end of the range, so the grid
        ' lists that one month for the chosen department.
        BindGrid1Data(-1, Nothing, DDLSortMonth.SelectedValue, DDLSortMonth.SelectedValue, Nothing, DDLSortDep.SelectedValue, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub DDLWorkDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLWorkDep.SelectedIndexChanged
        ' The budget department is set before the staff list reloads, so both follow the newly
        ' chosen department.
        AutoSetBgtDepData()
        LoadDDLStaffData()
    End Sub

    Private Function GetWorkUserTel(ByVal parAcmEmpNo As String) As String  '取得製作人員電話號碼
        Dim strSql As String
        ' Returns payTel1, or payTel2 when payTel1 is NULL, for the code with payKind '1'. Single
        ' quotes in the code are doubled so the code stays inside one string literal.
        strSql = " Select IsNull(payTel1, payTel2) As Tel From basPayName Where payCode='" & Replace(parAcmEmpNo & "", "'", "''") & "' And payKind='1' "

        ' Appending "" returns an empty string when no row or value is found.
        Return GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & ""
    End Function


    '更新審核記錄
    Private Sub UpdateAcmReadyFlag()
        ' Both refreshes run after the approval methods have already committed or rolled back, and
        ' they use the trimmed ToolTip as the record number.
        UpdateActReadyFlag("actMainStage", "actMain", intDefYear, Trim(TBAcmWordNum.ToolTip), 0, 0, Nothing, Nothing, Nothing)  '更新審核狀態
        UpdateAutoSaveDataReadyFlag(intDefYear, Trim(TBAcmWordNum.ToolTip), 0, Nothing, Nothing, Nothing)  '更新暫存檔審核記錄為1
    End Sub

    '從文字檔讀取SQL字串
    Private Function ReadFromTextFile(ByVal parFilePath As String) As String
        ' Reads the whole file as one string. The reader is closed in Finally whether or not the
        ' read succeeds.
        Dim objInput As System.IO.StreamReader
        Try
            objInput = System.IO.File.OpenText(parFilePath)
            Dim strInput As String = objInput.ReadToEnd()

            Return strInput
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        Finally
            If objInput IsNot Nothing Then objInput.Close()
        End Try
    End Function
    '組出完整的要執行的SQL字串(第二個參數可帶入WHERE文字)
    Private Function GetSQLTxt(ByVal parSqlFileName As String, Optional ByVal parWhereTxt As String = Nothing) As String
        ' Looks up the named file under the SQLFiles folder of the site root.
        Dim strFilePathString As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim strSqlTxt As String = ReadFromTextFile(strFilePathString)  '讀取原始SQL字串

        '進行代換動作....
        Dim strTableYear As String = "Y" & Right("0" & intDefYear, 3)  '表格年度
        Dim strCodCodeVer As String = intDefYear
        Dim strWhereTxt As String = ""
        ' A missing WHERE text becomes "", so {@parWhereTxt} is removed from the SQL entirely.
        strWhereTxt = parWhereTxt & ""  'WHERE文字

        strSqlTxt = strSqlTxt.Replace("{@parCodCodeVer}", strCodCodeVer).Replace("{@parTableYear}", strTableYear).Replace("{@parWhereTxt}", strWhereTxt)

        Return strSqlTxt
    End Function
    '組出完整的要執行的SQL字串(第二個參數帶入變數陣列)
    Private Function GetSQLTxt(ByVal parSqlFileName As String, ByVal parParams As ToolsFun.DbClass.ParameterCollection, Optional ByVal parWhereTxt As String = Nothing) As String
        ' Works like the overload above, then also fills one placeholder for each parameter in the
        ' collection.
        Dim strFilePathString As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim strSqlTxt As String = ReadFromTextFile(strFilePathString)  '讀取原始SQL字串

        '進行代換動作....
        Dim strTableYear As String = "Y" & Right("0" & intDefYear, 3)  '表格年度
        Dim strCodCodeVer As String = intDefYear
        Dim strWhereTxt As String = ""
        strWhereTxt = parWhereTxt & ""  'WHERE文字

        strSqlTxt = strSqlTxt.Replace("{@parCodCodeVer}", strCodCodeVer).Replace("{@parTableYear}", strTableYear).Replace("{@parWhereTxt}", strWhereTxt)
        ' The fixed placeholders are replaced first. After that, a parameter named "@parDep" fills
        ' every "{@parDep}", working through the parameters in collection order.
        For Each param As Data.SqlClient.SqlParameter In parParams
            ' Each {name} placeholder is replaced with the parameter's value as text, not bound as
            ' a SQL parameter.
            strSqlTxt = strSqlTxt.Replace("{" & param.ParameterName & "}", param.Value)
        Next

        Return strSqlTxt
    End Function

End Class
