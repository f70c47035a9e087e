' Records the accounting, unit and supervisor approval flags of one application, identified by the
' year in intDefYear and the number in TBAcmWordNum, and mirrors them onto the "actMain2" and
' "actPay" records when the auto-bid or auto-temp-pay boxes are ticked. Each approval method opens
' one SQL transaction and passes the same connection, command and transaction to every update, so
' they commit or roll back together. The checkbox handlers act only outside add/edit mode, only
' when that checkbox raised the postback, and then refresh the ready-stage flags. Other helpers
' load SQL template files with placeholder substitution, rebind the list, and send the record to
' the flow web service and set its BPMFlag.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports Sys.FileUploadManager
Imports System.Data
Imports ToolsFun
Imports DB.BaseSql.DAT
Imports DB.ActComFun.DAT
Imports AppCtrls

Imports MyBasic = MyClassLibrary.BasicFunction
Imports DBExecute = MyDBTools.DBSQLTool
Imports DBPubTools = MyDBTools.DBPubTool
Imports MyTools = MyExtensionsTools.UtilsTool
Imports WebUtility = MyWebTools.WebUtility
Imports DataChecker = BL.ActFun.Biz.DataChecker

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region " 相關函式 "

    ''' <summary>
    ''' 檢查審核動作
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AccPassProcess()
        '開啟connection
        Dim Conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        ' The connection, command and transaction opened here are shared by every update call
        ' below, so all flag writes of one approval succeed or fail as a unit.
        Conn.Open()

        '開啟command
        Dim Comm As SqlCommand = Conn.CreateCommand
        Comm.CommandType = System.Data.CommandType.Text

        '開啟transaction
        Dim Trans As SqlTransaction = Conn.BeginTransaction()

        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command's Transaction is set, so both properties are assigned before any
        ' update runs.
        Comm.Connection = Conn
        Comm.Transaction = Trans

        Try
            Dim chkObj As CheckBox
            Dim txtObj As TextBox
            Dim strAcmEmpNo As String = ""          '受款人工號
            Dim strAcmPassDate As String = ""       '核定日期
            Dim strAcmPassTime As String = ""       '核定時點
            Dim strAcmUserCode As String = strLoginUserName        '經辦人員
            Dim strFormName As String = ""          '表單名稱
            Dim strAcmUserUnit As String = ""       '經辦人員單位
            ' -1 stays when the amount box is missing or blank, and that -1 is passed unchanged to
            ' the update calls.
            Dim dblAcmMoney1 As Double = -1         '核定金額
            Dim TBAcmPassMemo As String = ""        '核定備註

            '抓取 核定備註
            txtObj = FindControl("TBAcmPassMemo")
            If Not txtObj Is Nothing Then
                TBAcmPassMemo = txtObj.Text
            End If

            '抓取 會計人員審核flag
            chkObj = FindControl("CBAccPassFlag")
            If Not chkObj Is Nothing AndAlso chkObj.Checked = True Then '有勾
                '抓取審核日期
                txtObj = FindControl("TBAcmPassDate")
                If Not txtObj Is Nothing Then
                    If Trim(txtObj.Text) <> "" Then
                        ' If the conversion returns Nothing, the coalesce turns it into an empty
                        ' string, and today's date is used just below.
                        strAcmPassDate = If(WebDateFun.StrToDate(Trim(txtObj.Text), 0), "")
                    End If
                End If
                If strAcmPassDate = "" Then
                    ' Option Strict Off lets the Date be stored into a String here, so the value
                    ' becomes text in the current culture's date format.
                    strAcmPassDate = Date.Today.Date
                End If

                '抓取審核金額
                txtObj = FindControl("TBAcmPassMoney")
                If Not txtObj Is Nothing Then
                    If Trim(txtObj.Text) = "" Then
                        dblAcmMoney1 = -1
                    Else
                        ' Thousands separators are removed before Val, so "1,234.5" gives 1234.5;
                        ' Val stops at the first character it cannot read, so "12a" gives 12 and
                        ' text with no leading digits gives 0.
                        dblAcmMoney1 = Val(Replace(Trim(txtObj.Text), ",", ""))
                    End If
                End If
                '會計審核後，自動做出主管審核動作
                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True
            Else '沒勾
                ' Unticking clears the date and resets the amount to -1, so the updates below
                ' write an empty date.
                strAcmPassDate = ""
                strAcmEmpNo = ""
                strAcmPassTime = ""
                dblAcmMoney1 = -1
                ' A ToolTip holding "-(代)" after its first character marks a flag that was set on
                ' someone's behalf; the writes below append that marker to the user name. Only
                ' such proxy-set flags are undone. When the supervisor box is visible, the unit
                ' flag is reset only if the supervisor flag was also proxy-set.
                If CBSecrearyFlag.Visible = True Then
                    If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBSecrearyFlag.ToolTip = ""
                        CBSecrearyFlag.Checked = False
                        If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                            CBAcmUnitPassFlag.ToolTip = ""
                            CBAcmUnitPassFlag.Checked = False
                        End If
                    End If
                Else
                    If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBAcmUnitPassFlag.ToolTip = ""
                        CBAcmUnitPassFlag.Checked = False
                    End If
                End If
            End If

            '會計審核
            Dim intAutoTempPay As Integer = 0  '自動暫收留抵
            Dim intAutoBid As Integer = 0      '自動招標

            ' With the "｜" separators removed, an empty ToolTip means no approver is recorded, so
            ' the flag may be written. A tooltip of "｜" counts as empty, and so does one cleared
            ' above; any other text skips the write.
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then
                '更新主管審核
                BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked, "1", "0"), strLoginUserName & "-(代)", Nothing, -1, Nothing, Conn, Comm, Trans, Nothing)
            End If
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '更新單位審核
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName & "-(代)", dblAcmMoney1, -1, -1, Nothing, Conn, Comm, Trans, Nothing)

                '產生者
                chkObj = FindControl("CBEPayment")
                ' After the unit flag is written, the CBEPayment box is locked.
                If Not chkObj Is Nothing Then
                    chkObj.Enabled = False
                End If

                '產生者2
                chkObj = FindControl("CBAutoBid")
                If Not chkObj Is Nothing Then
                    ' The "actMain2" record is updated only when auto-bid is ticked. intAutoBid is
                    ' then set to 1 so that the "actPay" call just below receives it.
                    If chkObj.Checked = True Then
                        BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName & "-(代)", dblAcmMoney1, -1, -1, Nothing, Conn, Comm, Trans, Nothing)

                        intAutoBid = 1
                    End If
                End If

                '產生者3
                chkObj = FindControl("CBAutoTempPay")
                ' intAutoTempPay is never changed from 0 in this method, so the "actPay" update
                ' always receives 0 for it.
                If Not chkObj Is Nothing Then
                    If chkObj.Checked = True Then
                        BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName & "-(代)", dblAcmMoney1, intAutoTempPay, intAutoBid, intDefYear, 1, -1, Nothing, Conn, Comm, Trans)
                    End If
                End If
            End If
            '更新會計審核
            BaseAct.UpdateAccPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName, dblAcmMoney1, -1, -1, TBAcmPassMemo, Conn, Comm, Trans, Nothing)

            '產生者
            chkObj = FindControl("CBEPayment")
            If Not chkObj Is Nothing Then
                chkObj.Enabled = False
            End If

            '產生者2
            chkObj = FindControl("CBAutoBid")
            ' The accounting flag is mirrored onto "actMain2" with -1 for the amount and the later
            ' numeric arguments, while "actMain" received the entered amount. intAutoBid may
            ' already be 1 from the unit block.
            If Not chkObj Is Nothing Then
                If chkObj.Checked = True Then
                    BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked, "1", "0"), strAcmPassDate, strLoginUserName, -1, -1, -1, Nothing, Conn, Comm, Trans, Nothing)

                    intAutoBid = 1
                End If
            End If

            '產生者3
            chkObj = FindControl("CBAutoTempPay")
            ' The "actPay" accounting update receives the intAutoBid value set in either block
            ' above.
            If Not chkObj Is Nothing Then
                If chkObj.Checked = True Then
                    BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), intDefYear, 1, IIf(CBAccPassFlag.Checked, "1", "0"), strAcmPassDate, -1, 0, Nothing, strLoginUserName, intAutoTempPay, intAutoBid, Conn, Comm, Trans, Nothing)

                End If
            End If

            ' Committing only after every write means a partial approval is never saved.
            Trans.Commit()

        Catch ex As Exception
            ' Any exception from any update undoes every write of this approval and shows the
            ' message. Checkbox states changed earlier in the request keep their new values.
            Trans.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            Trans.Dispose()
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' 審核動作-部長選項
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub CBSecrearyFlag_CheckedChanged(sender As Object, e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged
        ' With Option Strict Off, a missing ViewState entry compares as an empty string, so it
        ' counts as neither "add" nor "edit" and processing continues.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled = True Then
                ' The posted value under postEventSourceID is compared with this checkbox's
                ' UniqueID, so processing runs only when this box itself caused the postback.
                If Request.Form(postEventSourceID) = CBSecrearyFlag.UniqueID Then
                    SecPassProcess()
                    ' SecPassProcess already calls UpdateAcmReadyFlag, so with this call the ready
                    ' flags are updated twice per click.
                    UpdateAcmReadyFlag()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the supervisor flag and, when no unit approver is recorded, the unit flag and its
    ''' auto-bid and auto-temp-pay copies, all in one transaction dated by the approved quote date.
    ''' </summary>
    Private Sub SetSecPass()
        '開啟connection
        Dim Conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        Conn.Open()

        '開啟command
        Dim Comm As SqlCommand = Conn.CreateCommand
        Comm.CommandType = System.Data.CommandType.Text

        '開啟transaction
        Dim Trans As SqlTransaction = Conn.BeginTransaction()

        Comm.Connection = Conn
        Comm.Transaction = Trans
        Dim strAcmQuotDate As String '核准報價日期

        Try
            ' The quote date falls back to today when it is empty or when StrToDate yields
            ' Nothing.
            strAcmQuotDate = objCtrl3.GetAcmQuotDate
            If strAcmQuotDate = "" Then
                strAcmQuotDate = Date.Today.Date
            Else
                strAcmQuotDate = If(WebDateFun.StrToDate(strAcmQuotDate, 0), "")
                If strAcmQuotDate = "" Then
                    strAcmQuotDate = Date.Today.Date
                End If
            End If

            ' Ticking the supervisor flag also ticks the unit flag; unticking resets the unit flag
            ' only when it carries the "-(代)" proxy marker.
            If CBSecrearyFlag.Checked = True Then
                CBAcmUnitPassFlag.Checked = True
            Else
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If
            End If

            Dim intAutoTempPay As Integer = 0  '自動暫收留抵
            Dim intAutoBid As Integer = 0      '自動招標

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '更新單位審核
                BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmQuotDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, Conn, Comm, Trans, Nothing)

                '產生者
                Dim chkObj As CheckBox = FindControl("CBEPayment")
                If Not chkObj Is Nothing Then
                    chkObj.Enabled = False
                End If

                '產生者2
                chkObj = FindControl("CBAutoBid")
                If Not chkObj Is Nothing Then
                    If chkObj.Checked = True Then
                        BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmQuotDate, strLoginUserName & "-(代)", 0, -1, -1, Nothing, Conn, Comm, Trans, Nothing)

                        intAutoBid = 1
                    End If
                End If

                '產生者3
                chkObj = FindControl("CBAutoTempPay")
                If Not chkObj Is Nothing Then
                    If chkObj.Checked = True Then
                        BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strAcmQuotDate, strLoginUserName & "-(代)", -1, intAutoTempPay, intAutoBid, intDefYear, 1, -1, Nothing, Conn, Comm, Trans)
                    End If
                End If

            End If

            '更新主管審核
            BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), 0, IIf(CBSecrearyFlag.Checked, "1", "0"), strLoginUserName, Nothing, -1, Nothing, Conn, Comm, Trans, Nothing)

            Trans.Commit()

        Catch ex As Exception
            Trans.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            Trans.Dispose()
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A ticked supervisor flag is written only when SetProdNum produced a number; otherwise
    ''' nothing is saved. In every case the ready flags are still refreshed afterwards.
    ''' </summary>
    Private Sub SecPassProcess()
        If CBSecrearyFlag.Checked = True Then
            If SetProdNum() = "Y" Then
                '主管有勾：設成單位審核，並寫入主管審核flag
                SetSecPass()
            End If
        Else
            '主管沒勾：直接寫入主管審核flag
            SetSecPass()
        End If

        '更新資料準備階段
        UpdateAcmReadyFlag()
    End Sub

    ''' <summary>
    ''' The number from SetAcmProdNum is shown in LBProdNum as a side effect. Any non-empty text
    ''' returns "Y" and an empty result returns "N".
    ''' </summary>
    Private Function SetProdNum() As String
        LBProdNum.Text = DB.BaseSql.DAT.BaseAct.SetAcmProdNum(intDefYear, Val(TBAcmWordNum.ToolTip))
        Return IIf(LBProdNum.Text <> "", "Y", "N")
    End Function

    ''' <summary>
    ''' 審核動作-單位審核
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub CBAcmUnitPassFlag_CheckedChanged(sender As Object, e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled = True Then
                If Request.Form(postEventSourceID) = CBAcmUnitPassFlag.UniqueID Then
                    ' A nonzero count means the record draws on another funding unit's budget;
                    ' only a count of 0 lets approval go on.
                    Dim intCnt As Integer = DataChecker.CheckAutoDepPassByDepUser(intDefYear, Trim(TBAcmWordNum.ToolTip), strDefDepNo, Nothing, Nothing)
                    If 0 = intCnt Then
                        '有無超支檢查
                        Dim strOverFlag As String = CoreFun.ChkPlanOulDataM(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text)
                        If "OK" = strOverFlag Then
                            DepPassProcess()
                            UpdateAcmReadyFlag()
                        Else
                            WebMsgFun.Show(strOverFlag)
                        End If
                    Else '大於0表示本單使用到其他單位的預算
                        WebMsgFun.Show("本筆資料有使用到其他經費單位的預算，無法審核。")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the unit approval for the current user without the proxy marker and without the
    ''' ToolTip check used by the other approval paths. It takes its connection, command and
    ''' transaction from DBExecute.CheckConnection.
    ''' </summary>
    Private Sub DepPassProcess()
        Dim objConn As SqlConnection
        Dim objComm As SqlCommand
        Dim objTrans As SqlTransaction
        Dim blnCheck As Boolean = DBExecute.CheckConnection(objComm, objTrans, objConn)

        Try
            Dim strPassDate As String = ""          '核定日期
            If CBAcmUnitPassFlag.Checked = True Then '單位審核有勾
                ' strPassDate is always empty at this point, so a ticked box always gets today's
                ' date and an unticked one an empty date.
                If strPassDate = "" Then
                    strPassDate = Date.Today.Date
                End If
            Else
                strPassDate = ""
            End If

            BaseAct.UpdateAcmUnitPassFlag("actMain", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, 0, -1, -1, Nothing, objConn, objComm, objTrans, Nothing)

            Dim intAutoTempPay As Integer = 0  '自動暫收留抵
            Dim intAutoBid As Integer = 0      '自動招標

            '產生者
            Dim chkObj As CheckBox = FindControl("CBEPayment")
            If Not chkObj Is Nothing Then
                chkObj.Enabled = False
            End If

            '產生者2
            chkObj = FindControl("CBAutoBid")
            If Not chkObj Is Nothing Then
                If chkObj.Checked = True Then
                    ' As in the other paths, "actMain2" follows the unit flag only when auto-bid
                    ' is ticked, and intAutoBid becomes 1 for the "actPay" call.
                    BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, 0, -1, -1, Nothing, objConn, objComm, objTrans, Nothing)

                    intAutoBid = 1
                End If
            End If

            '產生者3
            chkObj = FindControl("CBAutoTempPay")
            If Not chkObj Is Nothing Then
                If chkObj.Checked = True Then
                    BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, -1, intAutoTempPay, intAutoBid, intDefYear, 1, -1, Nothing, objConn, objComm, objTrans)
                End If
            End If

            objTrans.Commit()

        Catch ex As Exception
            objTrans.Rollback()
            WebMsgFun.Show(ex.Message)
        Finally
            objTrans.Dispose()
            objComm.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' 自動輸入經費單位
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AutoSetBgtDepData()
        '設定預算單位根自動由用戶所屬單位帶入
        objCtrl2("DDLBgtDep") = Me.DDLWorkDep.SelectedItem.Text
        ' The budget unit name and number are copied from the selected work department into
        ' objCtrl2, so they always match that department.
        objCtrl2("DDLBgtDepNo") = Me.DDLWorkDep.SelectedValue
    End Sub

    ''' <summary>
    ''' 篩選排序
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub DDLSortPassFlag_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        LoadSortData()
    End Sub

    Private Sub LoadSortData()
        ' The grid index is cleared before rebinding, so the selection or page does not point past
        ' the filtered rows. The same month value is passed as both month arguments.
        ClearGrid1Index()
        BindGrid1Data(-1, Nothing, Me.DDLSortMonth.SelectedValue, Me.DDLSortMonth.SelectedValue, Nothing, Me.DDLSortDep.SelectedValue, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' 填單人
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub DDLWorkDep_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles DDLWorkDep.SelectedIndexChanged
        '自動帶入經費單位
        AutoSetBgtDepData()

        '載入填單人
        LoadDDLStaffData()
    End Sub

    ''' <summary>
    ''' 取得員工電話
    ''' </summary>
    ''' <param name="parAcmEmpNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWorkUserTel(ByVal parAcmEmpNo As String) As String
        ' Single quotes in the employee number are doubled so the value stays a SQL literal.
        ' IsNull returns payTel2 when payTel1 is NULL, and only payKind '1' rows are read.
        Dim strSQL As String = " Select IsNull(payTel1, payTel2) As Tel From basPayName Where payCode='" & Replace(parAcmEmpNo, "'", "''") & "' And payKind='1' "

        ' Appending "" turns a Nothing result, such as when no row matches, into an empty string.
        Return MsDbFun.GetDbVal(strSQL, Nothing, Nothing, Nothing, -1) & ""
    End Function

    ''' <summary>
    ''' 更新資料準備階段階段
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateAcmReadyFlag()
        ' CInt throws when the ToolTip is not numeric, unlike the Val calls elsewhere, which give
        ' 0. These calls pass Nothing for the connection objects, so they run outside any approval
        ' transaction.
        BaseAct.UpdateActReadyFlag("actMainStage", "actMain", intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, 0, Nothing, Nothing, Nothing)
        BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' 讀取文字檔內容
    ''' </summary>
    ''' <param name="parFilePath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadFromTextFile(ByVal parFilePath As String) As String
        Dim objReader As System.IO.StreamReader

        Try
            ' File.OpenText reads the file as UTF-8.
            objReader = System.IO.File.OpenText(parFilePath)
            Dim strAllText As String = objReader.ReadToEnd()

            Return strAllText

        Catch ex As Exception
            ' The rethrow keeps only the message; the original exception type and stack trace are
            ' lost.
            Throw New Exception(ex.Message)
        Finally
            ' objReader is still Nothing when OpenText fails, so the check avoids a second
            ' exception in Finally.
            If Not objReader Is Nothing Then
                objReader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 讀取SQL內容
    ''' </summary>
    ''' <param name="parSqlFileName"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSQLTxt(ByVal parSqlFileName As String, Optional parWhereTxt As String = Nothing) As String
        ' Templates are read from the SQLFiles folder under the application root.
        Dim strSqlFilePath As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim strSqlTxt As String = ReadFromTextFile(strSqlFilePath)
        ' The year is padded and cut to three digits: 113 gives "0113", then "113", so "Y113"; 99
        ' gives "099", so "Y099".
        Dim strParTableYear As String = "Y" & Right("0" & intDefYear, 3)
        Dim strParCodCodeVer As String = intDefYear
        ' A missing where text becomes empty, so the "{@parWhereTxt}" placeholder is simply
        ' removed.
        Dim strParWhereTxt As String = If(parWhereTxt, "")

        '取代
        strSqlTxt = strSqlTxt.Replace("{@parCodCodeVer}", strParCodCodeVer) _
                             .Replace("{@parTableYear}", strParTableYear) _
                             .Replace("{@parWhereTxt}", strParWhereTxt)

        Return strSqlTxt
    End Function

    ''' <summary>
    ''' 讀取SQL內容
    ''' </summary>
    ''' <param name="parSqlFileName">Sql檔案名稱</param>
    ''' <param name="parParams">參數集合</param>
    ''' <param name="parWhereTxt">排序文字</param>
    ''' <returns>排序後的語法</returns>
    ''' <remarks></remarks>
    Private Function GetSQLTxt(ByVal parSqlFileName As String, ByVal parParams As DbClass.ParameterCollection, Optional parWhereTxt As String = Nothing) As String
        Dim strSqlFilePath As String = Server.MapPath("~") & "/SQLFiles/" & parSqlFileName
        Dim strSqlTxt As String = ReadFromTextFile(strSqlFilePath)
        Dim strParTableYear As String = "Y" & Right("0" & intDefYear, 3)
        Dim strParCodCodeVer As String = intDefYear
        Dim strParWhereTxt As String = If(parWhereTxt, "")

        strSqlTxt = strSqlTxt.Replace("{@parCodCodeVer}", strParCodCodeVer) _
                             .Replace("{@parTableYear}", strParTableYear) _
                             .Replace("{@parWhereTxt}", strParWhereTxt)
        '依據參數集合來取代文字
        For Each objPara As SqlParameter In parParams
            ' Each parameter name wrapped in braces is replaced by the parameter's value as text;
            ' for example, a parameter named "@id" fills "{@id}". This runs after the three fixed
            ' placeholders are filled.
            strSqlTxt = strSqlTxt.Replace("{" & objPara.ParameterName & "}", objPara.Value)
        Next

        Return strSqlTxt
    End Function

    ''' <summary>
    ''' BPM簽核表單選取
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub DDLAcmFormName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLAcmFormName.SelectedIndexChanged
        Dim ddlObj As DropDownList = sender
        Dim strTxt As String = ddlObj.SelectedItem.Value
        Dim cbDocFlagObj As CheckBox = FindControl("CBDocFlag")
        ' Choosing the "簽文" form ticks CBDocFlag, and any other form unticks it.
        If Not cbDocFlagObj Is Nothing Then
            Select Case strTxt
                Case "簽文"
                    cbDocFlagObj.Checked = True
                Case Else
                    cbDocFlagObj.Checked = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' 設定一般支出憑單 使用者控制項表單傳值屬性
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProdUC_SetFormName()
        '控制項
        Dim ddlAcmFormName As DropDownList = FindControl("DDLAcmFormName")
        ' An empty or missing form list leaves the name as an empty string, and that empty string
        ' is still handed to objCtrl1. The function sets no return value.
        Dim strFormName As String = ""

        If Not ddlAcmFormName Is Nothing Then
            If ddlAcmFormName.Items.Count > 0 Then
                strFormName = ddlAcmFormName.SelectedItem.Value
            End If
        End If

        '設定使用者控制項表單傳值屬性
        If Not objCtrl1 Is Nothing Then
            objCtrl1.SetFormName = strFormName
        End If
    End Function

    Private Function Call_WebService() As String()
        ' The three-element array is replaced by whatever Post returns.
        Dim strArrParamsData(2) As String
        Dim objWebService As UI.FlowWebService.Web.FlowWebService = New UI.FlowWebService.Web.FlowWebService()

        Dim strSqlDbConnStr As String = System.Web.Configuration.WebConfigurationManager.ConnectionStrings("SqlDbConnStr").ToString()     '取得connection string
        Dim blnIsTestSys As Boolean = False

        ' A connection string containing this marker selects the "F" prefix for the flow key
        ' below; any other string selects "B".
        If strSqlDbConnStr.Contains("PRODHOST") Then
            blnIsTestSys = True '正式機
        End If

        Dim strRequesterCode As String
        Dim strRequesterAccount As String
        Dim ddlStaffNameObj As DropDownList = FindControl("DDLStaffName")
        If Not ddlStaffNameObj Is Nothing Then
            strRequesterCode = ddlStaffNameObj.SelectedItem.Value  '員工工號
        End If

        '找出員編對應的AD帳號
        strRequesterAccount = " select usrAlias from sysBaseUser where payCode='" & Replace(strRequesterCode, "'", "''") & "'"
        ' The variable first holds the lookup SQL and is then overwritten with the account alias
        ' found for the staff member's payCode.
        strRequesterAccount = MsDbFun.GetDbVal(strRequesterAccount, Nothing, Nothing, Nothing, -1)

        If blnIsTestSys Then
            ' Post receives the account, an empty second argument, the selected form name, the
            ' prefixed number and the plain number.
            strArrParamsData = objWebService.Post(strRequesterAccount, "", Me.DDLAcmFormName.SelectedValue, "F" & Me.TBAcmWordNum.Text, Me.TBAcmWordNum.Text)
        Else '非正式機
            strArrParamsData = objWebService.Post(strRequesterAccount, "", Me.DDLAcmFormName.SelectedValue, "B" & Me.TBAcmWordNum.Text, Me.TBAcmWordNum.Text)

        End If

        Return strArrParamsData
    End Function

    ''' <summary>
    ''' 檢查表單狀態,控制畫面顯示 UI
    ''' </summary>
    ''' <param name="IS_Flow"></param>
    ''' <param name="FormType"></param>
    ''' <remarks></remarks>
    Private Sub Control_Flow_UI(ByVal IS_Flow As Boolean, ByVal FormType As String)
        ' For records outside the flow, editing is simply allowed. Flow records keep the edit
        ' button but lock the approval boxes and the money, department, staff and account fields.
        If IS_Flow = False Then
            '非簽核案,開放編輯權限
            BtnEdit.Visible = True
        Else
            '開放功能按鈕
            BtnEdit.Visible = True

            ' A record whose form type is "R9" can never be edited.
            If FormType = "R9" Then BtnEdit.Enabled = False '不准編輯作廢單

            '有流程案,關閉相關按鈕UI(不准執行功能),資料編輯只允許在BPM
            CBAccPassFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False

            Dim txtObj As TextBox = FindControl("TBAcmMoney1")
            If Not txtObj Is Nothing Then
                txtObj.Enabled = False
            End If

            Dim ddlObj As DropDownList = FindControl("DDLWorkDep")
            If Not ddlObj Is Nothing Then
                ddlObj.Enabled = False
            End If

            ddlObj = FindControl("DDLStaffName")
            If Not ddlObj Is Nothing Then
                ddlObj.Enabled = False
            End If

            ddlObj = FindControl("DDLBPMAccount")
            If Not ddlObj Is Nothing Then
                ddlObj.Enabled = False
            End If
        End If

        'IsFlow=0 是Before Process Center(BPM)  IsFlow=1 是TMFlow
        If strFlowModFlag = "1" Then
            ' When strFlowModFlag is "1", the edit, delete and send buttons are shown whether or
            ' not the record is in a flow.
            BtnEdit.Visible = True
            BtnDelete.Visible = True
            BtnSend.Visible = True
        End If
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Dim strSQL As String
        ' A NULL BPMFlag is read as '0', meaning the record has not been sent yet.
        strSQL = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain where acmyear=" & intDefYear
        strSQL = strSQL & " and acmwordnum='" & Replace(Me.TBAcmWordNum.Text, "'", "''") & "'"
        Dim strCheck As String
        strCheck = MsDbFun.GetDbVal(strSQL, Nothing, Nothing, Nothing, -1)
        ' If(strCheck, "") treats a Nothing result, meaning no matching row, as empty, which shows
        ' the "does not exist" message.
        If (If(strCheck, "") <> "") Then
            If (strCheck = "0") Then
                Dim strArrParamsData(2) As String
                Dim strFlowPgMod As String
                ' The record is sent only when both strFlowModFlag and the CallFlowWebService
                ' setting are "1"; otherwise the click does nothing visible.
                strFlowPgMod = ConfigurationSettings.AppSettings("CallFlowWebService")
                If strFlowModFlag = "1" Then
                    '開啟TMFlow執行
                    If strFlowPgMod = "1" Then
                        strArrParamsData = Call_WebService()
                        ' A first element of "-1" means the post failed; any other value counts as
                        ' success and sets BPMFlag to '1', which blocks any later send.
                        If strArrParamsData(0) <> "-1" Then
                            WebMsgFun.Show("寫入簽核系統成功")
                            UpdateBPMFlag()
                        Else
                            WebMsgFun.Show("寫入簽核系統失敗")
                        End If
                    End If
                End If
            Else
                WebMsgFun.Show("此筆資料已寫入簽核系統")
            End If
        Else
            WebMsgFun.Show("此筆資料不存在")
        End If
    End Sub

    '更新ActMain ,BPMFlag = 1
    Private Function UpdateBPMFlag() As String
        ' Sets BPMFlag to '1' for the record in its own transaction. It returns "Y" on success, or
        ' "N" after showing the error and rolling back.
        Dim Conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        Conn.Open()

        '開啟command
        Dim Comm As SqlCommand = Conn.CreateCommand
        Comm.CommandType = System.Data.CommandType.Text

        '開啟transaction
        Dim Trans As SqlTransaction = Conn.BeginTransaction()

        Comm.Connection = Conn
        Comm.Transaction = Trans

        Dim strSQL As String
        strSQL = "update actmain set BPMFlag='1' "
        strSQL = strSQL & " where acmyear=" & intDefYear & " and acmwordnum=@acmwordnum "
        Try
            Comm.CommandText = strSQL
            ' The record number is bound as a parameter here, while the year is concatenated into
            ' the SQL text.
            Comm.Parameters.AddWithValue("@acmwordnum", Me.TBAcmWordNum.Text)
            ' GetDbVal runs the UPDATE through the command, inside the transaction set above.
            MsDbFun.GetDbVal(Comm, Nothing, Nothing, -1)
            Comm.Parameters.Clear()
            Trans.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Trans.Rollback()
            Return "N"
        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Function


#End Region


End Class
