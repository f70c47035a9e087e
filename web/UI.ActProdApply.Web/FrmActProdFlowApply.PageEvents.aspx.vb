' Page lifecycle handlers for an application form that works with a list grid and several child
' user controls. Page_Load checks the session and copies session defaults into page fields. It
' splits the menu's mnuMode string into flags that the other handlers read, and on the first
' request it sets up the buttons, the department list and the grid. PreRender uses
' ViewState("strWorkStatus") ("search", "add", "edit" or anything else) to decide whether to
' rebind the grid and which row to load. PreRenderComplete sets button and flow-UI state, then
' detaches the page's handlers from the child controls and drops the references to them.
Imports System.Data.SqlClient
Imports DB.LSBAct.DAT
Imports System.Web
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.DataGridFun
Imports ToolsFun.StrFun
Imports DB.SystemData.DAT
Imports DB.sysMenu.DAT
Imports DB.BasicData.DAT
Imports UI.FlowWebService.Web
Imports DB.DbSum.DAT
Imports DB.BaseSql.DAT
Imports DB.AttItems.DAT
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.Base.BIZ
Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postbacks included, so every flag parsed here is rebuilt each time
    ''' rather than kept between requests.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Assigned only when MenuID is present; the other branch ends the response, so the later
        ' reads of mnuAlias and mnuName always have a loaded menu row.
        Dim sl As SortedList
        ' The list's order is the one DataGrid1_SortCommand kept, not what the hidden field posts back.
        If IsPostBack Then TBOrderTxt.Value = Me.ViewState("TBOrderTxt") & ""

        '檢查權限
        CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")

        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        ' A blank session level falls back to "9".
        strDefUserLevel = Session("default_Level")
        If strDefUserLevel = "" Then
            strDefUserLevel = "9"
        End If

        ' With no lock date in the session, "1911/01/01" is used so later date checks still get a
        ' valid date.
        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then
            strLockDate = "1911/01/01"
        End If

        ''''''''''checkpower'''''''''''''''
        intUsrNo = atoi(HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = atoi(sysMenuBZ.Request("usePowerNo", True))
        strMenuID = Request.QueryString("MenuID")

        ' A VB string compared with Nothing treats Nothing as "", so an empty MenuID query value
        ' is refused here just like a missing one.
        If strMenuID <> Nothing Then
            sl = SysDataDT.GetMenuModeDT(strMenuID)
            ' No PK_MnuNo means no matching menu for this user, so the user sees a message and the
            ' response ends.
            If sl("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim mode() As String
                ' The mode string has key=value pairs joined by "&", for example
                ' "mod=2&AllowAdd=0&AddVisaFlag= 1", which sets strModFlag="2", bolAllowAdd="0"
                ' and strAddVisaFlag="1". Keys match without regard to case. Unknown keys are
                ' ignored, and a key that appears twice keeps its last value.
                mode = Split(sl("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(mode)
                    If LCase(Split(mode(i), "=")(0)) = "mod" Then
                        strModFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AllowAdd") Then
                        bolAllowAdd = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("ShowDDLOulYear") Then
                        strShowDDLOulYear = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("DefBgtKind") Then
                        strDefBgtKind = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AtkCode") Then
                        strAtkCode = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AtkCodeForTmpPay") Then
                        strAtkCodeForTmpPay = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("LoadWorkDepflag") Then
                        ' For this key and three others, an empty value is stored as "0"; the
                        ' other keys keep an empty string.
                        strLoadWorkDepFlag = IIf(Split(mode(i), "=")(1) & "" = "", "0", Split(mode(i), "=")(1))
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(mode(i), "=")(1) & "" = "", "0", Split(mode(i), "=")(1))
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(mode(i), "=")(1) & "" = "", "0", Split(mode(i), "=")(1))
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf(Split(mode(i), "=")(1) & "" = "", "0", Split(mode(i), "=")(1))
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AcmReserveFlag") Then
                        strDefAcmReserveFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("CheckMod") Then
                        strCheckModFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("FlowMod") Then
                        strFlowModFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("FormNameFlag") Then
                        strFormNameFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("chkPower") Then
                        strchkPowerFlag = Split(mode(i), "=")(1)
                    ElseIf LCase(Split(mode(i), "=")(0)) = LCase("AddVisaFlag") Then
                        ' Trimmed because PreRender shows the visa area only when the value is
                        ' exactly "1".
                        strAddVisaFlag = Split(mode(i), "=")(1).Trim()
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        ' When acmTopWordNum is present, strCopyAdd is set on every request, but the copy itself
        ' runs only on the first load.
        strAcmWordNum = Request.QueryString("acmwordnum") & ""
        Dim strTmpAcmTopWordNum As String = Request.QueryString("acmTopWordNum") & ""
        strDefAcmTopWordNum = strTmpAcmTopWordNum
        If strTmpAcmTopWordNum <> Nothing Then strCopyAdd = "1"

        If Not IsPostBack Then
            ' The month number is used directly as the item index, so month 3 selects the fourth
            ' item.
            DDLSortMonth.SelectedIndex = intDefMonth '將選項定為登入的月份

            ' Two confirms are needed before a delete; returning false from the handler cancels
            ' the postback.
            Dim strAlertStr2 As String = "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;"
            Dim strAlertStr3 As String = "fnCallSearchDialog();"
            ' The generated postback reference raises BtnSave's server click itself, so the save
            ' still posts after DisableAfterSubmit has run.
            Dim strAlertStr4 As String = "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";"
            BtnDelete.Attributes.Add("onclick", strAlertStr2)
            BtnSearch.Attributes.Add("onclick", strAlertStr3)
            BtnSave.Attributes.Add("onclick", strAlertStr4)


            ' In modes 2 and 3 the full department list is loaded with a "......" entry and the
            ' user's department is preselected; other modes pass the user's department number to
            ' GetDepDT.
            If strModFlag = "2" OrElse strModFlag = "3" Then '檢核作業
                '檢核作業和檢舉單不同
                If strModFlag = "2" Then
                    strShowFlag = "display:block"
                End If

                SetItems(DDLSortDep, BasicDataDT.GetDepDT(, , , BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth)), "......")
                DDLSortDep.SelectedIndex = FindIdx(DDLSortDep.Items, strDefDepNo)
            Else
                SetItems(DDLSortDep, BasicDataDT.GetDepDT(, strDefDepNo, , BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth)))
            End If

            BtnSaveStatus()

            ' Copy mode calls CopyAdd and locks the visa checkbox and top word number so the copy
            ' stays linked to its source; the grid is not bound here.
            If strTmpAcmTopWordNum <> Nothing Then
                CopyAdd()
                CBAddVisa.Checked = True
                TBAcmTopWordNum.Text = strTmpAcmTopWordNum
                CBAddVisa.Enabled = False
                TBAcmTopWordNum.Enabled = False
            Else
                ' For a normal first view the grid is bound here; PreRender then selects and loads
                ' a row.
                BindGrid1Data(-1, Nothing)
            End If


        End If

        '載入攻改代碼id
        If strAtkCode & "" = "" Then
            ' When the mode string has no AtkCode, it is looked up by the menu alias, or by the
            ' menu name if there is no alias. If the lookup also comes back empty, the objCtrl4
            ' references are cleared.
            Dim strMenuName As String = ""
            strMenuName = sl("mnuAlias") & ""
            If strMenuName = "" Then
                strMenuName = sl("mnuName") & ""
            End If
            strAtkCode = attGroupItem.GetAttItemForMenuVal(strMenuName & "")

            If strAtkCode & "" = "" Then
                objCtrl4 = Nothing
                objTmpCtrl4 = Nothing
            End If

        End If

        '載入暫付款攻改代碼id
        If strAtkCodeForTmpPay & "" = "" Then
            ' This uses the same lookup key as strAtkCode, so when neither code is in the mode
            ' string both get the same value; an empty result clears the objCtrl7 references.
            Dim strMenuName As String = ""
            strMenuName = sl("mnuAlias") & ""
            If strMenuName = "" Then
                strMenuName = sl("mnuName") & ""
            End If
            strAtkCodeForTmpPay = attGroupItem.GetAttItemForMenuVal(strMenuName & "")

            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If

        End If

        ' The else branch hides only TablePass and Label2; the category-group controls keep
        ' whatever visibility they already had.
        If strModFlag = "2" Then
            TablePass.Visible = True
            ltCateGrpText.Visible = True
            CBCateGrpFlag.Visible = True
            Label2.Visible = True
        Else
            TablePass.Visible = False
            Label2.Visible = False
        End If

        '載入主要公文用戶控制項
        If LCase(strDefKidNum) = LCase("Prod1") Then
            ' The main-document control is loaded only for kid number Prod1, matched without
            ' regard to case. It is recreated on every request because a dynamically added control
            ' must be added again each time to take part in postback and view state.
            Dim placeholderMain As PlaceHolder = CType(Me.FindControl("PlaceHolder6"), System.Web.UI.WebControls.PlaceHolder)

            If Not placeholderMain Is Nothing Then
                Try
                    objTmpCtrl6 = LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx")
                    objCtrl6 = objTmpCtrl6
                    If Not objCtrl6 Is Nothing Then
                        placeholderMain.Controls.Add(objCtrl6)
                    End If
                Catch ex As Exception
                    objTmpCtrl6 = Nothing
                    objCtrl6 = Nothing
                End Try
            End If
        End If

        ' Any non-empty FormType puts the page in flow mode, which PreRenderComplete passes to
        ' Control_Flow_UI.
        FormType = Request.QueryString("FormType")

        If String.IsNullOrEmpty(FormType) Then
            IsFlowFlag = False
        Else
            IsFlowFlag = True
        End If

        ' Called here and again at the end of PreRender, so the child controls get the page
        ' variables both before and after the postback event handlers run.
        Call SetAllCtrlVariable()

        If strModFlag = "2" Then
            strShowFlag = "display:block"
        Else
            strShowFlag = "display:none"
        End If

        ' Puts the mode flag into a hidden field so client script can read it.
        TBModFlag.Value = strModFlag

    End Sub

#Region " Web 表單設計工具產生的程式碼 "

    Private Sub FrmActProdFlowApply_PreLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreLoad

    End Sub

#End Region

    ''' <summary>
    ''' Runs after the postback event handlers, so it sees the strWorkStatus they set.
    ''' </summary>
    Private Sub FrmProdApply_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' BindFlag asks for a single DataBind and is cleared so the grid is not bound twice.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' After a search the grid is reloaded and its selected row is marked "V" and loaded. The
        ' row's cell 2 holds the integer key and cell 14 the second value passed to
        ' GetCurrentData. An empty result clears the inputs.
        If ViewState("strWorkStatus") = "search" Then
            BindGrid1Data(-1, Nothing)
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                ' Called before SelectedIndex is used to index Items.
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text)
            Else
                Call TxtClear(False)
            End If

        ElseIf ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()

                If strAddAcmNo Then '自行新增到當年度或計畫年辦理
                    Call MoveToCurrentData(strAddAcmNo)
                    strAddAcmNo = Nothing
                Else
                    GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text)
                End If

                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ShowProdNum()
            Else
                Call TxtClear(False)
            End If
            ' The status is reset so the next request starts with no search, add or edit pending.
            ViewState("strWorkStatus") = ""
        Else
            ' During add or edit the status is kept and only the selection mark is redrawn, so the
            ' inputs the user is working on are not reloaded.
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        '更新內頁控制項狀態
        If Not objCtrl2 Is Nothing Then
            ' objCtrl2 gets the current status and the loaded record number; Val gives 0 when the
            ' ToolTip is empty.
            objCtrl2.SetWorkStatus = ViewState("strWorkStatus")
            objCtrl2.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
        End If

        ' The visa area is shown only when the trimmed flag is "1".
        If strAddVisaFlag = "1" Then
            AddVisaFlagControl.Attributes.Add("style", "")
        Else
            AddVisaFlagControl.Attributes.Add("style", "display:none")
        End If

        Call SetAllCtrlVariable()

    End Sub

    Private Sub FrmProdApply_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' Button states are recalculated only outside add and edit, so the editing layout set by
        ' the event handlers stays as it is.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If

        ' The pass-data frame URL is built only when a record is loaded; a ToolTip of "123" gives
        ' acmno=123 for the default year.
        If TBAcmWordNum.ToolTip <> "" Then
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & Val(TBAcmWordNum.ToolTip)
        End If


        ' With no rows, printing is disabled. With rows, it is enabled only outside add and edit;
        ' during add or edit it is left unchanged.
        With DataGrid1
            If DataGrid1.Items.Count = 0 Then
                BtnPrint1.Disabled = True
            Else
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                    BtnPrint1.Disabled = False
                End If
            End If
        End With

        ' Only the value "0" disables adding; a missing or any other value leaves the button as it
        ' is.
        If bolAllowAdd = "0" Then
            BtnAdd.Enabled = False
        End If

        ' In flow mode the standard UI block is hidden through strHideFlowUIFlag; otherwise it is
        ' shown.
        If Not IsFlowFlag Then
            IsFlowFlag = False
            Call Control_Flow_UI(IsFlowFlag, FormType)
            strHideFlowUIFlag = "display:block"
        Else
            IsFlowFlag = True
            Call Control_Flow_UI(IsFlowFlag, FormType)
            strHideFlowUIFlag = "display:none"
        End If

        ' The page's handlers are removed from the child controls' events before the references
        ' below are cleared.
        If Not objCtrl3 Is Nothing Then
            RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
        End If

        If Not objCtrl3 Is Nothing Then
            RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
        End If


        If Not objCtrl3 Is Nothing Then
            RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
        End If

        If Not objCtrl2 Is Nothing Then
            RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        End If

        If Not objCtrl2 Is Nothing Then
            RemoveHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
        End If

        If Not objCtrl2 Is Nothing Then
            RemoveHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
        End If

        If Not objCtrl2 Is Nothing Then
            RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
        End If

        '釋放控制項
        objTmpCtrl1 = Nothing
        ' Clearing these fields does not remove controls already added to a placeholder, such as
        ' the main-document control, so they still render; only objTmpCtrl4 is disposed.
        objTmpCtrl2 = Nothing
        objTmpCtrl3 = Nothing
        If Not objTmpCtrl4 Is Nothing Then
            objTmpCtrl4.Dispose()
            objTmpCtrl4 = Nothing
        End If

        objCtrl1 = Nothing
        objCtrl2 = Nothing
        objCtrl3 = Nothing
        If Not objCtrl4 Is Nothing Then
            objCtrl4 = Nothing
        End If
        If Not objCtrl5 Is Nothing Then
            objCtrl5 = Nothing
        End If
        If Not objCtrl6 Is Nothing Then
            objCtrl6 = Nothing
        End If
        objTmpCtrl7 = Nothing
        If Not objCtrl7 Is Nothing Then
            objCtrl7 = Nothing
        End If

    End Sub

End Class
