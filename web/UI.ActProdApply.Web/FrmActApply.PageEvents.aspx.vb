' Handles the page lifecycle of the application form. Page_Load copies session defaults and the
' login identity into page fields and reads the menu's mode string into flags. On first load it
' also fills the department list and button states, then either prepares a copied record or binds
' the grid. PreRender rebinds the grid when asked and picks the record to show from the work
' status kept in ViewState ("search", "add", "edit" or empty). PreRenderComplete refreshes
' buttons, builds the approval frame URL, detaches control events and drops control references.
' SetQuotFlag and SetCBStatus pass the secretary seal state between the CBSecrearyFlag checkbox
' and a user control.
Imports DB.Base.BIZ
Imports Sys.FileUploadManager
Imports System.Web
Imports System.Web.UI.WebControls
Imports AppCtrls
Imports ToolsFun
Imports ToolsFun.StrFun

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postback or not, so the fields it fills are fresh before any event
    ''' handler or PreRender uses them. It ends the response early when there is no MenuID, or when
    ''' the menu lookup returns no PK_MnuNo.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Holds the menu row from GetMenuModeDT; mnuMode is read below, and mnuAlias and mnuName
        ' are read for the attribute code lookups.
        Dim arrModeParm As System.Collections.SortedList
        Dim strModeParm() As String
        ' The list's order is the one DataGrid1_SortCommand kept, not what the hidden field posts back.
        If IsPostBack Then TBOrderTxt.Value = Me.ViewState("TBOrderTxt") & ""

        'Put user code to initialize the page here
        Call DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        ' The session's default period, unit, user, rank and team, and the login identity, are
        ' copied into page fields that the class's other methods read.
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
        strDefUserLevel = Session("default_Level")
        ' An empty level falls back to "9", so later level comparisons get "9" rather than an
        ' empty value.
        If strDefUserLevel = "" Then strDefUserLevel = "9"

        ' Appending "" turns a missing session value into an empty string, which is then replaced
        ' by the fixed fallback date 1911/01/01.
        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then
            strLockDate = "1911/01/01"
        End If

        ' atoi turns the session's system user number and the usePowerNo request value into
        ' integers.
        intUsrNo = atoi(HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = atoi(DB.sysMenu.DAT.sysMenuBZ.Request("usePowerNo", True))

        ' The MenuID query value selects the menu row that drives the page mode; without it the
        ' no-permission message is shown and the response ends.
        strMenuID = Request.QueryString("MenuID")
        If strMenuID <> Nothing Then
            arrModeParm = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If arrModeParm("PK_MnuNo") & "" = "" Then
                Call WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else

                ' mnuMode is a query-style string split on "&" into key=value pairs, each matched
                ' by key without regard to case. For example "mod=2&AllowAdd=0" sets strModFlag to
                ' "2" and bolAllowAdd to "0". Unknown keys are ignored, and a repeated key keeps
                ' its last value.
                strModeParm = Split(arrModeParm("mnuMode") & "", "&")

                Dim i As Integer
                For i = 0 To UBound(strModeParm)
                    If LCase(Split(strModeParm(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("AllowAdd") Then
                        bolAllowAdd = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("ShowDDLOulYear") Then
                        strShowDDLOulYear = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("DefBgtKind") Then
                        strDefBgtKind = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("AtkCode") Then
                        strAtkCode = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("AtkCodeForTmpPay") Then
                        strAtkCodeForTmpPay = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("LoadWorkDepflag") Then
                        ' For LoadWorkDepflag, EnableWorkUserName, EnableMarkDate and
                        ' AutoPassByModify, a present but blank value becomes "0"; the other keys
                        ' store their value as given.
                        strLoadWorkDepFlag = IIf(Split(strModeParm(i), "=")(1) & "" = "", "0", Split(strModeParm(i), "=")(1))
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(strModeParm(i), "=")(1)
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(strModeParm(i), "=")(1) & "" = "", "0", Split(strModeParm(i), "=")(1))
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(strModeParm(i), "=")(1) & "" = "", "0", Split(strModeParm(i), "=")(1))
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf(Split(strModeParm(i), "=")(1) & "" = "", "0", Split(strModeParm(i), "=")(1))
                    ElseIf LCase(Split(strModeParm(i), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(strModeParm(i), "=")(1)
                    ElseIf (LCase(Split(strModeParm(i), "=")(0)) = LCase("AcmReserveFlag")) Then
                        strDefAcmReserveFlag = Split(strModeParm(i), "=")(1)
                    ElseIf (LCase(Split(strModeParm(i), "=")(0)) = LCase("FormNameFlag")) Then
                        strFormNameFlag = Split(strModeParm(i), "=")(1)
                    ElseIf (LCase(Split(strModeParm(i), "=")(0)) = LCase("chkPower")) Then
                        strchkPowerFlag = Split(strModeParm(i), "=")(1)
                    End If
                Next
            End If
        Else
            Call WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' A missing query value becomes an empty string. In VB an empty string equals Nothing, so
        ' only a non-empty acmTopWordNum sets strCopyAdd to "1".
        strAcmWordNum = (Request.QueryString("acmwordnum") & "")
        Dim strTopWordNum As String = Request.QueryString("acmTopWordNum") & ""
        strDefAcmTopWordNum = strTopWordNum
        If strTopWordNum <> Nothing Then
            strCopyAdd = "1"

        End If

        ' First-load setup only; on postback these controls keep their state through ViewState.
        If Not IsPostBack Then
            ' The month list is positioned by index, so default month 3 selects the item at index
            ' 3.
            DDLSortMonth.SelectedIndex = intDefMonth


            ' Delete needs two confirmations in the browser; cancelling either one returns false
            ' and stops the postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The click runs DisableAfterSubmit and then the button's own postback script from
            ' GetPostBackEventReference.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" + GetPostBackEventReference(BtnSave) + ";")
            ' Modes "2" and "3" list departments with a leading "......" item and select the
            ' default department. Other modes pass strDefDepNo to GetDepDT and add no leading
            ' item.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                If strModFlag = "2" Then
                    strShowFlag = "display:block"
                End If
                Call WebDDListFun.SetItems( _
                   DDLSortDep, _
                   DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth), 0, False, Nothing, Nothing), _
                   "......", Nothing, False, True)
                ' FindIdx looks up the default department number among the list items to set the
                ' selection.
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            Else
                Call WebDDListFun.SetItems( _
                    DDLSortDep, _
                    DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth), 0, False, Nothing, Nothing), _
                    Nothing, Nothing, False, True)

            End If

            '設定button狀態
            Call BtnSaveStatus()

            ' A copy-add request fills the form through CopyAdd. It then checks and locks the visa
            ' box and the top word number so the user cannot change them. Otherwise the grid is
            ' bound with default arguments.
            If strTopWordNum <> Nothing Then
                Call CopyAdd()
                Me.CBAddVisa.Checked = True
                Me.TBAcmTopWordNum.Text = strTopWordNum
                Me.CBAddVisa.Enabled = False
                Me.TBAcmTopWordNum.Enabled = False
            Else
                Me.BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If

        End If


        ' With no AtkCode in the mode string, the code is looked up by the menu's alias, or by its
        ' name when the alias is empty. If that is still empty, objCtrl4 and objTmpCtrl4 become
        ' Nothing, and the later Is Nothing checks skip them.
        If (strAtkCode & "" = "") Then
            Dim strWorkMnuName As String = ""
            strWorkMnuName = arrModeParm("mnuAlias") & ""
            If strWorkMnuName = "" Then
                strWorkMnuName = arrModeParm("mnuName") & ""
            End If
            strAtkCode = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strWorkMnuName & "")
            If strAtkCode & "" = "" Then
                objCtrl4 = Nothing
                objTmpCtrl4 = Nothing
            End If
        End If

        ' Uses the same menu lookup as AtkCode, so the two codes come out equal when neither is
        ' set in the mode string.
        If (strAtkCodeForTmpPay & "" = "") Then
            Dim strWorkMnuName As String = ""
            strWorkMnuName = arrModeParm("mnuAlias") & ""
            If strWorkMnuName = "" Then
                strWorkMnuName = arrModeParm("mnuName") & ""
            End If
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strWorkMnuName & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If
        End If

        ' Only mode "2" shows TablePass, the category group option and Label2.
        If (strModFlag = "2") Then
            TablePass.Visible = True
            '類別大項選項有顯示判斷
            ltCateGrpText.Visible = True
            CBCateGrpFlag.Visible = True
            Label2.Visible = True
        Else
            TablePass.Visible = False
            Label2.Visible = False

        End If

        ' For kid number Prod1, the UCActMainDoc control is loaded into PlaceHolder6. A load
        ' failure is caught and leaves both references Nothing, so the page renders without it.
        If LCase(strDefKidNum) = LCase("Prod1") Then

            Dim objCtrl6Place6 As PlaceHolder = FindControl("PlaceHolder6")
            If objCtrl6Place6 IsNot Nothing Then

                Try
                    objTmpCtrl6 = Me.LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx")
                    objCtrl6 = objTmpCtrl6
                    If objCtrl6 IsNot Nothing Then objCtrl6Place6.Controls.Add(objCtrl6)
                Catch ex As Exception
                    objTmpCtrl6 = Nothing
                    objCtrl6 = Nothing
                End Try
            End If

        End If


        ' Runs after the control references above have been set or cleared for this request.
        Call SetAllCtrlVariable()

        ' strShowFlag is recomputed from the mode on every request, replacing the first-load value
        ' set above.
        If strModFlag = "2" Then
            strShowFlag = "display:block"
        Else
            strShowFlag = "display:none"
        End If

        ' The mode is copied into the hidden field TBModFlag for the client page.
        TBModFlag.Value = strModFlag

    End Sub

    ''' <summary>
    ''' Runs after postback events, so the work status, selected index and strAddAcmNo they set
    ''' decide which record the form shows.
    ''' </summary>
    Private Sub FrmProdApply_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' bindflag lets event handlers request one rebind here; resetting it keeps the grid to a
        ' single bind per request.
        If (bindflag = True) Then

            Me.DataGrid1.DataBind()
            bindflag = False
        End If

        ' After a search the grid is rebuilt, and CheckGrid1IndexValide keeps the selected index
        ' in range. That row is marked "V" and loaded by its cell 2 and cell 14 values; an empty
        ' result clears the form.
        If Me.ViewState("strWorkStatus") = "search" Then
            Me.BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.ViewState("strWorkStatus") = ""

            Me.DataGrid1.DataBind()
            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                Me.DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Me.GetCurrentData(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text, Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
            Else
                Me.TxtClear(False)
            End If

        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            ' Outside add and edit, a newly added record number moves the form to that record and
            ' is then cleared; otherwise the selected row is reloaded. Afterwards the status is
            ' reset to empty.
            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                If strAddAcmNo <> Nothing Then
                    Me.MoveToCurrentData(strAddAcmNo, Nothing, Nothing, Nothing, 0, 0)

                    strAddAcmNo = Nothing
                Else
                    Me.GetCurrentData(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text, Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
                End If
                Me.DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Me.ShowProdNum()

            Else
                Me.TxtClear(False)
            End If
            Me.ViewState("strWorkStatus") = ""


        Else
            ' During add or edit the form keeps the user's input; only the selection marker is
            ' redrawn.
            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                Me.DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If
        ' objCtrl2 receives the work status and the record number kept in TBAcmWordNum's tooltip;
        ' Val of an empty tooltip gives 0.
        If Not (objCtrl2 Is Nothing) Then
            objCtrl2.SetWorkStatus = Me.ViewState("strWorkStatus")
            objCtrl2.SetDefAcmNo = CInt(Val(TBAcmWordNum.ToolTip))

        End If


        ' Called again so the controls see the state chosen in this handler.
        Call SetAllCtrlVariable()

    End Sub

    Private Sub FrmProdApply_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' Buttons are recomputed only outside add and edit, which leaves the editing layout set by
        ' the event handlers.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If

        If TBAcmWordNum.ToolTip <> "" Then

            ' The approval frame URL carries the default year and the record number from the
            ' tooltip. For example, year 98 and tooltip "1234" give acmYear=98&acmno=1234.
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & Val(TBAcmWordNum.ToolTip)
        End If

        ' Print is disabled when the grid is empty and enabled only outside add and edit; during
        ' add or edit it keeps its earlier state.
        With DataGrid1
            If .Items.Count = 0 Then
                BtnPrint1.Disabled = True
            Else
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
                    BtnPrint1.Disabled = False
                End If
            End If
        End With

        ' Runs after CheckBtnFun, so AllowAdd=0 in the menu mode disables adding whatever state
        ' CheckBtnFun chose.
        If bolAllowAdd = "0" Then
            BtnAdd.Enabled = False

        End If

        '清掉客戶端物件記憶體。
        If Not (objCtrl3 Is Nothing) Then
            ' The handlers on objCtrl3 and objCtrl2 are removed one by one, each behind a null
            ' check for controls not loaded in this mode.
            RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
        End If

        If Not (objCtrl3 Is Nothing) Then
            RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
        End If

        If Not (objCtrl3 Is Nothing) Then
            RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
        End If

        If Not (objCtrl2 Is Nothing) Then
            RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        End If

        If Not (objCtrl2 Is Nothing) Then
            RemoveHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
        End If

        If Not (objCtrl2 Is Nothing) Then
            RemoveHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
        End If

        If Not (objCtrl2 Is Nothing) Then
            RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
        End If

        ' Handlers are removed before the references are dropped. Of these objects, only
        ' objTmpCtrl4 is disposed; the rest are set to Nothing.
        objTmpCtrl1 = Nothing
        objTmpCtrl2 = Nothing
        objTmpCtrl3 = Nothing
        If Not (objTmpCtrl4 Is Nothing) Then
            objTmpCtrl4.Dispose()
            objTmpCtrl4 = Nothing
        End If

        objCtrl1 = Nothing
        objCtrl2 = Nothing
        objCtrl3 = Nothing

        If Not (objCtrl4 Is Nothing) Then
            objCtrl4 = Nothing
        End If
        If Not (objCtrl5 Is Nothing) Then
            objCtrl5 = Nothing
        End If
        If Not (objCtrl6 Is Nothing) Then
            objCtrl6 = Nothing
        End If
        objTmpCtrl7 = Nothing
        If Not (objCtrl7 Is Nothing) Then
            objCtrl7 = Nothing
        End If

    End Sub

    '取得表單設定需要驗印的執行否
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        ' objCtrl3 raises this through its SetQuotFlag event. Any value other than "1" unchecks
        ' the box and clears the tooltip, and CheckBtnFun then refreshes the buttons for the new
        ' state.
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.ToolTip = parUserName & ""
            ' The tooltip keeps the signer as "name｜time". When there is no name, the name part
            ' is left empty.
            If parDateTime <> "" Then
                CBSecrearyFlag.ToolTip &= "｜" & parDateTime
            Else
                ' With no time, the tooltip holds only the name; SetCBStatus reads that as a name
                ' with an empty time.
                CBSecrearyFlag.ToolTip &= parDateTime
            End If
        Else
            CBSecrearyFlag.Checked = False
            CBSecrearyFlag.ToolTip = ""
        End If

        Call CheckBtnFun()
    End Sub

    '聲請單設定文書核章人物件
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        ' The reverse of SetQuotFlag: objCtrl3 raises GetCBStatus and reads the ByRef arguments
        ' back. A checked box with an empty tooltip is credited to the login user at the current
        ' time.
        If CBSecrearyFlag.Checked = True Then
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                ' Date.Now is converted to text on assignment to the String parameter, so its
                ' format follows the current culture.
                parDateTime = Date.Now
            Else
                If CBSecrearyFlag.ToolTip.IndexOf("｜") >= 0 Then
                    ' A tooltip "A｜T" splits into user "A" and time "T"; a tooltip without "｜" is
                    ' taken whole as the name.
                    Dim strTmp() As String = CBSecrearyFlag.ToolTip.Split("｜"c)
                    parUserName = strTmp(0)
                    parDateTime = strTmp(1)
                Else
                    parUserName = CBSecrearyFlag.ToolTip
                    parDateTime = ""

                End If
            End If
        Else
            ' An unchecked box reports "0" and empty name and time, whatever the tooltip holds.
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    '20090224 設定傳到核章畫面的製票日期
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)

        ' objCtrl2 raises GetAcmMarkDate to read the mark date, and the text box value is passed
        ' back unchanged.
        parAcmMarkDate = TBAcmMarkDate.Text

    End Sub

End Class
