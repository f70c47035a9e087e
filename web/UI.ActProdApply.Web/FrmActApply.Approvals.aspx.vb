' Handles the approval checkboxes on the act-apply page: secretary confirmation, unit confirmation
' and final approval. Each one writes its flag, date, user and amount for the record keyed by
' TBAcmWordNum.ToolTip in year intDefYear. Each write path opens one SQL transaction and updates
' actMain, then actMain2 when CBAutoBid is checked and actPay when CBAutoTempPay is checked, and
' it commits only if every update succeeds. The checkbox handlers act only outside add/edit mode
' and only when their own box caused the postback, then refresh the ready flags. Helpers also
' expand SQL text templates from the SQLFiles folder and look up a staff phone number.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools
Imports ToolsFun
Imports AppCtrls
Imports DB.BaseSql.DAT
Imports DB.ActComFun.DAT
Imports BL.Act.WS
Imports BL.ActFun.Biz
Imports ComponentArt.Web.UI
Imports System.IO
Imports System.Web

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' This field is declared here, but AccPassProcess reaches the box through
    ''' FindControl("TBAcmPassDate") and skips the date read when that lookup returns Nothing.
    ''' </summary>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    ' 「年度」
    ' 「申請單位」
    ' 「登入者帳號」
    ' 「拆併帳頁面」
    ' 「合併列印收結文」

    '核定的選項
    Private Sub AccPassProcess()
        ' The method opens its own connection and transaction and passes both to every BaseAct and
        ' BasePayMDL call below, so the unit-pass, final-pass and payment updates commit or roll
        ' back together.
        Dim tmpConn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        tmpConn.Open()
        Dim tmpCmd As SqlClient.SqlCommand = tmpConn.CreateCommand
        tmpCmd.CommandType = CommandType.Text
        Dim tmpTran As SqlClient.SqlTransaction = tmpConn.BeginTransaction()
        tmpCmd.Connection = tmpConn
        tmpCmd.Transaction = tmpTran
        Try
            Dim tmpCb As CheckBox
            Dim tmpTB As TextBox
            Dim tmpAcmPassMemo As String = ""
            Dim tmpAcmPassDate As String = ""
            Dim tmpAcmPassKind As String = ""
            Dim tmpAcmPassEmp As String = strLoginUserName
            Dim tmpAcmQuotEmp As String = ""
            Dim tmpAcmApply As String = ""
            Dim tmpAcmInDep As String = ""
            Dim tmpAcmProdMoney As Double = -1
            ' Each FindControl lookup is null-checked, so a missing control leaves its default: an
            ' empty memo, an empty date and an amount of -1.
            tmpTB = FindControl("TBAcmPassMemo")
            If tmpTB IsNot Nothing Then
                tmpAcmPassMemo = tmpTB.Text
            End If
            tmpCb = FindControl("CBAccPassFlag")
            If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then '有勾選時才做，沒勾選代表尚未確認，清空資料
                tmpTB = FindControl("TBAcmPassDate")
                If tmpTB IsNot Nothing Then
                    If Trim(tmpTB.Text) <> "" Then
                        ' Concatenating an empty string turns a Nothing result from StrToDate into
                        ' "", which then falls through to today's date below.
                        tmpAcmPassDate = WebDateFun.StrToDate(Trim(tmpTB.Text), 0) & "" '補上F1尚未關網頁就按下存檔時，儲存空白不會自動補值問題
                    End If
                End If
                If tmpAcmPassDate = "" Then
                    ' Assigning a Date to a String uses the current culture's short date format.
                    tmpAcmPassDate = DateTime.Today.Date
                End If
                tmpTB = FindControl("TBAcmPassMoney")
                If tmpTB IsNot Nothing Then
                    If Trim(tmpTB.Text) = "" Then
                        tmpAcmProdMoney = -1
                    Else
                        ' Commas are stripped before Val, so "1,234.5" becomes 1234.5. Text that
                        ' Val cannot read, such as "abc", gives 0, while an empty box keeps -1.
                        tmpAcmProdMoney = Val(Replace(Trim(tmpTB.Text), ",", ""))
                    End If
                End If
                '代理時,陪同核定
                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True

            Else
                ' Unchecking clears the date and the amount. It resets a secretary or unit box
                ' only when that box's tooltip holds "-(代)" after its first character (IndexOf >
                ' 0); boxes whose tooltip lacks the marker stay as they are.
                tmpAcmPassDate = ""
                tmpAcmPassKind = ""
                tmpAcmQuotEmp = ""
                tmpAcmProdMoney = -1
                ' When the secretary box is visible, the unit box is reset only if the secretary
                ' box was reset as well; otherwise only the unit box is tested.
                If CBSecrearyFlag.Visible = True Then '秘書確認
                    If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBSecrearyFlag.ToolTip = ""
                        CBSecrearyFlag.Checked = False
                        If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                            CBAcmUnitPassFlag.ToolTip = ""
                            CBAcmUnitPassFlag.Checked = False
                        End If
                    End If
                Else '單位承辦人確認
                    If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBAcmUnitPassFlag.ToolTip = ""
                        CBAcmUnitPassFlag.Checked = False
                    End If
                End If
            End If
            Dim IntActTempNumA As Integer = 0
            Dim IntActTempNumB As Integer = 0
            '秘書確認時
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then
                ' The update runs only when the tooltip is empty or consists solely of "｜"
                ' characters, which is also the state the reset above leaves. The user is recorded
                ' with the "-(代)" suffix.
                BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, _
                IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName & "-(代)", Nothing, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran, Nothing)
            End If
            '單位確認時
            If (CBAcmUnitPassFlag.ToolTip.Replace("｜", "")) = "" Then
                ' The unit flag follows the same tooltip rule. This path passes tmpAcmPassDate and
                ' the parsed amount, while SetSecPass and DepPassProcess pass 0 to actMain.
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmPassDate, strLoginUserName & "-(代)", tmpAcmProdMoney, -1, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran, Nothing)
                tmpCb = FindControl("CBEPayment")
                If tmpCb IsNot Nothing Then '按過單位確認時,電子交易及自動編陪同核定不可再修改
                    tmpCb.Enabled = False
                End If
                tmpCb = FindControl("CBAutoBid")
                If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                    BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmPassDate, strLoginUserName & "-(代)", tmpAcmProdMoney, -1, -1, Nothing, _
                    tmpConn, tmpCmd, tmpTran, Nothing)
                    ' IntActTempNumB becomes 1 only after the actMain2 row is written, and it is
                    ' then passed to the actPay update. IntActTempNumA stays 0 throughout.
                    IntActTempNumB = 1 '有自動編陪同核定才會執行
                End If
                tmpCb = FindControl("CBAutoTempPay")
                If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                    BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), _
                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmPassDate, strLoginUserName & "-(代)", tmpAcmProdMoney, IntActTempNumA, IntActTempNumB, intDefYear, 1, -1, Nothing, _
                    tmpConn, tmpCmd, tmpTran)
                End If
            End If
            '核定日期
            BaseAct.UpdateAccPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), _
            IIf(CBAccPassFlag.Checked = True, "1", "0"), tmpAcmPassDate, strLoginUserName, tmpAcmProdMoney, -1, -1, tmpAcmPassMemo, _
            tmpConn, tmpCmd, tmpTran, Nothing)
            ' The final-approval update above runs whether or not the tooltip tests passed, and it
            ' uses the plain login name and the memo. CBEPayment is locked here even when the unit
            ' block was skipped.
            tmpCb = FindControl("CBEPayment")
            If tmpCb IsNot Nothing Then '按過單位確認時,電子交易及自動編陪同核定不可再修改
                tmpCb.Enabled = False
            End If
            tmpCb = FindControl("CBAutoBid")
            If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                ' The actMain2 copy receives amount -1 and no memo, unlike the actMain update.
                BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAccPassFlag.Checked = True, "1", "0"), tmpAcmPassDate, strLoginUserName, -1, -1, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran, Nothing)
                IntActTempNumB = 1 '有自動編陪同核定才會執行
            End If
            tmpCb = FindControl("CBAutoTempPay")
            If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                ' BasePayMDL.UpdateAccPassFlag takes its arguments in a different order from the
                ' BaseAct version: the year and 1 come before the flag.
                BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), _
                intDefYear, 1, IIf(CBAccPassFlag.Checked = True, "1", "0"), _
                tmpAcmPassDate, -1, 0, Nothing, strLoginUserName, IntActTempNumA, IntActTempNumB, tmpConn, tmpCmd, tmpTran, Nothing)
            End If
            '所有動作都成功才commit
            tmpTran.Commit()
        Catch ex As Exception
            ' Any exception rolls back every update made in this call and shows its message to the
            ' user.
            tmpTran.Rollback() : WebMsgFun.Show(ex.Message)
        Finally
            ' This cleanup runs after both success and failure.
            tmpTran.Dispose() : tmpCmd.Dispose() : tmpConn.Close() : tmpConn.Dispose()
        End Try
    End Sub

    Protected Sub CBSecrearyFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBSecrearyFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then '新增和修改狀態將忽略
            ' Request.Form(postEventSourceID) reads the posted __EVENTTARGET value. The code
            ' therefore proceeds only when this checkbox caused the postback, not when its change
            ' is merely detected during another control's postback.
            If CBSecrearyFlag.Enabled = True AndAlso Request.Form(Me.postEventSourceID) = CBSecrearyFlag.UniqueID Then
                SecPassProcess()
                ' SecPassProcess has already refreshed the ready flags, so this call refreshes
                ' them a second time.
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    Private Sub SetSecPass()
        Dim tmpConn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        tmpConn.Open()
        Dim tmpCmd As SqlClient.SqlCommand = tmpConn.CreateCommand
        tmpCmd.CommandType = CommandType.Text
        Dim tmpTran As SqlClient.SqlTransaction = tmpConn.BeginTransaction()
        tmpCmd.Connection = tmpConn
        tmpCmd.Transaction = tmpTran

        Try
            '取日期,一定要有,秘書確認時蓋的章與取得日期相同,既使沒有勾選或改不同日期
            Dim tmpAcmQuotDate As String = objCtrl3.GetAcmQuotDate
            ' The quote date must have a value. An empty or unparseable date from objCtrl3 falls
            ' back to today, even when the secretary box is unchecked.
            If tmpAcmQuotDate = "" Then
                tmpAcmQuotDate = DateTime.Today.Date
            Else
                tmpAcmQuotDate = WebDateFun.StrToDate(tmpAcmQuotDate, 0) & ""
                If tmpAcmQuotDate = "" Then
                    tmpAcmQuotDate = DateTime.Today.Date
                End If
            End If

            ' Checking the secretary box also checks the unit box. Unchecking it clears the unit
            ' box only when the unit box's tooltip carries "-(代)" after its first character.
            If CBSecrearyFlag.Checked = True Then
                CBAcmUnitPassFlag.Checked = True
            Else '秘書確認都不打勾---
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If
            End If
            Dim IntActTempNumA As Integer = 0
            Dim IntActTempNumB As Integer = 0
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then '一般時單位確認不可反悔
                ' This writes amount 0 to actMain, while the actPay update below receives -1.
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran, Nothing)
                Dim tmpCb As CheckBox = FindControl("CBEPayment")
                If tmpCb IsNot Nothing Then '按過單位確認時,電子交易及自動編陪同核定不可再修改
                    tmpCb.Enabled = False
                End If
                tmpCb = FindControl("CBAutoBid")
                If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                    BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, _
                    tmpConn, tmpCmd, tmpTran, Nothing)
                    IntActTempNumB = 1 '有自動編陪同核定才會執行
                End If
                tmpCb = FindControl("CBAutoTempPay")
                If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                    BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), _
                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName & "-(代)", -1, IntActTempNumA, IntActTempNumB, intDefYear, 1, -1, Nothing, _
                    tmpConn, tmpCmd, tmpTran)
                End If
            End If

            '秘書確認時
            BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, _
            IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName, Nothing, -1, Nothing, _
            tmpConn, tmpCmd, tmpTran, Nothing)

            '所有動作都成功才commit
            tmpTran.Commit()
        Catch ex As Exception
            tmpTran.Rollback() : WebMsgFun.Show(ex.Message)
        Finally
            tmpTran.Dispose() : tmpCmd.Dispose() : tmpConn.Close() : tmpConn.Dispose()
        End Try
    End Sub

    Private Sub SecPassProcess()
        ' Checking requires SetProdNum to produce a product number first; if it returns "N",
        ' nothing is written but the ready flags are still refreshed. Unchecking writes straight
        ' away.
        If CBSecrearyFlag.Checked = True Then
            If SetProdNum() = "Y" Then
                SetSecPass()
            End If
        Else
            SetSecPass()
        End If
        UpdateAcmReadyFlag() '更新主控檔
    End Sub

    Private Function SetProdNum() As String
        ' The result of SetAcmProdNum is shown in LBProdNum, and any non-empty text counts as
        ' success.
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.SetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
        Return IIf(LBProdNum.Text <> "", "Y", "N")
    End Function

    Protected Sub CBAcmUnitPassFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then '新增和修改狀態將忽略
            If CBAcmUnitPassFlag.Enabled = True AndAlso Request.Form(Me.postEventSourceID) = CBAcmUnitPassFlag.UniqueID Then
                '2011-09-26檢查是否為本單位帶着其他單位版次,有需要檢查同仁職稱組該目前版次是否有確認時才能確認
                Dim HaveOtherDepData As Integer = DataChecker.CheckAutoDepPassByDepUser(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), strDefDepNo, Nothing, Nothing)
                ' A non-zero result from CheckAutoDepPassByDepUser blocks the unit confirmation
                ' with a message. A zero result then requires ChkPlanOulDataM to return exactly
                ' "OK"; any other text is shown to the user as the error.
                If HaveOtherDepData = 0 Then
                    ' CInt throws on a non-numeric tooltip, whereas the write paths use Val and
                    ' would get 0 for the same text.
                    Dim strCheckResult As String = CoreFun.ChkPlanOulDataM(intDefYear, CInt(TBAcmWordNum.ToolTip), TBAcmWordNum.Text)
                    If strCheckResult = "OK" Then
                        DepPassProcess()
                        UpdateAcmReadyFlag() '更新主控檔
                    Else
                        Call WebMsgFun.Show(strCheckResult)
                    End If
                Else
                    Call WebMsgFun.Show("本筆資料有使用到其他經費單位的預算，無法審核。")
                End If

            End If
        End If
    End Sub

    Private Sub DepPassProcess()
        Dim tmpConn As SqlClient.SqlConnection
        Dim tmpCmd As SqlClient.SqlCommand
        Dim tmpTran As SqlClient.SqlTransaction
        ' CheckConnection supplies the connection, command and transaction that the updates below
        ' use.
        Dim tmpAddClick As Boolean = DBSQLTool.CheckConnection(tmpCmd, tmpTran, tmpConn)
        Try
            Dim tmpAcmQuotDate As String = ""
            ' Checking the box stamps today's date, and unchecking sends an empty date. Because
            ' tmpAcmQuotDate starts empty, the inner test always passes.
            If CBAcmUnitPassFlag.Checked Then
                If tmpAcmQuotDate = "" Then
                    tmpAcmQuotDate = DateTime.Today.Date
                End If
            Else
                tmpAcmQuotDate = ""
            End If
            ' The plain login name is recorded here, with no "-(代)" suffix, together with amount
            ' 0.
            BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), _
            IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName, 0, -1, -1, Nothing, _
            tmpConn, tmpCmd, tmpTran, Nothing)
            Dim IntActTempNumA As Integer = 0
            Dim IntActTempNumB As Integer = 0
            ' CBEPayment is locked whether the unit box was checked or unchecked.
            Dim tmpCb As CheckBox = FindControl("CBEPayment")
            If tmpCb IsNot Nothing Then '按過單位確認時,電子交易及自動編陪同核定不可再修改
                tmpCb.Enabled = False
            End If
            tmpCb = FindControl("CBAutoBid")
            If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName, 0, -1, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran, Nothing)
                IntActTempNumB = 1 '有自動編陪同核定才會執行
            End If
            tmpCb = FindControl("CBAutoTempPay")
            If tmpCb IsNot Nothing AndAlso tmpCb.Checked = True Then
                BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), tmpAcmQuotDate, strLoginUserName, -1, IntActTempNumA, IntActTempNumB, intDefYear, 1, -1, Nothing, _
                tmpConn, tmpCmd, tmpTran)
            End If

            '所有動作都成功才commit
            tmpTran.Commit()
        Catch ex As Exception
            tmpTran.Rollback() : WebMsgFun.Show(ex.Message)
        Finally
            tmpTran.Dispose() : tmpCmd.Dispose() : tmpConn.Close() : tmpConn.Dispose()
        End Try
    End Sub

    '「自動帶出「申請單位」、「工作人員」、「內線分機」」的功能...交接情況
    Private Sub AutoSetBgtDepData()
        ' The selected department value is stored in objCtrl2, keyed by the item's display text.
        objCtrl2(DDLWorkDep.SelectedItem.Text) = DDLWorkDep.SelectedValue
    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        ' Any change to the pass-flag choice reloads the grid through LoadSortData.
        LoadSortData()
    End Sub

    Private Sub LoadSortData()
        ' Grid1's index is cleared before rebinding. The sort month value fills both month
        ' arguments, alongside the selected sort department.
        ClearGrid1Index()
        BindGrid1Data(-1, Nothing, DDLSortMonth.SelectedValue, DDLSortMonth.SelectedValue, Nothing, DDLSortDep.SelectedValue, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub DDLWorkDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLWorkDep.SelectedIndexChanged
        ' objCtrl2 is updated first, and only then is the staff list reloaded for the new
        ' department.
        AutoSetBgtDepData()
        LoadDDLStaffData()
    End Sub

    Private Function GetWorkUserTel(ByVal parAcmEmpNo As String) As String
        ' Single quotes in the code are doubled before it is pasted into the SQL. IsNull returns
        ' payTel2 only when payTel1 is NULL, so an empty payTel1 is returned as it is.
        Dim strSQL As String = " Select IsNull(payTel1, payTel2) As Tel From basPayName Where payCode='" & Replace(parAcmEmpNo, "'", "''") & "' And payKind='1' "
        ' Appending an empty string turns a Nothing result into "".
        Return MsDbFun.GetDbVal(strSQL) & ""
    End Function

    Private Sub UpdateAcmReadyFlag()
        ' The ready flag on actMainStage/actMain is refreshed first, then the one on the auto-save
        ' data for the same record. CInt throws if the tooltip is not numeric.
        BaseAct.UpdateActReadyFlag("actMainStage", "actMain", intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), _
        0, 0, Nothing, Nothing, Nothing)

        DB.BaseSql.DAT.BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, Nothing, Nothing, Nothing)
    End Sub

    ' 讀取txt
    Private Function ReadFromTextFile(ByVal parFilePath As String) As String
        Dim tmpStr As StreamReader = Nothing

        Try
            ' The Finally block closes the reader on both success and failure. An error is
            ' rethrown as a new Exception that carries only the original message.
            tmpStr = File.OpenText(parFilePath)
            Dim text As String = tmpStr.ReadToEnd
            Return text

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If tmpStr IsNot Nothing Then
                tmpStr.Close()
            End If
        End Try
    End Function

    Private Function GetSQLTxt(ByVal parSqlFileName As String, _
                              Optional ByVal parWhereTxt As String = Nothing) As String
        ' Template files live in the SQLFiles folder under the application root.
        Dim tmpFilePath As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim tmpTxt As String = ReadFromTextFile(tmpFilePath)
        ' The table year is "Y" plus the last three characters of the year with a "0" prefixed:
        ' intDefYear 99 gives "Y099", and 7 gives "Y07".
        Dim tmpTableYear As String = "Y" & Right("0" & intDefYear, 3)
        Dim tmpCodVer As String = intDefYear
        ' When no where clause is given, {@parWhereTxt} is replaced with an empty string, so each
        ' template must be valid without it.
        Dim tmpWhereTxt = If(parWhereTxt Is Nothing, "", parWhereTxt)

        tmpTxt = tmpTxt.Replace("{@parCodCodeVer}", tmpCodVer). _
                        Replace("{@parTableYear}", tmpTableYear). _
                        Replace("{@parWhereTxt}", tmpWhereTxt)

        Return tmpTxt
    End Function

    ''' <summary>
    ''' This overload expands the template the same way as the one above and then substitutes each
    ''' parameter's token.
    ''' </summary>
    Private Function GetSQLTxt(ByVal parSqlFileName As String, _
                                  ByVal parParams As ToolsFun.DbClass.ParameterCollection, _
                                  Optional ByVal parWhereTxt As String = Nothing) As String
        Dim tmpFilePath As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim tmpTxt As String = ReadFromTextFile(tmpFilePath)
        Dim tmpTableYear As String = "Y" & Right("0" & intDefYear, 3)
        Dim tmpCodVer As String = intDefYear
        Dim tmpWhereTxt = If(parWhereTxt Is Nothing, "", parWhereTxt)

        tmpTxt = tmpTxt.Replace("{@parCodCodeVer}", tmpCodVer). _
                        Replace("{@parTableYear}", tmpTableYear). _
                        Replace("{@parWhereTxt}", tmpWhereTxt)

        ' This overload also replaces "{" & ParameterName & "}" tokens. A parameter "@parDep"
        ' fills "{@parDep}". Values are pasted into the SQL text, not sent as SQL parameters.
        For Each myParam As System.Data.SqlClient.SqlParameter In parParams
            ' The parameter tokens are replaced after the fixed tokens, so a parameter named
            ' @parTableYear would find no token left. Every occurrence of each token is replaced.
            tmpTxt = tmpTxt.Replace("{" & myParam.ParameterName & "}", myParam.Value)
        Next

        Return tmpTxt
    End Function

End Class
