Imports System.Collections.Generic
Imports System.Web

Imports ToolsFun
Imports AppCtrls
Imports DB.BaseSql.DAT
Imports DB.LSBAct.DAT

''' <summary>
''' Code-behind page that lists records in DataGrid1 and edits the selected one through user
''' controls loaded at run time. UCActMain1 and UCActVisa1 are always loaded; UCActMainProd,
''' UCProdApply and CtrlPayGrpItemData load only when their placeholder exists.
''' ViewState("strWorkStatus") decides the button layout and which PreRender path runs. Its values
''' are "", "add", "edit", "search", "save", "cancel" and "Delete". The controls talk back to the
''' page through events that are attached in LoadAllAscx and detached again before the request ends.
''' </summary>
Public Class FrmActProdFlowSubApply : Inherits System.Web.UI.Page
    Dim objCtrl1 As UCActMain1
    Dim objCtrl2 As UCActMainProd
    Dim objCtrl3 As UCProdApply
    Dim objCtrl4 As UCActVisa1
    ''' <summary>
    ''' Declared without a type, so every member used on it is resolved late, at run time. Page_Load
    ''' sets it to Nothing when the menu has no attachment item code, and every later use first
    ''' checks IsNot Nothing.
    ''' </summary>
    Dim objCtrl7
    ''' <summary>
    ''' The objTmpCtrl fields receive the LoadControl result before it is assigned to the typed
    ''' objCtrl fields. PreRenderComplete sets all of them to Nothing.
    ''' </summary>
    Dim objTmpCtrl7 = New Object
    Dim objTmpCtrl1 = New Object
    Dim objTmpCtrl2 = New Object
    Dim objTmpCtrl3 = New Object
    Dim objTmpCtrl4 = New Object
    Dim intDefYear As Integer, intDefMonth As Integer
    ''' <summary>
    ''' Set by BindGrid1Data, which only assigns DataSource. PreRender performs the actual DataBind
    ''' once and then clears the flag.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Dim strDefKidNum As String, strDefBaseKidNum As String
    Public strModFlag As String
    ''' <summary>
    ''' These are Integers despite the "str" prefix. BtnSave_Click sets them after a successful save
    ''' so that PreRender can move the grid to the saved record. An unset value equals Nothing,
    ''' which is 0 for Integer.
    ''' </summary>
    Dim strAddAcmNo As Integer, strAddAcmNo1 As Integer, strAddAcmYear As Integer
    Dim strDefUserNo As String, strDefUserName As String, strDefDepNo As String, strDefDepName As String, strDefRankNo As String
    Dim strDefTeamNo As String, strDefTeamName As String
    Dim strLoginDepNo As String, strLoginUserName As String, strLoginUserNo As String, strLoginDepName As String
    ''' <summary>
    ''' Set by SetDDLAcmNo1Flag when UCActMain1 raises DDLAcmNo1_ChangeEven. SetAllCtrlVariable
    ''' passes it back into UCActMain1 on the next push.
    ''' </summary>
    Public bolDDLAcmNo1Flag As Boolean
    Dim strLoadSortDepFlag As String = "0"
    ''' <summary>
    ''' intHisListFlag is 9 unless the menu mode sets HisListFlag. In LoadGrid1Data, 9 limits the
    ''' list to the current user's records and 2 limits it to the user's team.
    ''' </summary>
    Dim strAcmWordNum As String, intHisListFlag As Integer = 9, bolAllowAdd As String, strShowNotUnitPass As String, strLoadAddMe As String = ""
    Dim strLoadWorkDepFlag As String, strDefBgtKind As String, strSortPassStage As String, strCateGrpFlag As String
    Dim strEnableWorkUserName As String, strEnableMarkDate As String
    Dim strAtkCode As String = "", strAtkCodeForTmpPay As String = ""
    Dim strMenuID As String, intUsrNo As Integer = 0, intUsePowerNo As Integer = 0, strDefUserLevel As String
    ''' <summary>
    ''' When the session has no lock date, "1911/01/01" is used for CheckLockDate.
    ''' strAutoPassByModify "1" pre-checks the accounting pass box when mod 2 enters add or edit
    ''' layout.
    ''' </summary>
    Dim strLockDate As String, strAutoPassByModify As String = "0"
    ''' <summary>
    ''' Second-level number found by a search or a save. SetAcmNo1Data hands it to UCActMain1 once
    ''' and then resets it.
    ''' </summary>
    Dim intFindAcmNo1 As Integer
    Public strCheckModFlag As String
    Public strHideFlowUIFlag As String

#Region "自動驗證登入是否有開啟流程簽核網頁"
    ''' <summary>
    ''' Recomputed on every request from the FormType query string. A non-empty FormType makes the
    ''' page run in flow mode.
    ''' </summary>
    Dim IsFlowFlag As Boolean = False   '是否由流程控制開啟的頁面
    Dim FormType As String = ""         '流程+來源單號 
#End Region
    ''' <summary>
    ''' Filled from the menu mode string. FlowMod "1" enables the BPMFlag checks and the send
    ''' button. FormNameFlag "1" hides records that have a form name. chkPower "1" turns on the
    ''' permission count checks.
    ''' </summary>
    Dim strFlowModFlag As String, strFormNameFlag As String, strchkPowerFlag As String

    ''' <summary>
    ''' Handler for UCActVisa1.GetAcmMarkDate. The control raises the event with a ByRef variable,
    ''' and the page fills it with the mark date currently shown.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = TBAcmMarkDate.Text
    End Sub

    ''' <summary>
    ''' Handler for UCActMainProd.SetQuotFlag. The box is checked only when parQuot is "1". The
    ''' tooltip becomes user name plus "｜" plus date when a date is given, otherwise the name alone.
    ''' For example, ("1", "U01", "2/3") gives a checked box with tooltip "U01｜2/3". parPassMemo and
    ''' parPassMoney are not read.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo _
        As String, ByRef parPassMoney As Double)
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
        Else
            CBSecrearyFlag.Checked = False
        End If
        CBSecrearyFlag.ToolTip = If(parUserName Is Nothing, "", parUserName)
        If If(parDateTime Is Nothing, "", parDateTime) <> "" Then
            CBSecrearyFlag.ToolTip = CBSecrearyFlag.ToolTip & "｜" & parDateTime
        Else
            CBSecrearyFlag.ToolTip = CBSecrearyFlag.ToolTip & parDateTime
        End If

    End Sub

    ''' <summary>
    ''' Handler for UCActMainProd.GetCBStatus, the reverse of SetQuotFlag. It reads the secretary
    ''' box back into the ByRef arguments. A checked box with an empty tooltip reports the login
    ''' user and the current time. Otherwise the tooltip is split on "｜", so "U01｜2/3" gives user
    ''' "U01" and date "2/3". An unchecked box reports "0" with empty user and date.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        If CBSecrearyFlag.Checked = True Then
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = Date.Now
            Else
                Dim strAry() As String = CBSecrearyFlag.ToolTip.Split("｜")
                parUserName = strAry(0)
                parDateTime = If(strAry.Length > 1, strAry(1), "")
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    ''' <summary>
    ''' Handler for UCActMain1.SetVisaTypeVal. Each checkbox is found by ID and skipped when
    ''' FindControl returns Nothing, so markup without one of them still works.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean _
        , ByVal parEtcPayment As Boolean, ByVal parAutoBidFlag As Boolean, ByVal parAutoTmpPay As Boolean)
        Dim objCB As CheckBox = FindControl("CBAllowanceFlag")
        If objCB IsNot Nothing Then objCB.Checked = parAllowanceFlag
        objCB = FindControl("CBSeparateFlag")
        If objCB IsNot Nothing Then objCB.Checked = parSeparateFlag
        objCB = FindControl("CBEPayment")
        If objCB IsNot Nothing Then objCB.Checked = parEtcPayment
        objCB = FindControl("CBDocFlag")
        If objCB IsNot Nothing Then objCB.Checked = parDocFlag
        objCB = FindControl("CBAutoBid")
        If objCB IsNot Nothing Then objCB.Checked = parAutoBidFlag
        objCB = FindControl("CBAutoTempPay")
        If objCB IsNot Nothing Then objCB.Checked = parAutoTmpPay
    End Sub

    ''' <summary>
    ''' Handler for UCActMain1.SetAccPassVal. Unlike the unit and secretary versions, the tooltip is
    ''' always set to name｜date, even when the flag is not "1". The pass money is shown with "#,0",
    ''' so 1234567.8 is displayed as "1,234,568".
    ''' </summary>
    Private Sub SetAccPassVal(ByVal parAccPassFlag As String, ByVal parPassUserName As String, ByVal parPassDate As String _
                              , ByVal parPassMemo As String, Optional ByVal parPassMoney As Double = 0)

        CBAccPassFlag.Checked = IIf(If(parAccPassFlag, "") = "1", True, False)
        CBAccPassFlag.ToolTip = parPassUserName & "｜" & parPassDate
        Dim objTB As TextBox = FindControl("TBAcmPassDate")
        If objTB IsNot Nothing Then objTB.Text = If(DB.Base.BIZ.BaseBiz.WDateToCDate(parPassDate), "")

        objTB = FindControl("TBAcmPassMoney")
        If objTB IsNot Nothing Then objTB.Text = Format(parPassMoney, "#,0")

        objTB = FindControl("TBAcmPassMemo")
        If objTB IsNot Nothing Then objTB.Text = If(parPassMemo, "")

    End Sub

    ''' <summary>
    ''' Handler for UCActMain1.SetAcmUnitPassVal. The tooltip holds name｜date only when the flag is
    ''' "1" and is cleared otherwise. The pass processes rely on that empty tooltip. Memo and money
    ''' are ignored.
    ''' </summary>
    Private Sub SetAcmUnitPassVal(ByVal parAcmUnitPassFlag As String, ByVal parAcmUnitPassName As String, ByVal parAcmUnitPassDate As String _
                                  , ByVal parAcmUnitPassMemo As String, Optional ByVal parAcmUnitPassMoney As Double = 0)

        CBAcmUnitPassFlag.Checked = IIf(If(parAcmUnitPassFlag, "") = "1", True, False)
        If If(parAcmUnitPassFlag, "") = "1" Then
            CBAcmUnitPassFlag.ToolTip = parAcmUnitPassName & "｜" & parAcmUnitPassDate
        Else
            CBAcmUnitPassFlag.ToolTip = ""
        End If

    End Sub

    ''' <summary>
    ''' Handler for UCActMain1.SetSecPassVal, with the same tooltip rule as SetAcmUnitPassVal but
    ''' applied to the secretary box.
    ''' </summary>
    Private Sub SetSecPassVal(ByVal parAcmSecPassFlag As String, ByVal parAcmSecPassName As String, ByVal parAcmSecPassDate As String _
                              , ByVal parAcmSecPassMemo As String, Optional ByVal parAcmSecPassMoney As Double = 0)

        CBSecrearyFlag.Checked = IIf(If(parAcmSecPassFlag, "") = "1", True, False)
        If If(parAcmSecPassFlag, "") = "1" Then
            CBSecrearyFlag.ToolTip = parAcmSecPassName & "｜" & parAcmSecPassDate
        Else
            CBSecrearyFlag.ToolTip = ""
        End If
    End Sub

    ''' <summary>
    ''' Handler for the SetBtnStatusByVisaMoneyLeft event of UCActMain1 and UCActVisa1. It can only
    ''' disable buttons; a False argument leaves that button as it is. Buttons are re-enabled by
    ''' BtnSaveStatus and CheckBtnFun.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, Optional ByVal parEditFlag As Boolean = False _
                         , Optional ByVal parDelFlag As Boolean = False)
        If parAddFlag = True Then BtnAdd.Enabled = False
        If parEditFlag = True Then BtnEdit.Enabled = False
        If parDelFlag = True Then BtnDelete.Enabled = False
    End Sub

    Private Sub SetDDLAcmNo1Flag(ByVal parFlag As Boolean)
        bolDDLAcmNo1Flag = parFlag
    End Sub

    ''' <summary>
    ''' Handler raised by UCActMainProd and UCActVisa1. It reads the current second-level number
    ''' from UCActMain1 and pushes it into the other controls. It also recomputes the pay number for
    ''' objCtrl7 from the acmNo kept in TBAcmWordNum.ToolTip. When UCActMain1 is absent, 0 is
    ''' pushed.
    ''' </summary>
    Private Sub GetCurrentAcmNo1Val()
        Dim intValue As Integer = 0
        If objCtrl1 IsNot Nothing Then intValue = objCtrl1.GetAcmNo1Val()

        If objCtrl2 IsNot Nothing Then objCtrl2.SetDefAcmNo1 = intValue
        If objCtrl3 IsNot Nothing Then objCtrl3.SetDefAcmNo1 = intValue
        If objCtrl4 IsNot Nothing Then objCtrl4.SetDefAcmNo1 = intValue

        If objCtrl7 IsNot Nothing Then
            Dim intPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intValue)
            objCtrl7.intCtrlAcmNo1 = intValue
            objCtrl7.intCtrlAcpPayNo = intPayNo
        End If
    End Sub

    ''' <summary>
    ''' Picks the lowest acpPayNo of actPay for the default year, acmNo and acmNo1. A null acmNo1 in
    ''' the table is matched as 0. The integers are concatenated directly into the SQL text.
    ''' </summary>
    Private Function GetTmpPayNo(ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As Integer
        Dim strSql As String
        strSql = " Select Top 1 acpPayNo From actPay Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And IsNull(acmNo1,0)=" & parAcmNo1 & " Order By 1 "
        GetTmpPayNo = MsDbFun.GetDbVal(strSql, Nothing, Nothing)
        '若無資料回傳 0
    End Function

    ''' <summary>
    ''' Runs on every request, postbacks included. The dynamic controls must exist and have their
    ''' event handlers attached before view state and postback events are processed.
    ''' </summary>
    Private Sub FrmProdSubApply_InitComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.InitComplete
        Call LoadAllAscx()
    End Sub

    ''' <summary>
    ''' Reads the session defaults and parses the menu mode into the flag fields. It ends the
    ''' response when the menu is missing or not permitted. On the first request it also prepares
    ''' the filter lists, and in flow mode it runs the search for the record named in the query
    ''' string.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strModInfo() As String, i As Integer
        Dim mnuDict As SortedList
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"))
        intDefYear = Session("Default_Year") : intDefMonth = Session("Default_Month")
        intDefYear = Session("Default_Year") : intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo") : strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName") : strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo") : strDefTeamName = Session("default_TeamName")
        strLoginDepName = Session("Login_UnitName") : strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo") : strLoginUserNo = Session("Login_UserNo")
        strDefUserLevel = Session("default_Level")
        ' An empty level becomes "9". CheckBtnFun and the edit and delete checks treat any level
        ' above 2 as an ordinary user.
        If strDefUserLevel = "" Then strDefUserLevel = "9"
        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then strLockDate = "1911/01/01"
        intUsrNo = StrFun.atoi(HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = ToolsFun.StrFun.atoi(DB.sysMenu.DAT.sysMenuBZ.Request("usePowerNo"))
        strMenuID = Request.QueryString("MenuID")
        ' VB compares a string with Nothing as an empty string. A missing MenuID and an empty
        ' MenuID therefore both end the response here.
        If strMenuID <> Nothing Then
            mnuDict = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID)
            If mnuDict("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
            Else
                ' The mode string is "key=value" pairs joined by "&". Keys are compared
                ' case-insensitively and unknown keys are ignored. For example,
                ' "mod=2&AcmKidNum=K&AllowAdd=1" sets strModFlag "2", strDefKidNum "K" and
                ' bolAllowAdd "1".
                strModInfo = Split(mnuDict("mnuMode") & "", "&")
                For i = 0 To UBound(strModInfo)
                    If LCase(Split(strModInfo(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("BaseAcmKidNum") Then
                        strDefBaseKidNum = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("HisListFlag") Then
                        ' The text value is converted implicitly to Integer.
                        intHisListFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("AllowAdd") Then
                        bolAllowAdd = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("loadWorkDepflag") Then
                        ' For loadWorkDepflag, EnableWorkUserName, EnableMarkDate and
                        ' AutoPassByModify an empty value becomes "0"; the other keys keep an
                        ' empty value as it is.
                        strLoadWorkDepFlag = If(Split(strModInfo(i), "=")(1) & "" = "", "0", Split(strModInfo(i), "=")(1))
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = If(Split(strModInfo(i), "=")(1) & "" = "", "0", Split(strModInfo(i), "=")(1))
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = If(Split(strModInfo(i), "=")(1) & "" = "", "0", Split(strModInfo(i), "=")(1))
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = If(Split(strModInfo(i), "=")(1) & "" = "", "0", Split(strModInfo(i), "=")(1))
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("CheckMod") Then
                        strCheckModFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("FlowMod") Then
                        strFlowModFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("FormNameFlag") Then
                        strFormNameFlag = Split(strModInfo(i), "=")(1)
                    ElseIf LCase(Split(strModInfo(i), "=")(0)) = LCase("chkPower") Then
                        strchkPowerFlag = Split(strModInfo(i), "=")(1)
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
        End If
        ' When acmwordnum is present, LoadGrid1Data limits the list to that word number and resets
        ' the month and pass filters.
        strAcmWordNum = If(Request.QueryString("acmwordnum") & "" = "", "", Request.QueryString("acmwordnum"))
        ' The field starts as "" on every request, so this lookup runs each time. The item code
        ' comes from the menu alias, or from the menu name when the alias is empty. An empty
        ' result drops the references to the pay-item control, but the control stays in its
        ' placeholder.
        If If(strAtkCodeForTmpPay, "") = "" Then
            Dim strAC = ""
            strAC = mnuDict("mnuAlias") & ""
            If strAC = "" Then strAC = mnuDict("mnuName") & ""
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(If(strAC, ""))

            If If(strAtkCodeForTmpPay, "") = "" Then
                objCtrl7 = Nothing : objTmpCtrl7 = Nothing
            End If
        End If
        ' The pass table is shown only in mod 2.
        If strModFlag = "2" Then
            TablePass.Visible = True
        Else
            TablePass.Visible = False
        End If
        If Not IsPostBack Then
            ' Selects the month by list position, not by value.
            DDLSortMonth.SelectedIndex = intDefMonth
            ' Two browser confirm dialogs must both be accepted before the delete postback is
            ' sent.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The script disables the Save button on the client. Because a disabled button does
            ' not submit, the postback call is appended explicitly.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")
            ' Mod 2 lists every department, with "......" as the first entry, and preselects the
            ' user's department. The other modes list only the user's department.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)
            Else
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Date.Today, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If
            BtnSaveStatus()
            ' Only sets the data source and BindFlag; PreRender binds the grid.
            BindGrid1Data()
        End If
        TBModFlag.Value = strModFlag

#Region "FlowFlag"
        FormType = Request.QueryString("FormType")
        '自動驗證登入是否有開啟流程簽核網頁
        If String.IsNullOrEmpty(FormType) Then
            IsFlowFlag = False
        Else
            IsFlowFlag = True
        End If
#End Region

        ' Pushes the page state into the controls now. PreRender calls it again after event
        ' handlers have changed that state.
        SetAllCtrlVariable()

#Region "查詢FlowList單號"
        ' In flow mode, the search text is built as "wordnum-acmNo1", or just the word number, and
        ' the search handler is called directly. This is the same path the search box and
        ' CallSearchFun use.
        If IsFlowFlag = True Then
            Dim acmNo1 As String = ""
            acmNo1 = Request.QueryString("acmNo1")

            '判斷是否有二級編號
            If String.IsNullOrEmpty(acmNo1) Then
                '若沒有二級編號，只撈一級
                TBSearchSql.Text = strAcmWordNum
            Else
                TBSearchSql.Text = strAcmWordNum & "-" & acmNo1
            End If
            TBSearchSql_TextChanged(TBSearchSql, Nothing)

        End If
#End Region
    End Sub

    Private Sub FrmActProdFlowSubApply_PreLoad(sender As Object, e As EventArgs) Handles Me.PreLoad

    End Sub
    ''' <summary>
    ''' Chooses one of three paths. After a search, the grid is rebound, the first row is selected
    ''' and its data is loaded. Outside add and edit, the page shows either the record just saved or
    ''' the selected row, and clears the header boxes when the grid is empty. In add or edit, only
    ''' the selection mark is redrawn.
    ''' </summary>
    Private Sub FrmTravelApply_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Binds at most once per request, then clears the flag.
        If BindFlag Then DataGrid1.DataBind() : BindFlag = False

        If Me.ViewState("strWorkStatus") = "search" Then
            BindGrid1Data()
            BindFlag = False : Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' Cell 0 shows "V" on the selected row. Cell 2 supplies the acmNo and cell 4 the
                ' word number that GetCurrentData looks up.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
            End If
        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide() : DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Non-zero only on the request in which BtnSave_Click succeeded.
                If strAddAcmNo <> Nothing Then
                    MoveToCurrentData(strAddAcmNo)
                    ' After an edit, the saved second-level number is queued. UCActMain1 collects
                    ' it through SetAcmNo1Data. An add leaves strAddAcmNo1 at 0, so nothing is
                    ' queued.
                    If strAddAcmNo1 <> Nothing Then intFindAcmNo1 = strAddAcmNo1
                    strAddAcmNo = Nothing
                Else
                    GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
                End If

            Else
                TBAcmWordNum.Text = "" : TBAcmWordNum.ToolTip = "" : TBWordSubNum.Text = "" : TBAcmMarkDate.Text = "" : TBAcmMoney.Text = ""
            End If
            Me.ViewState("strWorkStatus") = ""
        Else
            If DataGrid1.Items.Count > 0 Then CheckGrid1IndexValide() : DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
        End If
        '呼叫子UC 
        SetAllCtrlVariable()

    End Sub
    ''' <summary>
    ''' The last place in the request where the controls are still available. It builds the print
    ''' arguments, adjusts the form name list, locks fields in flow mode and detaches the handlers.
    ''' It then clears the control references, so nothing after that step may use them, and finally
    ''' sets the button states.
    ''' </summary>
    Private Sub FrmProdSubApply_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        '列印表單
        Dim parArg As String
        ' Example: year Y, acmNo 15, word number W and second-level number 2 give
        ' "&acmYear=Y&acmNo=15&acmwordnum=W&acmNo1=2&..." plus the fixed pay and page quantity
        ' values.
        parArg = "&acmYear=" & intDefYear & "&acmNo=" & Val(TBAcmWordNum.ToolTip) & "&acmwordnum=" & TBAcmWordNum.Text & "&acmNo1=" & objCtrl1.GetAcmNo1Val & "&acpPayYear=0&acpPayNo=0&acmkidnum=" & strDefKidNum & "&page1qty=7&page2qty=43"
        BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" & parArg & "');")
        '畫面控制項內容調整
        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        Dim LBForm As Label = objCtrl1.FindControl("UCLBNowFormName")
        If DDL IsNot Nothing And LBForm IsNot Nothing Then
            '設定表單
            If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
                ' Outside add and edit, the form name list is cut down to the single name shown by
                ' UCActMain1, so it displays the saved value. LoadDDLData restores the full list
                ' on add or edit.
                Dim NewItem As New System.Web.UI.WebControls.ListItem
                NewItem.Text = LBForm.Text
                NewItem.Value = LBForm.Text
                DDL.Items.Clear()
                DDL.Items.Add(NewItem)
            ElseIf Me.ViewState("strWorkStatus") = "edit" Then
                If LBForm IsNot Nothing Then
                    DDL.SelectedIndex = WebDDListFun.FindIdx(DDL.Items, LBForm.Text)
                End If
            End If
        End If
        '設定部門編號
        Dim DDL2 As DropDownList = objCtrl1.FindControl("DDLAcmNo1")
        ' In flow mode the second-level number list is locked while browsing.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DDL2 IsNot Nothing Then
                If IsFlowFlag = True Then DDL2.Enabled = False
            End If
        End If
        '設定再簽金額
        Dim TB2 As TextBox = objCtrl1.FindControl("TBAcmMoney2")
        ' The second amount box is locked only while editing in flow mode.
        If Me.ViewState("strWorkStatus") = "edit" Then
            If TB2 IsNot Nothing Then
                If IsFlowFlag = True Then TB2.Enabled = False
            End If
        End If
        '工作部門
        DDL = objCtrl1.FindControl("DDLWorkDep")
        If DDL IsNot Nothing Then
            If IsFlowFlag = True Then DDL.Enabled = False
        End If
        '申請人
        DDL = objCtrl1.FindControl("DDLStaffName")
        If DDL IsNot Nothing Then
            If IsFlowFlag = True Then DDL.Enabled = False
        End If

        'BPM工號
        DDL = objCtrl1.FindControl("DDLBPMAccount")
        If DDL IsNot Nothing Then
            If IsFlowFlag = True Then DDL.Enabled = False
        End If
        '補入決算
        Dim CB As CheckBox = objCtrl1.FindControl("CBAcmAddInMisFlag")
        If CB IsNot Nothing Then
            If IsFlowFlag = True Then CB.Enabled = False
        End If

        ' UCActMain1 and UCActVisa1 raise Shared events, so each request must detach what
        ' LoadAllAscx attached. Otherwise handlers of finished pages would pile up on the class.
        RemoveHandler objCtrl1.DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
        RemoveHandler objCtrl1.CallSearchFun, AddressOf CallSearchFun
        RemoveHandler objCtrl1.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        RemoveHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler objCtrl1.SetAccPassVal, AddressOf SetAccPassVal
        RemoveHandler objCtrl1.SetSecPassVal, AddressOf SetSecPassVal
        RemoveHandler objCtrl1.SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
        If objCtrl2 IsNot Nothing Then
            RemoveHandler objCtrl2.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            RemoveHandler objCtrl2.GetCBStatus, AddressOf SetCBStatus
            RemoveHandler objCtrl2.SetQuotFlag, AddressOf SetQuotFlag
            RemoveHandler objCtrl2.GetAcmProdFac, AddressOf SetAllAcmProdFac
        End If
        RemoveHandler objCtrl4.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
        RemoveHandler objCtrl4.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl4.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj

        ' Drops every control reference. No code after this point in the handler uses objCtrl1 to
        ' objCtrl7.
        If objTmpCtrl1 IsNot Nothing Then objTmpCtrl1 = Nothing
        If objTmpCtrl2 IsNot Nothing Then objTmpCtrl2 = Nothing
        If objTmpCtrl3 IsNot Nothing Then objTmpCtrl3 = Nothing
        If objTmpCtrl4 IsNot Nothing Then objTmpCtrl4 = Nothing
        If objCtrl1 IsNot Nothing Then objCtrl1 = Nothing
        If objCtrl2 IsNot Nothing Then objCtrl2 = Nothing
        If objCtrl3 IsNot Nothing Then objCtrl3 = Nothing
        If objCtrl4 IsNot Nothing Then objCtrl4 = Nothing
        objTmpCtrl7 = Nothing : objCtrl7 = Nothing
        ' In add or edit, the layout set by BtnAddStatus is kept.
        If Not Me.ViewState("strWorkStatus") = "add" AndAlso Not Me.ViewState("strWorkStatus") = "edit" Then
            CheckBtnFun()
        End If
        ' Runs after CheckBtnFun so that the flow rules override its button states.
        ' strHideFlowUIFlag holds a CSS display value: "block" outside flow mode and "none" inside
        ' it.
        If IsFlowFlag = False Then
            IsFlowFlag = False
            Call Control_Flow_UI(IsFlowFlag, FormType)
            strHideFlowUIFlag = "display:block"
        Else
            IsFlowFlag = True
            Call Control_Flow_UI(IsFlowFlag, FormType)
            strHideFlowUIFlag = "display:none"
        End If
    End Sub
    ' UCActMain1、UCActVisa1 的 Shared 事件掛在類別上：請求提早結束 (Response.End、轉址、錯誤) 時 PreRenderComplete 不會執行，
    ' SetAcmNo1Data 也未在該處卸除，故於 Unload 一併卸除本頁的處理常式，以免之後的請求再執行到本頁
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        RemoveHandler UCActMain1.DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
        RemoveHandler UCActMain1.CallSearchFun, AddressOf CallSearchFun
        RemoveHandler UCActMain1.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        RemoveHandler UCActMain1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler UCActMain1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler UCActMain1.SetAcmNo1Data, AddressOf SetAcmNo1Data
        RemoveHandler UCActVisa1.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
        RemoveHandler UCActVisa1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler UCActVisa1.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
    End Sub

    ''' <summary>
    ''' Builds a count query over actVisa2 and actPayVisa for the given acmNo with acmNo1 0.
    ''' </summary>
    Private Sub ChkBtnEnable(ByVal parAcmNo As Integer)
        Dim strSql As String
        '檢查是否有決標或報支階段
        '簽證資料未建檔資料
        strSql = " Select Count(*) From actVisa2 Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And acmNo1 =0 " & vbCrLf
        strSql &= " Union "
        '簽證資料已建檔資料
        strSql &= " Select Count(*) From actPayVisa Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And acmNo1=0 " & vbCrLf
        Dim dt As DataTable
        MsDbFun.GetDbTable(strSql)
        Dim i As Integer
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
            Next
        End If
    End Sub
    ''' <summary>
    ''' Handler for UCActMain1.CallSearchFun. It builds "wordnum-acmNo1" from the shown word number
    ''' and runs the search handler. Word number K1 with acmNo1 2 becomes "K1-2".
    ''' </summary>
    Private Sub CallSearchFun(ByVal parAcmNo1 As Integer)
        TBSearchSql.Text = TBAcmWordNum.Text & "-" & parAcmNo1
        TBSearchSql_TextChanged(TBSearchSql, Nothing)
    End Sub
    ''' <summary>
    ''' One-shot hand-over to UCActMain1. The pending number is returned and the field is reset to
    ''' 0, so a second call in the same request yields 0.
    ''' </summary>
    Private Sub SetAcmNo1Data(ByRef parAcmNo1 As Integer)
        parAcmNo1 = intFindAcmNo1 : intFindAcmNo1 = Nothing
    End Sub
    ''' <summary>
    ''' UCActMain1 and UCActVisa1 are loaded into fixed placeholders without a guard. The other
    ''' three controls load only when their placeholder exists, and any load error leaves their
    ''' fields Nothing. That is why the rest of the page tests those fields before use, while
    ''' objCtrl1 and objCtrl4 are used directly.
    ''' </summary>
    Private Sub LoadAllAscx()
        objTmpCtrl1 = Me.LoadControl("AppCtrls\CtrlsAct\UCActMain1.ascx")
        objCtrl1 = objTmpCtrl1
        PlaceHolder1.Controls.Add(objCtrl1)

        objTmpCtrl4 = Me.LoadControl("AppCtrls\CtrlsAct\UCActVisa1.ascx")
        objCtrl4 = objTmpCtrl4
        PlaceHolder4.Controls.Add(objCtrl4)

        Dim objPH As PlaceHolder = FindControl("PlaceHolder2")
        If objPH IsNot Nothing Then
            Try
                objTmpCtrl2 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                objCtrl2 = objTmpCtrl2
                If objCtrl2 IsNot Nothing Then objPH.Controls.Add(objCtrl2)
            Catch ex As Exception
                objTmpCtrl2 = Nothing : objCtrl2 = Nothing
            End Try
        End If

        objPH = FindControl("PlaceHolder3")
        If objPH IsNot Nothing Then
            Try
                objTmpCtrl3 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                objCtrl3 = objTmpCtrl3
                If objCtrl3 IsNot Nothing Then objPH.Controls.Add(objCtrl3)
            Catch ex As Exception
                objTmpCtrl3 = Nothing : objCtrl3 = Nothing
            End Try
        End If

        objPH = FindControl("PlaceHolder7")
        If objPH IsNot Nothing Then
            Try
                objTmpCtrl7 = Me.LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If objCtrl7 IsNot Nothing Then objPH.Controls.Add(objCtrl7)
            Catch ex As Exception
                objTmpCtrl7 = Nothing : objCtrl7 = Nothing
            End Try
        End If

        ' Attached anew on every request because the controls are recreated. SetAcmNo1Data is
        ' detached only in Page_Unload.
        AddHandler objCtrl1.DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
        AddHandler objCtrl1.CallSearchFun, AddressOf CallSearchFun
        AddHandler objCtrl1.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        AddHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        AddHandler objCtrl1.SetAccPassVal, AddressOf SetAccPassVal
        AddHandler objCtrl1.SetSecPassVal, AddressOf SetSecPassVal
        AddHandler objCtrl1.SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
        AddHandler objCtrl1.SetAcmNo1Data, AddressOf SetAcmNo1Data
        If objCtrl2 IsNot Nothing Then
            AddHandler objCtrl2.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            AddHandler objCtrl2.GetCBStatus, AddressOf SetCBStatus
            AddHandler objCtrl2.SetQuotFlag, AddressOf SetQuotFlag
            AddHandler objCtrl2.GetAcmProdFac, AddressOf SetAllAcmProdFac
        End If
        If objCtrl4 IsNot Nothing Then
            AddHandler objCtrl4.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            AddHandler objCtrl4.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
            AddHandler objCtrl4.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        End If
    End Sub
    ''' <summary>
    ''' Also the handler for UCActMain1.GetAllSessionData_Even. It copies work status, year, month
    ''' and acmNo into each control. The acmNo is Val of TBAcmWordNum.ToolTip, so an empty tooltip
    ''' gives 0. Checkbox states are passed as "1" or "0".
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        ' Read before any setting is pushed, so it reflects UCActMain1 as it stood when this
        ' method was called.
        Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
        Dim CB As CheckBox

        With objCtrl1
            .SetWorkStatus = Me.ViewState("strWorkStatus") : .SetDefYear = intDefYear : .SetDefMonth = intDefMonth
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            .strCtrlAcmKidNum = strDefKidNum : .strCtrlModFlag = strModFlag : .strCtrlStageFlag = "1"
            .bolDDLAcmNo1Flag = bolDDLAcmNo1Flag
            '增加傳入單位編號與單位名稱
            .strCtrlLoginDepNo = strLoginDepNo : .strCtrlLoginUserName = strLoginUserName : .strCtrlLoginUserNo = strLoginUserNo
            .strCtrlDefWorkDepNo = strDefDepNo : .strCtrlDefUserName = strDefUserName
            .strSetWorkUserName = strDefUserName
            .strDocFlag = IIf(CBDocFlag.Checked, "1", "0") : .strSeparateFlag = IIf(CBSeparateFlag.Checked, "1", "0")
            .strAllowanceFlag = IIf(CBAllowanceFlag.Checked, "1", "0")
            CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then .strAutoBidFlag = IIf(CB.Checked, "1", "0")
            CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then .strAutoPrePayFlag = IIf(CB.Checked, "1", "0")
            .strCtrlBaseAcmKidNum = strDefBaseKidNum : .strCtrlAcmKidNum = strDefKidNum : .strCtrlCateGrpFlag = strCateGrpFlag
            CB = FindControl("CBEPayment") : If CB IsNot Nothing Then .strCtrlAcmEtcPayment = IIf(CB.Checked, "1", "0")
            .strCtrlEnableWorkUserName = strEnableWorkUserName : .strCtrlEnableMarkDate = strEnableMarkDate
            If DDLSortDep.SelectedValue <> "" Then
                ' The string is compared numerically. "0" sends the chosen department as the work
                ' unit filter; any other value sends it as the budget unit filter.
                If strLoadSortDepFlag = 0 Then
                    .strCtrlDefSortWorkDepCode = DDLSortDep.SelectedValue : .strCtrlDefSortBgtDepCode = ""
                Else
                    .strCtrlDefSortWorkDepCode = "" : .strCtrlDefSortBgtDepCode = DDLSortDep.SelectedValue
                End If
            End If
            Call ActMain1UC_SetFormName()
            .strCtrlCheckModFlag = strCheckModFlag '增加判斷傳入流程註記    
            If strFormNameFlag = "1" Then .strCtrlFilterFormNameMod = "1"
        End With
        If objCtrl2 IsNot Nothing Then
            With objCtrl2
                .SetWorkStatus = Me.ViewState("strWorkStatus") : .SetDefAcmNo = Val(TBAcmWordNum.ToolTip) : .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
                ' A second-level number of 0 reaches the two product controls as -1. UCActVisa1
                ' and the pay-item control receive the raw value.
                .SetDefAcmNo1 = IIf(intAcmNo1 = 0, -1, intAcmNo1)
            End With
        End If
        If objCtrl3 IsNot Nothing Then
            With objCtrl3
                .SetWorkStatus = Me.ViewState("strWorkStatus") : .SetDefYear = intDefYear : .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo1 = IIf(intAcmNo1 = 0, -1, intAcmNo1)
                Call ProdUC_SetFormName()
            End With
        End If

        With objCtrl4
            .SetWorkStatus = Me.ViewState("strWorkStatus") : .SetDefYear = intDefYear : .SetDefMonth = intDefMonth
            .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            .SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
            .strCtrlAcmKidNum = strDefKidNum : .strCtrlModFlag = strModFlag
            .SetDefAcmNo1 = intAcmNo1
            .intCtrlAcmWordNum = TBAcmWordNum.Text : .strCtrlStageFlag = "1"
        End With

        If objCtrl7 IsNot Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = Me.ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = intAcmNo1
                .intCtrlAcpPayYear = intDefYear
                ' The pay number is looked up again on every push, so it follows the current acmNo
                ' and acmNo1.
                Dim intPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intAcmNo1)
                objCtrl7.intCtrlAcpPayNo = intPayNo
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If

    End Sub
    ''' <summary>
    ''' Clamps the selection into range. With 5 rows, index 12 becomes 4 and index -1 becomes 0.
    ''' Callers only call it when the grid has rows.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' First sets edit and delete by mode and pass state. Mod 2 always allows them. Mod 3 locks
    ''' them and the secretary box once accounting has passed. Mod 5 locks them and the unit box
    ''' once accounting or secretary has passed. Any other mode locks them when any pass is set.
    ''' Users above level 2 are then restricted further by the row values, and finally the lock date
    ''' can disable edit and delete.
    ''' </summary>
    Private Sub CheckBtnFun()
        Dim strAutoBidFlag As String, strAutoTempPay As String, CB As CheckBox

        CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then strAutoBidFlag = IIf(CB.Checked, "1", "0")
        CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then strAutoTempPay = IIf(CB.Checked, "1", "0")

        Select Case strModFlag
            Case "2"
                BtnEdit.Enabled = True : BtnDelete.Enabled = True
            Case "3"
                If CBAccPassFlag.Checked = True Then CBSecrearyFlag.Enabled = False : BtnEdit.Enabled = False : BtnDelete.Enabled = False Else _
                    CBSecrearyFlag.Enabled = True : BtnEdit.Enabled = True : BtnDelete.Enabled = True
            Case "5"
                If CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Then CBAcmUnitPassFlag.Enabled = False : BtnEdit.Enabled = False : BtnDelete.Enabled = False Else _
                    CBAcmUnitPassFlag.Enabled = True : BtnEdit.Enabled = True : BtnDelete.Enabled = True
            Case Else
                If CBAccPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Or CBAcmUnitPassFlag.Checked = True Then _
                    BtnEdit.Enabled = False : BtnDelete.Enabled = False Else _
                    BtnEdit.Enabled = True : BtnDelete.Enabled = True
        End Select

        '20180714 依據管理者身分判斷是否可以修改數據，管理者可直接作業
        If CDbl(strDefUserLevel) > 2 Or strDefUserLevel = "" Then
            '本人資料
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                ' Cells 11 and 12 of the selected row hold counts. If either is above 0, editing
                ' stays open only when auto-bid is on and cell 12 is 0, or when auto temporary pay
                ' is on. For example, cell 11 = 1, cell 12 = 0 with auto-bid on keeps both buttons
                ' enabled. When both cells are 0, edit and delete are disabled.
                If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 OrElse Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0 Then
                    If (strAutoBidFlag = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) = 0) Or strAutoTempPay = "1" Then
                        BtnDelete.Enabled = True : BtnEdit.Enabled = True
                    Else
                        BtnDelete.Enabled = False : BtnEdit.Enabled = False : CBAccPassFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
                    End If
                Else
                    BtnEdit.Enabled = False : BtnDelete.Enabled = False
                End If
            End If
        Else
            ' Users at level 2 or below may add, edit and delete regardless of pass state.
            BtnAdd.Enabled = True : BtnEdit.Enabled = True : BtnDelete.Enabled = True
        End If

        '=============================================================================================
        '確認此動支日期如果已關帳 則無法處理
        DB.Base.BIZ.BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)
        '=============================================================================================

    End Sub
    ''' <summary>
    ''' Loads one record by the acmNo and word number taken from the grid cells. Cell text is
    ''' converted implicitly to Integer. When no row comes back, the header boxes are cleared and
    ''' the accounting pass box is disabled.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing _
                               , Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As New DataTable
        dt = BaseAct.GetAllActMainDT(intDefYear, , , parAcmNo, parAcmWordNum, "1",,,,,,,,,, , , parOrderTxt, "1", strDefBaseKidNum)

        If dt.Rows.Count > 0 Then
            ShowGridSelectData(dt.Rows(0))
        Else
            TBAcmWordNum.Text = "" : TBAcmWordNum.ToolTip = "" : TBWordSubNum.Text = "" : TBAcmMarkDate.Text = "" : TBAcmMoney.Text = ""
            CBAccPassFlag.Enabled = False
        End If
        dt.Dispose() : dt = Nothing
    End Sub
    ''' <summary>
    ''' Reloads the list with the current month, department and hidden find filter, sorts it
    ''' descending and finds the row. A word number is cut at "-", so "K1-2" is looked up as "K1".
    ''' Binding a DataTable uses its sorted DefaultView, so the found index matches the displayed
    ''' order. With index 23 and PageSize 10, the grid shows page 2 with row 3 selected.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As New DataTable, intFindIdx As Integer
        If strLoadSortDepFlag = 0 Then
            dt = LoadGrid1Data(, , 0, DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue, , , TBFindSql.Value)
        Else
            dt = LoadGrid1Data(, , 0, DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue, , TBFindSql.Value)
        End If
        If parAcmNo > 0 Then
            dt.DefaultView.Sort = "acmNo Desc " : intFindIdx = dt.DefaultView.Find(parAcmNo)
        ElseIf parAcmWordNum <> Nothing Then
            Dim strAryTmp() = parAcmWordNum.Split("-")
            dt.DefaultView.Sort = "acmWordNum Desc " : intFindIdx = dt.DefaultView.Find(strAryTmp(0))
        End If

        ' Find returns -1 when the row is filtered out. If neither argument was given, the index
        ' stays 0 and the first row is selected.
        If intFindIdx > -1 Then
            With DataGrid1
                .DataSource = dt : .SelectedIndex = intFindIdx Mod DataGrid1.PageSize : .CurrentPageIndex = intFindIdx \ DataGrid1.PageSize
                .DataBind()
            End With
        Else
            WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
        End If
    End Sub
    ''' <summary>
    ''' TBAcmWordNum.ToolTip holds the acmNo. Most save, pass and query code reads it from there
    ''' with Val or Trim, so it must be set whenever a record is shown.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        TBAcmWordNum.Text = parRow("acmWordNum") & "" : TBAcmWordNum.ToolTip = parRow("acmNo") & ""
        TBWordSubNum.Text = parRow("acmWordNumSubNo") & "" : TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmMarkDate") & "")
        TBAcmMoney.Text = Format(Val(parRow("acmMoney") & ""), "#,0")
    End Sub
    ''' <summary>
    ''' Layout for add and edit. The pass boxes lose AutoPostBack so ticking them does not run a
    ''' pass process at once. The mode's box stays enabled, and its state is applied by the pass
    ''' process after the save commits. The grid position is stored so
    ''' DataGrid1_SelectedIndexChanged can restore it.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False : BtnEdit.Enabled = False : BtnDelete.Enabled = False
        BtnSave.Enabled = True : BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False : BtnPrint1.Disabled = True
        ''20180808 - 『覆核』模式下，點二下查詢後會重複寫入覆核資料，故不可寫入不可設置不可選狀態
        CBAccPassFlag.AutoPostBack = False : CBSecrearyFlag.AutoPostBack = False : CBAcmUnitPassFlag.AutoPostBack = False

        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
            ' With AutoPassByModify "1", mod 2 enters editing with accounting pass pre-checked.
            If strAutoPassByModify = "1" Then CBAccPassFlag.Checked = True
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = True : CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
        End If

        Dim CB As CheckBox = FindControl("CBAllowanceFlag") : If CB IsNot Nothing Then CB.Enabled = True
        CB = FindControl("CBSeparateFlag") : If CB IsNot Nothing Then CB.Enabled = True
        CB = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Enabled = True
        CB = FindControl("CBDocFlag") : If CB IsNot Nothing Then CB.Enabled = True
        CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then CB.Enabled = True
        CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then CB.Enabled = True

        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        If DDL IsNot Nothing Then
            ' The form name can be chosen only for a new entry. Callers set the work status before
            ' calling this method, so that choice depends on the order of those two steps.
            If Me.ViewState("strWorkStatus") = "edit" Then
                DDL.Enabled = False
            Else
                DDL.Enabled = True
            End If
        End If

        BtnSend.Enabled = False

        DDLSortMonth.Enabled = False : DDLSortDep.Enabled = False : DDLSortPassFlag.Enabled = False
        GetCurrentIndex()
    End Sub
    ''' <summary>
    ''' Browse layout. Only the current mode's pass box is enabled and posts back on change, which
    ''' runs its CheckedChanged handler.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True : BtnEdit.Enabled = True : BtnDelete.Enabled = True
        BtnSave.Enabled = False : BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True : BtnPrint1.Disabled = False
        CBAccPassFlag.AutoPostBack = False : CBSecrearyFlag.AutoPostBack = False : CBAcmUnitPassFlag.AutoPostBack = False

        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
            CBAccPassFlag.AutoPostBack = True
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = True : CBAcmUnitPassFlag.Enabled = False
            CBSecrearyFlag.AutoPostBack = True
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = True
            CBAcmUnitPassFlag.AutoPostBack = True
        Else
            CBAccPassFlag.Enabled = False : CBSecrearyFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
        End If

        Dim CB As CheckBox = FindControl("CBAllowanceFlag") : If CB IsNot Nothing Then CB.Enabled = False
        CB = FindControl("CBSeparateFlag") : If CB IsNot Nothing Then CB.Enabled = False
        CB = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Enabled = False
        CB = FindControl("CBDocFlag") : If CB IsNot Nothing Then CB.Enabled = False
        CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then CB.Enabled = False
        CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then CB.Enabled = False

        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        If DDL IsNot Nothing Then DDL.Enabled = False

        BtnSend.Enabled = True

        DDLSortMonth.Enabled = True : DDLSortDep.Enabled = True : DDLSortPassFlag.Enabled = True
    End Sub
    ''' <summary>
    ''' Tooltips are cleared as well because the pass processes and SetCBStatus treat an empty
    ''' tooltip as "not yet set by a reviewer".
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        CBAccPassFlag.Checked = False : CBSecrearyFlag.Checked = False : CBAcmUnitPassFlag.Checked = False
        CBAccPassFlag.ToolTip = "" : CBSecrearyFlag.ToolTip = "" : CBAcmUnitPassFlag.ToolTip = ""
        Dim CB As CheckBox = FindControl("CBAllowanceFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBSeparateFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBDocFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then CB.Checked = False

        Dim TB As TextBox = FindControl("TBAcmPassDate") : If TB IsNot Nothing Then TB.Text = ""
        TB = FindControl("TBAcmPassMoney") : If TB IsNot Nothing Then TB.Text = ""
        TB = FindControl("TBAcmPassMemo") : If TB IsNot Nothing Then TB.Text = ""
    End Sub
    Private Sub ClearMasterData(Optional ByVal parReSetFlag As Boolean = False)
        TBAcmWordNum.Text = "" : TBAcmWordNum.ToolTip = "" : TBWordSubNum.Text = "" : TBAcmMarkDate.Text = "" : TBAcmMoney.Text = ""
        CBAccPassFlag.Checked = False : CBSecrearyFlag.Checked = False : CBAcmUnitPassFlag.Checked = False

        Dim CB As CheckBox = FindControl("CBAllowanceFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBSeparateFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBDocFlag") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBAutoTempPay") : If CB IsNot Nothing Then CB.Checked = False
        CB = FindControl("CBAutoBid") : If CB IsNot Nothing Then CB.Checked = False
    End Sub
    ''' <summary>
    ''' Adds a new second-level entry under the selected record. The steps run in order: selection
    ''' check, permission check, then VerifyRule01, which blocks when bid or payment visa data
    ''' already exist. After that the page clears, switches layout and calls AddData on each
    ''' control. UCActMain1 goes first because its new second-level number is handed to UCActVisa1
    ''' and the pay-item control.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Dim intAddAcmNo As Integer, intAddAcmNo1 As Integer
        If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then MyWebTools.WebMsgBox.Show("請點選一筆資料。") : Exit Sub
        '新增前檢查是否有執行權限
        If strchkPowerFlag = "1" Then
            ' A usePowerNo of 0 is sent as 1. Any count above 0 means the user lacks rights over
            ' at least one budget unit of the record.
            Dim NotPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0,
                                                                                        intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo))
            If NotPowerCnt > 0 Then
                WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                Exit Sub
            End If
        End If

        ' A non-numeric tooltip, such as an empty one, gives 0, and the rule check is skipped.
        intAddAcmNo = IIf(IsNumeric(TBAcmWordNum.ToolTip), Integer.Parse(TBAcmWordNum.ToolTip), 0)

        If intAddAcmNo > 0 Then
            If Not VerifyRule01(Sys.BusinessLayer.Info.SysSessions.default_Year, intAddAcmNo) Then
                WebMsgFun.Show("此筆動支不可進行再簽。原因為決標或報支階段已經有資料存在。")
                Exit Sub
            End If
        End If
        Me.ViewState("strWorkStatus") = "add" : Call TxtClear(True)
        Call GetCurrentIndex() : Call DisableGrid1LinkBtn()
        BtnAddStatus()
        '依權限,設定會計室審核預設,且動支編號範圍值可讓使用者設定
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
        End If
        LoadDDLData()
        intAddAcmNo1 = 0
        With objCtrl1
            .SetDefAcmNoPrv = TBAcmWordNum.ToolTip
            ' The new entry's memo is copied from cell 8 of the selected row.
            .strSetAcmMemo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text
            .AddData()
            intAddAcmNo1 = .GetAcmNo1Val
        End With
        If objCtrl2 IsNot Nothing Then
            With objCtrl2
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If
        If objCtrl3 IsNot Nothing Then
            With objCtrl3
                .AddData()
            End With
        End If
        With objCtrl4
            .SetDefAcmNo = TBAcmWordNum.ToolTip : .SetDefAcmNo1 = intAddAcmNo1
            .AddData()
        End With

        If objCtrl7 IsNot Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = intAddAcmNo1
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                Dim intPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intAddAcmNo1)
                .intCtrlAcpPayNo = intPayNo
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If
    End Sub
    ''' <summary>
    ''' In flow mode a record already sent for signing (BPMFlag "1") cannot be edited. Stage data
    ''' found by ChkStageData blocks only users above level 2. The status is set to "edit" before
    ''' BtnAddStatus so that the form name list is locked.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        If strFlowModFlag = "1" Then
            Dim strCount As String, strResult As String
            Dim parAcmNo1 = objCtrl1.GetAcmNo1Val
            ' A missing BPMFlag reads as "0"; the acmNo is concatenated from the tooltip text.
            strCount = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain1 where acmyear=" & intDefYear & " and acmno=" & Trim(TBAcmWordNum.ToolTip) & " and acmno1=" & parAcmNo1 & ""
            strResult = MsDbFun.GetDbVal(strCount)
            If strResult = "1" Then
                WebMsgFun.Show("此筆資料已寫入簽核系統,禁止修改。")
                Exit Sub
            End If
        End If
        Dim strDataExistFlag As String
        Call DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then WebMsgFun.Show("請點選一筆資料。") : Exit Sub
            '20180313以下判斷是否有權限
            If strchkPowerFlag = "1" Then
                Dim NotPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0,
                                                                                            intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo))
                If NotPowerCnt > 0 Then
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            '檢查階段資料是否存在
            strDataExistFlag = BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
            If strDataExistFlag <> "OK" Then
                If CDbl(strDefUserLevel) > 2 Then WebMsgFun.Show(strDataExistFlag) : Exit Sub
            End If
            Me.ViewState("strWorkStatus") = "edit"
            BtnAddStatus()
            LoadDDLData()
            If objCtrl1 IsNot Nothing Then objCtrl1.EditData()
            If objCtrl2 IsNot Nothing Then objCtrl2.EditData()
            If objCtrl3 IsNot Nothing Then objCtrl3.EditData()
            If objCtrl4 IsNot Nothing Then objCtrl4.EditData()
            If objCtrl7 IsNot Nothing Then objCtrl7.EditData()
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub


    ''' <summary>
    ''' "cancel" is neither add nor edit, so the grid links are re-enabled and PreRender reloads the
    ''' selected row.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel" : Call DisableGrid1LinkBtn() : BindGrid1Data() : BtnSaveStatus()
        If objCtrl1 IsNot Nothing Then objCtrl1.CancelData()
        If objCtrl2 IsNot Nothing Then objCtrl2.CancelData()
        If objCtrl3 IsNot Nothing Then objCtrl3.CancelData()
        If objCtrl4 IsNot Nothing Then objCtrl4.CancelData()
        If objCtrl7 IsNot Nothing Then objCtrl7.CancelData()
    End Sub
    ''' <summary>
    ''' CheckAllInputData returns "OK" or a numbered list of problems. If the update returns "N",
    ''' the controls are put back into add layout and the status is kept, so the user stays in the
    ''' form. On success the saved record is remembered for PreRender and the page returns to browse
    ''' layout.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strCheckMsg As String
        Call DisableGrid1LinkBtn()
        strCheckMsg = CheckAllInputData()
        If strCheckMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then
                    If objCtrl1 IsNot Nothing Then objCtrl1.BtnAddStatus()
                    If objCtrl2 IsNot Nothing Then objCtrl2.BtnAddStatus()
                    If objCtrl3 IsNot Nothing Then objCtrl3.BtnAddStatus()
                    If objCtrl4 IsNot Nothing Then objCtrl4.BtnAddStatus()
                    If objCtrl7 IsNot Nothing Then objCtrl7.BtnAddStatus()
                    Exit Sub
                End If
                ' strLoadAddMe lasts only for this request and makes LoadGrid1Data include the
                ' saved record even when the filters would hide it. The visa control's cached
                ' outlay table is cleared after an edit.
                strAddAcmYear = intDefYear : strAddAcmNo = TBAcmWordNum.ToolTip : strAddAcmNo1 = objCtrl1.GetAcmNo1Val
                strLoadAddMe = TBAcmWordNum.Text : objCtrl4.ClearVSOutlayDT()
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    If objCtrl1 IsNot Nothing Then objCtrl1.BtnAddStatus()
                    If objCtrl2 IsNot Nothing Then objCtrl2.BtnAddStatus()
                    If objCtrl3 IsNot Nothing Then objCtrl3.BtnAddStatus()
                    If objCtrl4 IsNot Nothing Then objCtrl4.BtnAddStatus()
                    If objCtrl7 IsNot Nothing Then objCtrl7.BtnAddStatus()
                    Exit Sub
                End If
                strAddAcmYear = intDefYear : strAddAcmNo = TBAcmWordNum.ToolTip
                strLoadAddMe = TBAcmWordNum.Text
                ' After an add the grid goes back to its first page. No second-level number is
                ' queued, because strAddAcmNo1 stays 0.
                ClearGrid1Index()
            End If
            Me.ViewState("strWorkStatus") = "save" : BindGrid1Data()
            BtnSaveStatus()
        Else
            WebMsgFun.Show(strCheckMsg)
        End If
    End Sub
    ''' <summary>
    ''' Runs the same guards as editing: BPMFlag, stage data for users above level 2, and
    ''' permission. It then deletes within one transaction and rebinds.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If strFlowModFlag = "1" Then
            Dim strCount As String, strResult As String
            Dim parAcmNo1 = objCtrl1.GetAcmNo1Val
            strCount = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain1 where acmyear=" & intDefYear & " and acmno=" & Trim(TBAcmWordNum.ToolTip) & " and acmno1=" & parAcmNo1 & ""
            strResult = MsDbFun.GetDbVal(strCount)
            If strResult = "1" Then
                WebMsgFun.Show("此筆資料已寫入簽核系統,禁止刪除。")
                Exit Sub
            End If
        End If

        Dim strDataExistFlag As String
        If DataGrid1.Items.Count > 0 Then
            '檢查階段資料是否存在
            strDataExistFlag = BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
            If strDataExistFlag <> "OK" Then
                If CDbl(strDefUserLevel) > 2 Then WebMsgFun.Show(strDataExistFlag) : Exit Sub
            End If
            '20180313以下判斷是否有權限
            If strchkPowerFlag = "1" Then
                Dim NotPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0,
                                                                                            intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo))
                If NotPowerCnt > 0 Then
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If
            Me.ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()
            ' Items.Count still holds the rows of the page before deletion. Deleting the only row
            ' on page 3 moves the grid to page 2.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then DataGrid1.CurrentPageIndex -= 1
            BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub
    ''' <summary>
    ''' Resets the filters: first department, first month and the last pass-status item. The client
    ''' onclick also opens the search dialog. The "search" status makes PreRender reload and select
    ''' the first row.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        DDLSortDep.SelectedIndex = 0 : DDLSortMonth.SelectedIndex = 0 : DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        Me.ViewState("strWorkStatus") = "search" : Call ClearGrid1Index()
    End Sub
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click

    End Sub

    ''' <summary>
    ''' Row selection links are enabled only while browsing. Cell 0 of every row must hold a
    ''' LinkButton as its first control, or CType throws.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" And Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing _
                              , Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing _
                              , Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                              , Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                              , Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As DataTable
        '==========================================================================
        'BindFlag=True則綁定資料(含篩選)，否則會以ViewState存放(不含後續再進行的篩選)
        '!!!注意，資料綁定後，將BindFlag設為False這樣才不會可能再綁定第2次!!!
        BindFlag = True
        '==========================================================================
        If strLoadSortDepFlag = 0 Then
            ' An end month of 0 equals Nothing, so the month list's value is used instead. The
            ' department list goes to the work unit or the budget unit depending on
            ' strLoadSortDepFlag.
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue), DDLSortDep.SelectedValue, Nothing, parField, parWhereTxt, parOrderTxt)
        Else
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue), Nothing, DDLSortDep.SelectedValue, parField, parWhereTxt, parOrderTxt)
        End If
        DataGrid1.DataSource = dt

    End Sub
    ''' <summary>
    ''' Builds extra WHERE text starting with " And" and passes it to GetAllActMainDT. The text
    ''' refers to aliases M, M1, MA and M1D, which must exist in the query that method builds. The
    ''' row count is written to LBRecordCnt.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing _
                                   , Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing _
                                   , Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                   , Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                   , Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strTmpWhere = ""

        ' With a word number from the query string, the month and pass filters are cleared. Modes
        ' 2 and 3 also drop the department filter.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1 : DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = 0 : parEMonth = 0
            If strModFlag = "2" Or strModFlag = "3" Then
                parWorkUnitNo = Nothing : parBgtUnitNo = Nothing : DDLSortDep.SelectedIndex = -1
            End If
        End If
        Dim dt As DataTable
        ' Flag 9 shows only the user's own records: by employee number when one exists, otherwise
        ' by worker name.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                strTmpWhere &= " And M.acmEmpNo='" & strDefUserNo & "'"
            Else
                strTmpWhere &= " And M.acmWorkUserNo='" & strDefUserName & "'"
            End If
        End If
        strTmpWhere &= " And IsNull(M.acmKidNum, '') ='" & strDefKidNum & "'" & vbCrLf
        If intHisListFlag = 2 Then strTmpWhere &= " And M.acmTeaCode='" & strDefTeamNo & "'"
        ' The pass filter follows the mode. Mod 2 filters on the accounting flag, mod 3 on product
        ' assessment, mod 5 on the unit flag, and other modes on the stage named by SortPassStage.
        ' Mod 5 does not apply the ShowNotUnitPass rule. The Min subqueries count a record as "1"
        ' only when every matching row is "1"; flags "1" and "0" give "0".
        Select Case strModFlag
            Case "2"
                If strShowNotUnitPass = "0" Then
                    strTmpWhere &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strTmpWhere &= " And IsNull(M1.acmPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
                End If
            Case "3"
                If strShowNotUnitPass = "0" Then
                    strTmpWhere &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strTmpWhere &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)=M.acmWorkUnitNo ),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                End If
            Case "5"
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strTmpWhere &= " And IsNull(M1.acmUnitPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
                End If
            Case Else
                If strShowNotUnitPass = "0" Then
                    strTmpWhere &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    If strSortPassStage = "2" Then
                        strTmpWhere &= " And IsNull(M1.acmPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    ElseIf strSortPassStage = "3" Then
                        strTmpWhere &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And IsNull(MA.assWorkUnitNo, M1D.acmWorkUnitNo)=M1D.acmWorkUnitNo ),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    Else
                        strTmpWhere &= " And IsNull((Select Min(IsNull(M1D.acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear = M.acmYear And M1D.acmNo=M.acmNo And IsNull(M1D.acmKidNum, '" & strDefKidNum & "')='" & strDefKidNum & "' And IsNull(MA.assWorkUnitNo, M1D.acmWorkUnitNo)=M1D.acmWorkUnitNo),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    End If
                End If
        End Select
        ' The caller's filter text and the hidden find filter are appended as they are.
        strTmpWhere &= parWhereTxt & TBFindSql.Value
        '過濾決算單，依步驟 2
        If strFormNameFlag = "1" Then strTmpWhere &= " And ISNULL(M.acmFormName,'') = '' " & vbCrLf
        '新增後，搜尋動支編號後將該筆資料過濾顯示
        If strLoadAddMe <> "" Then
            If strLoadSortDepFlag = 0 Then
                strTmpWhere = " And (1=1" & strTmpWhere & " Or ( M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "' And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)='" & DDLSortDep.SelectedValue & "' ) )" & vbCrLf
            Else
                strTmpWhere = " And (1=1" & strTmpWhere & " Or ( M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "' And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)='" & DDLSortDep.SelectedValue & "' ) )" & vbCrLf
            End If
        End If
        If strDefBgtKind <> "" Then strTmpWhere &= " And IsNull(M.acmBgtKind,'0')='" & strDefBgtKind & "'" & vbCrLf
        If strAcmWordNum <> "" Then strTmpWhere &= " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        dt = BaseAct.GetAllActMainDT(intDefYear, Nothing, 0, parAcmNo, parAcmWordNum, "1", parSMonth, DDLSortMonth.SelectedValue _
                        , , parWorkUnitNo, parBgtUnitNo, , , , , parField, strTmpWhere, parOrderTxt, "1", strDefBaseKidNum)
        LBRecordCnt.Text = Format(dt.Rows.Count, "#,0")
        LoadGrid1Data = dt
    End Function
    ''' <summary>
    ''' The pager row spans 10 columns.
    ''' </summary>
    Private Sub DataGrid1_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 10)
        End If
    End Sub

    ''' <summary>
    ''' Only data rows have cell 3 converted from a western date to the display format; header and
    ''' pager rows are left alone.
    ''' </summary>
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    ''' <summary>
    ''' During add, edit or search a click on another row is undone by restoring the index that
    ''' GetCurrentIndex saved.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Paging is ignored during add, edit and search.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex : BindGrid1Data()
        End If
    End Sub

    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex() : Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub
    ''' <summary>
    ''' Selection -1 is moved to the first row by CheckGrid1IndexValide in PreRender.
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0 : DataGrid1.SelectedIndex = -1
    End Sub
    Private Function VerifyRule01(acmYear As Short, acmNo As Integer)
        Dim scriptObj As New TM.Controller.SQLScript("檢查是否有決標或報支階段且再簽次號不為 0 的資料，若有即不可進行再簽")
        scriptObj.SQL = "SELECT ISNULL(SUM(CNT),0) FROM ("
        scriptObj.SQL = vbTab & "(" '簽證資料未建檔資料
        scriptObj.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        scriptObj.SQL = vbTab & "FROM actVisa2"
        scriptObj.SQL = vbTab & "WHERE acmNo1=0" '再簽次號須為'0'才算
        scriptObj.SQL = vbTab & "AND acmYear=@acmYear"
        scriptObj.SQL = vbTab & "AND acmNo=@acmNo"
        scriptObj.SQL = vbTab & ")"
        scriptObj.SQL = "UNION ALL"
        scriptObj.SQL = vbTab & "(" '簽證資料已建檔資料
        scriptObj.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        scriptObj.SQL = vbTab & "FROM actPayVisa"
        scriptObj.SQL = vbTab & "WHERE acmNo1=0" '再簽次號須為'0'才算
        scriptObj.SQL = vbTab & "AND acmYear=@acmYear"
        scriptObj.SQL = vbTab & "AND acmNo=@acmNo"
        scriptObj.SQL = vbTab & ")"
        scriptObj.SQL = ")tb"

        Dim param As New TM.Controller.DBParam()
        param.Add("@acmYear", acmYear)
        param.Add("@acmNo", acmNo)

        Dim dt As DataTable = TM.Controller.CtrlDB.ExecQuery(scriptObj, param)

        If Integer.Parse(dt.Rows(0)(0).ToString) > 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' The amount in UCActMain1 is first set to the visa total, so those two always agree
    ''' afterwards. Then the checks run. Example outside CheckMod 9: product 1000, visa 1000, second
    ''' amount 900. The amount becomes 1000, and 1000 ≠ 900 yields "1." plus the mismatch message.
    ''' The repair form skips the product checks.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim strMsg As String, bolCheck As Boolean = False
        Dim dblProdMoney As Double = 0, dblVisaMoney As Double = 0, dblAcmMoney As Double = 0, dblAcmMoney2 As Double = 0
        If objCtrl3 IsNot Nothing Then dblProdMoney = Val(objCtrl3.GetProdTotalMoney & "")
        If objCtrl4 IsNot Nothing Then dblVisaMoney = Val(objCtrl4.GetAllActVisaMoney & "")
        If objCtrl1 IsNot Nothing Then dblAcmMoney = Val(objCtrl1.GetAcmMoney & "")
        If objCtrl1 IsNot Nothing Then dblAcmMoney2 = Val(objCtrl1.GetAcmMoney2 & "")
        If objCtrl1.GetAcmMoney <> objCtrl4.GetAllActVisaMoney Then
            objCtrl1.setAcmMoney = objCtrl4.GetAllActVisaMoney
        End If
        dblAcmMoney = Val(objCtrl1.GetAcmMoney & "")
        dblAcmMoney2 = Val(objCtrl1.GetAcmMoney2 & "")

        '檢查第一行資料與第二行資料所有欄位是否都有資料
        Dim strCheckMsg = "", intCount As Integer = 0
        Dim DDLAcmFormName As DropDownList = FindControl("DDLAcmFormName")
        Dim strAcmFormName = ""
        If DDLAcmFormName IsNot Nothing Then
            ' The selected form name decides whether a zero product amount is allowed.
            strAcmFormName = DDLAcmFormName.SelectedItem.Value '請購單或請修單
        End If
        If dblProdMoney = 0 Then
            If strAcmFormName <> "請修單" Then
                If strCheckMsg <> "" Then strCheckMsg &= vbCrLf
                intCount += 1 : strCheckMsg &= intCount & ".請購金額不得為零。"
            End If
        End If

        ' CheckMod "9" requires a non-zero second amount and compares it with the product total.
        ' The other modes compare the amount with the second amount and the product total with the
        ' visa total.
        If strCheckModFlag = "9" Then
            If dblAcmMoney2 = 0 Then
                If strCheckMsg <> "" Then strCheckMsg &= vbCrLf
                intCount += 1 : strCheckMsg &= intCount & ".再簽金額不得為零。"
            End If
        End If
        If strCheckModFlag <> "9" Then
            If dblAcmMoney <> dblAcmMoney2 Then
                If strCheckMsg <> "" Then strCheckMsg &= vbCrLf
                intCount += 1 : strCheckMsg &= intCount & ".再簽金額與預算金額不相等。"
            End If
        End If
        If strCheckModFlag <> "9" Then
            If strAcmFormName <> "請修單" Then
                If dblProdMoney <> dblVisaMoney Then
                    If strCheckMsg <> "" Then strCheckMsg &= vbCrLf
                    intCount += 1 : strCheckMsg &= intCount & ".預算金額與請購金額不相等。"
                End If
            End If
        Else
            If strAcmFormName <> "請修單" Then
                If dblProdMoney <> dblAcmMoney2 Then
                    If strCheckMsg <> "" Then strCheckMsg &= vbCrLf
                    intCount += 1 : strCheckMsg &= intCount & ".再簽金額與請購金額不相等。"
                End If
            End If
        End If
        If strCheckMsg = "" Then CheckAllInputData = "OK" Else CheckAllInputData = strCheckMsg
    End Function
    ''' <summary>
    ''' Every delete shares one transaction and is committed together. The auto-bid data is deleted
    ''' whenever the auto-bid box exists, checked or not. The temporary pay number is the existing
    ''' automatic one, or a new number when none exists. The pay-item control receives that number,
    ''' or 0 when the box is absent.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        Dim intAcmNo1 As Integer
        Dim intPayNo As Integer
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Try
            If objCtrl1 IsNot Nothing Then objCtrl1.DeleteData(, objTrans)
            If objCtrl2 IsNot Nothing Then objCtrl2.DeleteData(, objTrans)
            If objCtrl3 IsNot Nothing Then objCtrl3.DeleteData(, objTrans)
            If objCtrl4 IsNot Nothing Then objCtrl4.DeleteData(, objTrans)

            Dim CB As CheckBox : Dim intAutoBidExistFlag As Integer = 0
            CB = FindControl("CBAutoBid")
            If CB IsNot Nothing Then
                Call DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, objCmd, objTrans, objConn)
                intAutoBidExistFlag = 1
            End If

            intAcmNo1 = objCtrl1.GetAcmNo1Val
            CB = FindControl("CBAutoTempPay")
            If CB IsNot Nothing Then
                intPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, objCmd, objTrans, objConn)
                If intPayNo = 0 Then
                    intPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, objCmd, objTrans, objConn)
                End If
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1, intPayNo, objCmd, objTrans, objConn)
            End If
            If objCtrl7 IsNot Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intPayNo : .intCtrlAcmNo1 = intAcmNo1 : .DeleteData(, objTrans)
                End With
            End If
            objTrans.Commit()
            UpdateDeleteData = "Y"
        Catch ex As Exception
            WebMsgFun.Show("" & ex.Message)
            UpdateDeleteData = "N"
        Finally
            objCmd.Dispose() : objConn.Close() : objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves in a fixed order inside one transaction: UCActMain1, the product controls (skipped
    ''' when the document box is checked), UCActVisa1, the work-unit money check, auto-bid,
    ''' temporary pay and the pay-item control. Each nested catch calls SaveGrid2Data on the
    ''' controls not yet saved, then rethrows. The pass process runs after the commit with its own
    ''' connection, followed by the ready flag update.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        Dim intAcmNo1 As Integer
        Dim intPayNo As Integer

        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Try
            Try
                If objCtrl1 IsNot Nothing Then objCtrl1.SaveData(, objTrans)
            Catch ex As Exception
                objCtrl3.SaveGrid2Data()
                objCtrl4.SaveGrid2Data()
                Throw ex
            End Try
            If CBDocFlag.Checked = False Then
                Try
                    If objCtrl2 IsNot Nothing Then objCtrl2.SaveData(, objTrans)
                Catch ex As Exception
                    objCtrl3.SaveGrid2Data() : objCtrl4.SaveGrid2Data() : Throw ex
                End Try
                Try
                    If objCtrl3 IsNot Nothing Then objCtrl3.SaveData(, objTrans)
                Catch ex As Exception
                    objCtrl4.SaveGrid2Data() : Throw ex
                End Try
            End If
            If objCtrl4 IsNot Nothing Then objCtrl4.SaveData(, objTrans)

            BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, objConn, objCmd, objTrans)

            Dim CB As CheckBox : Dim intAutoBidExistFlag As Integer = 0
            CB = FindControl("CBAutoBid")
            If CB IsNot Nothing Then
                ' Existing auto-bid data is removed first and written again only when the box is
                ' checked.
                Call DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, objCmd, objTrans, objConn)
                If CB.Checked = True Then
                    Call DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, objCmd, objTrans, objConn)
                    intAutoBidExistFlag = 1
                End If
            End If

            '===========處理預付單 ========================
            intPayNo = 0
            intAcmNo1 = objCtrl1.GetAcmNo1Val
            CB = FindControl("CBAutoTempPay")
            If CB IsNot Nothing Then
                ' The existing automatic pay number is kept for reuse. After deletion it is saved
                ' again, or replaced by a new number if none existed, when the box is checked.
                ' When the box is unchecked the number becomes 0.
                intPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, objCmd, objTrans, objConn)
                '勾選處理
                '刪除原有的自動預付
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1, intPayNo, objCmd, objTrans, objConn)
                If CB.Checked = True Then
                    If intPayNo = 0 Then intPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, objCmd, objTrans, objConn)
                    ' The auto-bid flag is passed twice, the second time as 1 or 0; both carry the
                    ' same value here.
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val,
                                                              intAutoBidExistFlag, IIf(intAutoBidExistFlag > 0, 1, 0), intPayNo, objCmd, objTrans, objConn)
                Else
                    intPayNo = 0
                End If
            End If
            If objCtrl7 IsNot Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intPayNo : .intCtrlAcmNo1 = intAcmNo1 : .SaveData(, objTrans)
                End With
            End If
            objTrans.Commit()
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then
                Call SecPassProcess()
            ElseIf strModFlag = "5" Then
                Call DepPassProcess()
            End If
            Call UpdateAcmReadyFlag()
            UpdateEditData = "Y"
        Catch ex As Exception
            objCtrl4.SaveList1Data()
            WebMsgFun.Show("" & ex.Message)
            UpdateEditData = "N"
        Finally
            objCmd.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like UpdateEditData, but the product controls' data is deleted before saving, even when the
    ''' document box skips the save. Auto-bid is written only when checked and is not deleted first.
    ''' Temporary pay always gets a new number. Add_Visa1_Data inserts an actVisa1 row inside the
    ''' same transaction.
    ''' </summary>
    Private Function UpdateAddData()
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        Dim intAcmNo1 As Integer, intPayNo As Integer
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Try
            Try
                If objCtrl1 IsNot Nothing Then objCtrl1.SaveData(, objTrans)
            Catch ex As Exception
                If objCtrl3 IsNot Nothing Then objCtrl3.SaveGrid2Data()
                If objCtrl4 IsNot Nothing Then objCtrl4.SaveGrid2Data()
                Throw ex
            End Try
            If objCtrl2 IsNot Nothing Then objCtrl2.DeleteData(, objTrans)
            If objCtrl3 IsNot Nothing Then objCtrl3.DeleteData(, objTrans)
            If CBDocFlag.Checked = False Then
                Try
                    If objCtrl2 IsNot Nothing Then objCtrl2.SaveData(, objTrans)
                Catch ex As Exception
                    If objCtrl3 IsNot Nothing Then objCtrl3.SaveGrid2Data()
                    If objCtrl4 IsNot Nothing Then objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try
                Try
                    If objCtrl3 IsNot Nothing Then objCtrl3.SaveData(, objTrans)
                Catch ex As Exception
                    If objCtrl4 IsNot Nothing Then objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try
            End If
            If objCtrl4 IsNot Nothing Then objCtrl4.SaveData(, objTrans)

            BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, objConn, objCmd, objTrans)

            '================檢查是否有自動投標 更新自動投標資料=======================================
            Dim CB As CheckBox : Dim intAutoBidExistFlag As Integer = 0
            CB = FindControl("CBAutoBid")
            If CB IsNot Nothing Then
                If CB.Checked = True Then
                    Call DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, objCmd, objTrans, objConn)
                    intAutoBidExistFlag = 1
                End If
            End If
            '================檢查是否有自動預付款單 即時更新預付單資料=======================================
            intAcmNo1 = objCtrl1.GetAcmNo1Val
            CB = FindControl("CBAutoTempPay") : intPayNo = 0
            If CB IsNot Nothing Then
                If CB.Checked = True Then
                    intPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, objCmd, objTrans, objConn)
                    Call DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val,
                            intAutoBidExistFlag, IIf(intAutoBidExistFlag > 0, 1, 0), intPayNo, objCmd, objTrans, objConn)
                End If
            End If
            If objCtrl7 IsNot Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intPayNo : .intCtrlAcmNo1 = intAcmNo1 : .SaveData(, objTrans)
                End With
            End If
            ' The trimmed tooltip text is converted to the Integer acmNo parameter.
            Call Add_Visa1_Data(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1, objTrans)

            objTrans.Commit()
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "3" Then
                Call SecPassProcess()
            ElseIf strModFlag = "5" Then
                Call DepPassProcess()
            End If
            Call UpdateAcmReadyFlag()
            UpdateAddData = "Y"
        Catch ex As Exception
            objCtrl4.SaveList1Data()
            WebMsgFun.Show("" & ex.Message)
            UpdateAddData = "N"
        Finally
            objCmd.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Accepts "wordnum" or "wordnum-acmNo1". ChkSearchAcmWordNumM1 returns "OK" or a message and
    ''' fills the unit, month and pass status through ByRef arguments. The filters are set to those
    ''' values so the record is in the list, and then the grid moves to it. The box is reset to its
    ''' prompt text afterwards, so the same number entered again still raises TextChanged.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Dim strSearchWorkUnit As String = "", intSeachMonth As Integer = 0
            Dim strSearchPassStatus As String = "", strErr As String
            strErr = DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM1(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, strDefBaseKidNum,
                                           strLoadSortDepFlag, strShowNotUnitPass, strSearchWorkUnit, intSeachMonth, strSearchPassStatus)
            If strErr = "OK" Then
                Dim strTmpWorkUnitNo As String
                ' A "-" after the first character marks a second-level entry. Its own work unit
                ' replaces the one found, and "K1-2" queues 2 for UCActMain1.
                If TBSearchSql.Text.IndexOf("-") > 0 Then
                    strTmpWorkUnitNo = DB.ActComFun.DAT.CoreFun.GetM1AcmWorkUnitNoData(intDefYear, Trim(TBSearchSql.Text))
                    If strTmpWorkUnitNo <> "" Then strSearchWorkUnit = strTmpWorkUnitNo
                    intFindAcmNo1 = Val(Trim(TBSearchSql.Text).Split("-")(1))
                End If
                TBFindSql.Value = ""
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, If(strSearchWorkUnit, ""))
                DDLSortMonth.SelectedIndex = WebDDListFun.FindIdx(DDLSortMonth.Items, intSeachMonth)
                DDLSortPassFlag.SelectedIndex = WebDDListFun.FindIdx(DDLSortPassFlag.Items, strSearchPassStatus)
                BtnSaveStatus()
                MoveToCurrentData(, Trim(TBSearchSql.Text), TBFindSql.Value)
            Else
                WebMsgFun.Show(strErr)
            End If
        End If
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' All three filter lists reset to the first page with no selection and rebind using the
    ''' current month and department.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        ClearGrid1Index() : BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        ClearGrid1Index() : BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub
    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        ClearGrid1Index() : BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when the posted state differs for other reasons. The __EVENTTARGET
    ''' test runs the pass process only when this box itself caused the postback. The paid-data
    ''' count must be 0 both for checking and for unchecking.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then
                Dim duringCount As String = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text, objCtrl1.GetAcmNo1Val)
                If (Val(If(duringCount, "")) = 0) Then
                    '取消審核
                    Call AccPassProcess() : Call UpdateAcmReadyFlag()
                Else
                    WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The stage message is only shown; processing continues. Checking uses the typed pass date or
    ''' today, and also checks the unit and secretary boxes. Unchecking clears those two only when
    ''' their tooltip contains "-(代)", which this code appends when it sets them for someone else.
    ''' All updates share one transaction and roll back together.
    ''' </summary>
    Private Sub AccPassProcess()
        Dim strPassStatus As String
        strPassStatus = BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
        If strPassStatus <> "OK" Then WebMsgFun.Show(strPassStatus)
        Dim TBAcmPassDate As TextBox
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Dim strAcmPassDate As String
        Dim UserName As String
        UserName = strLoginUserName
        Try
            Dim strAcmPassFlag As String = "", strAcmPassMemo As String = ""
            If CBAccPassFlag.Checked = True Then
                TBAcmPassDate = FindControl("TBAcmPassDate")
                If Trim(TBAcmPassDate.Text) <> "" Then strAcmPassDate = If(ToolsFun.WebDateFun.StrToDate(TBAcmPassDate.Text), "")
                ' Today's date is converted implicitly to the string form the update receives.
                If strAcmPassDate = "" Then strAcmPassDate = Date.Today.Date
                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True
            Else
                strAcmPassDate = "" : strAcmPassFlag = "" : strAcmPassMemo = ""
                Dim objTmp As CheckBox = FindControl("CBSecrearyFlag")
                If objTmp IsNot Nothing AndAlso objTmp.Visible = True Then
                    If CBSecrearyFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBSecrearyFlag.ToolTip = "" : CBSecrearyFlag.Checked = False
                        If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                            CBAcmUnitPassFlag.ToolTip = "" : CBAcmUnitPassFlag.Checked = False
                        End If
                    End If
                Else
                    If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                        CBAcmUnitPassFlag.ToolTip = "" : CBAcmUnitPassFlag.Checked = False
                    End If
                End If
            End If
            Dim intAcmNo1 = 0, intAutoBidExistFlag As Integer = 0

            intAcmNo1 = objCtrl1.GetAcmNo1Val

            ' The secretary and unit flags are written only when their tooltip, with "｜" removed,
            ' is empty. A tooltip of "｜" therefore counts as unset, while "U01｜2/3" keeps the
            ' reviewer's own entry untouched.
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then
                Call DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), intAcmNo1, _
                    IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName & "-(代)", Nothing, -1, Nothing, objConn, objCmd, objTrans, Nothing)
            End If

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                Call DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", _
                    intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmPassDate, strLoginUserName & "-(代)", _
                                                                Nothing, intAcmNo1, -1, Nothing, objConn, objCmd, objTrans, Nothing)
            End If

            Call DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmPassDate, UserName, -1, intAcmNo1, -1, Nothing, _
                objConn, objCmd, objTrans, Nothing)
            Dim CB As CheckBox = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Enabled = False

            ' Linked auto-bid rows in actMain2 follow the accounting flag only when auto-bid is
            ' checked. Temporary pay in actPay follows it only when auto temporary pay is checked.
            CB = FindControl("CBAutoBid")
            If CB IsNot Nothing Then
                If CB.Checked = True Then
                    Call DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                                   IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmPassDate, UserName, -1, intAcmNo1, -1, Nothing, _
                                   objConn, objCmd, objTrans, Nothing)
                    intAutoBidExistFlag = 1
                End If
            End If

            CB = FindControl("CBAutoTempPay")
            If CB IsNot Nothing Then
                If CB.Checked = True Then
                    Dim intPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, objCmd, objTrans, objConn)
                    Call DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip),
                                intDefYear, intPayNo, IIf(CBAccPassFlag.Checked = True, "1", "0"), strAcmPassDate, -1, 0, Nothing,
                                UserName, intAcmNo1, 0, objConn, objCmd, objTrans, Nothing)
                End If
            End If

            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback()
            WebMsgFun.Show("" & ex.Message)
        Finally
            objTrans.Dispose() : objCmd.Dispose() : objConn.Close() : objConn.Dispose()
        End Try
    End Sub
    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBSecrearyFlag.UniqueID Then
                Call SecPassProcess() : Call UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the quote date from UCActMainProd, or today when the quote date is empty or cannot be
    ''' parsed. Checking also checks the unit box. Unchecking clears the unit box only when it
    ''' carries "-(代)". The unit, auto-bid and pay updates run only when the unit tooltip is unset.
    ''' The secretary flag is always written, under the login name without "-(代)".
    ''' </summary>
    Private Sub SetSecPass()
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Try
            Dim strAcmQuotDate As String = objCtrl2.GetAcmQuotDate()

            If strAcmQuotDate = "" Then
                strAcmQuotDate = DateTime.Today.Date
            Else
                strAcmQuotDate = If(ToolsFun.WebDateFun.StrToDate(strAcmQuotDate), "")
                If strAcmQuotDate = "" Then strAcmQuotDate = DateTime.Today.Date
            End If

            If CBSecrearyFlag.Checked = True Then
                CBAcmUnitPassFlag.Checked = True
            Else
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = "" : CBAcmUnitPassFlag.Checked = False
                End If
            End If

            Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
            Dim intAutoBidExistFlag As Integer = 0, CB As CheckBox
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                Call DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), _
                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmQuotDate, strLoginUserName & "-(代)", _
                                                            Nothing, objCtrl1.GetAcmNo1Val, -1, Nothing, objConn, objCmd, objTrans, Nothing)

                CB = FindControl("CBEPayment") : If CB IsNot Nothing Then CB.Enabled = False

                CB = FindControl("CBAutoBid")
                If CB IsNot Nothing AndAlso CB.Checked = True Then
                    Call DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"),
                                                                strAcmQuotDate, strLoginUserName & "-(代)", Nothing, objCtrl1.GetAcmNo1Val, -1, Nothing, objConn, objCmd, objTrans, Nothing)
                    intAutoBidExistFlag = 1
                End If

                CB = FindControl("CBAutoTempPay")
                If CB IsNot Nothing AndAlso CB.Checked = True Then
                    Dim intPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, objCmd, objTrans, objConn)
                    Call DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip),
                                                                IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmQuotDate, strLoginUserName & "-(代)",
                                                                    -1, intAcmNo1, intAutoBidExistFlag, intDefYear, intPayNo, -1, Nothing, objConn, objCmd, objTrans)
                End If

            End If
            Call DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), intAcmNo1, _
                        IIf(CBSecrearyFlag.Checked = True, "1", "0"), strLoginUserName, Nothing, -1, Nothing, objConn, objCmd, objTrans, Nothing)
            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback()
            WebMsgFun.Show("" & ex.Message)
        Finally
            objTrans.Dispose() : objCmd.Dispose() : objConn.Close() : objConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper used by the save paths and the secretary checkbox handler.
    ''' </summary>
    Private Sub SecPassProcess()
        Call SetSecPass()
    End Sub

    ''' <summary>
    ''' Despite its name, this handles CBAcmUnitPassFlag. It uses the same event-target and status
    ''' checks as the other pass boxes.
    ''' </summary>
    Protected Sub CBDepPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAcmUnitPassFlag.UniqueID Then
                Call DepPassProcess() : Call UpdateAcmReadyFlag()
            End If
        End If
    End Sub
    ''' <summary>
    ''' CheckConnection fills the connection, command and transaction through ByRef arguments. The
    ''' unit pass date is always today when checked and empty when unchecked. The unit flag is
    ''' written under the login name without "-(代)", and the linked auto-bid and temporary pay rows
    ''' follow when those boxes are checked. The tooltips are not changed.
    ''' </summary>
    Private Sub DepPassProcess()
        Dim bolOpenSelfConn As Boolean, objConn As SqlClient.SqlConnection, objCmd As SqlClient.SqlCommand, objTrans As SqlClient.SqlTransaction
        bolOpenSelfConn = MyDBTools.DBSQLTool.CheckConnection(objCmd, objTrans, objConn)
        Try
            Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
            Dim intAutoBidExistFlag As Integer = 0
            Dim strAcmUnitPassDate As String = ""
            If CBAcmUnitPassFlag.Checked = True Then
                If strAcmUnitPassDate = "" Then strAcmUnitPassDate = Date.Today.Date
            Else
                strAcmUnitPassDate = ""
            End If
            Call DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), _
                        IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmUnitPassDate, strLoginUserName, _
                                                                    Nothing, intAcmNo1, -1, Nothing, objConn, objCmd, objTrans, Nothing)
            Dim CBEPayment As CheckBox = FindControl("CBEPayment")
            If CBEPayment IsNot Nothing Then CBEPayment.Enabled = False
            Dim CB As CheckBox = FindControl("CBAutoBid")
            If CB IsNot Nothing AndAlso CB.Checked = True Then
                Call DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), _
                                    IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmUnitPassDate, strLoginUserName, _
                                                                        Nothing, intAcmNo1, -1, Nothing, objConn, objCmd, objTrans, Nothing)
                intAutoBidExistFlag = 1
            End If
            CB = FindControl("CBAutoTempPay")
            If CB IsNot Nothing AndAlso CB.Checked = True Then
                Dim intPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, objCmd, objTrans, objConn)
                Call DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip),
                                            IIf(CBAcmUnitPassFlag.Checked = True, "1", "0"), strAcmUnitPassDate, strLoginUserName,
                                                                -1, intAcmNo1, intAutoBidExistFlag, intDefYear, intPayNo, -1, Nothing, objConn, objCmd, objTrans)
            End If
            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback() : WebMsgFun.Show("" & ex.Message)
        Finally
            objTrans.Dispose() : objCmd.Dispose() : objConn.Close() : objConn.Dispose()
        End Try
    End Sub
    '=================================更新審核次數以及其他的定位=========================================
    Private Sub UpdateAcmReadyFlag()
        ' Runs after each pass change and save, outside their transactions. It uses the acmNo in
        ' the tooltip and the current second-level number.
        Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
        Call DB.BaseSql.DAT.BaseAct.UpdateActReadyFlag("actMain1Stage", "actMain1", intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1)
        Call DB.BaseSql.DAT.BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1)
    End Sub
    ''' <summary>
    ''' Handler for UCActMainProd.GetAcmProdFac. It copies the supplier, money and quantity values
    ''' from UCProdApply into UCActMainProd. objCtrl2 is not tested because it raised the event.
    ''' Empty money strings become 0 through Val.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        If objCtrl3 IsNot Nothing AndAlso objCtrl1 IsNot Nothing Then
            objCtrl2.strAcmProdFac1 = objCtrl3.GetAcmProdFac1
            objCtrl2.strAcmProdFac2 = objCtrl3.GetAcmProdFac2
            objCtrl2.strAcmProdFac3 = objCtrl3.GetAcmProdFac3
            objCtrl2.strAcmProdFac = objCtrl3.GetAcmProdFac
            objCtrl2.dblAcmProdMoney1 = Val(objCtrl3.GetAcmProdMoney1 & "")
            objCtrl2.dblAcmProdMoney2 = Val(objCtrl3.GetAcmProdMoney2 & "")
            objCtrl2.dblAcmProdMoney3 = Val(objCtrl3.GetAcmProdMoney3 & "")
            objCtrl2.dblAcmProdQty = objCtrl3.GetMaxProdQty
        End If
    End Sub
    ''' <summary>
    ''' Refills the list with three fixed form names, each using its text as its value.
    ''' CheckAllInputData compares the selected value with "請修單".
    ''' </summary>
    Private Sub LoadDDLData()
        Dim Dep1 As Label = objCtrl1.FindControl("UCLBNowFormName")
        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        If DDL IsNot Nothing Then
            DDL.Items.Clear()
            DDL.Items.Add(New System.Web.UI.WebControls.ListItem("請購單", "請購單"))
            DDL.Items.Add(New System.Web.UI.WebControls.ListItem("請修單", "請修單"))
            DDL.Items.Add(New System.Web.UI.WebControls.ListItem("費用申請單", "費用申請單"))
        End If
    End Sub
    ''' <summary>
    ''' Passes the selected form name, or "" when the list is absent or empty. Outside add and edit
    ''' the list holds only the record's own name.
    ''' </summary>
    Private Sub ProdUC_SetFormName()
        '設定請購單或請修單資料
        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        Dim strDDLAcmFormName = ""
        If DDL IsNot Nothing Then
            If DDL.Items.Count > 0 Then
                strDDLAcmFormName = DDL.SelectedItem.Value
            End If
        End If
        If objCtrl3 IsNot Nothing Then
            objCtrl3.SetFormName = strDDLAcmFormName
        End If
    End Sub
    Private Sub ActMain1UC_SetFormName()
        '設定請購單或請修單資料
        Dim DDL As DropDownList = FindControl("DDLAcmFormName")
        Dim strDDLAcmFormName = ""
        If DDL IsNot Nothing Then
            If DDL.Items.Count > 0 Then
                strDDLAcmFormName = DDL.SelectedItem.Value
            End If
        End If
        If objCtrl1 IsNot Nothing Then
            objCtrl1.SetFormName = strDDLAcmFormName
        End If
    End Sub

    Protected Sub DDLAcmFormName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLAcmFormName.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Treats the selected staff value as a pay code and looks up that user's alias. It then posts
    ''' to the flow web service with the form name, a form ID, and "wordnum-acmNo1". The ID is
    ''' "wordnum-acmNo1" prefixed with "F" or "B", chosen by whether the connection string contains
    ''' a fixed marker. Word number K1 with acmNo1 2 gives "FK1-2" or "BK1-2" and "K1-2".
    ''' </summary>
    Private Function Call_WebService(ByVal acmno1 As Integer) As String()
        Dim Item_strings2(2) As String
        Dim flowWebService As New UI.FlowWebService.Web.FlowWebService()

        '判斷是金實或只做簽核
        Dim getconnectstring As String = System.Web.Configuration.WebConfigurationManager.ConnectionStrings("SqlDbConnStr").ToString()
        Dim IsFormalWork As Boolean = False  '正式作業
        If getconnectstring.Contains("RALRITOR") Then        '金實
            IsFormalWork = True
        End If

        '取工號
        Dim DDL2 As DropDownList = objCtrl1.FindControl("DDLStaffName")
        Dim Tnum As String '退件入minus用
        Dim strAlias As String
        Dim strsql As String
        If DDL2 IsNot Nothing Then Tnum = DDL2.SelectedItem.Value

        '取PayCode
        strsql = " select usrAlias from sysBaseUser where payCode='" & Replace(Tnum, "'", "''") & "'"
        strAlias = MsDbFun.GetDbVal(strsql)

        If IsFormalWork = True Then
            Item_strings2 = flowWebService.Post(strAlias, "", DDLAcmFormName.SelectedValue, "F" + TBAcmWordNum.Text + "-" + acmno1.ToString(), TBAcmWordNum.Text + "-" + acmno1.ToString())
        Else
            Item_strings2 = flowWebService.Post(strAlias, "", DDLAcmFormName.SelectedValue, "B" + TBAcmWordNum.Text + "-" + acmno1.ToString(), TBAcmWordNum.Text + "-" + acmno1.ToString())
        End If

        Return Item_strings2
    End Function
    ''' <summary>
    ''' 控制作業鈕顯示
    ''' </summary>
    Private Sub Control_Flow_UI(ByVal IS_Flow As Boolean, ByVal FormType As String)
        ' Runs after CheckBtnFun, so its settings win. In flow mode, FormType "R9" disables
        ' editing and both the accounting and unit pass boxes are locked. FlowMod "1" always shows
        ' edit, delete and send.
        If IS_Flow = False Then
            BtnEdit.Visible = True
        Else
            '如果是流程帶入會自動關閉並且使用階段資料
            BtnEdit.Visible = True
            If FormType = "R9" Then
                BtnEdit.Enabled = False
            End If

            '20190219 - 傳入審核不可以設定
            CBAccPassFlag.Enabled = False : CBAcmUnitPassFlag.Enabled = False
        End If

        '抓取程式參數，定義各視角所見前端
        If strFlowModFlag = "1" Then
            BtnEdit.Visible = True
            BtnDelete.Visible = True
            BtnSend.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Uses the caller's transaction when one is given; the save path always passes one. When no
    ''' actVisa1 row exists for this acmNo1, a default row is inserted. It takes the lowest acvNo
    ''' found in actVisa for the year and acmNo, which atoi turns into 0 when there is none.
    ''' </summary>
    Private Sub Add_Visa1_Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                               , ByVal parAcmNo1 As Integer, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim objConn As SqlClient.SqlConnection, objTrans As SqlClient.SqlTransaction
        If parTrans Is Nothing Then
            objConn = MsDbFun.NewConn : objConn.Open()
            objTrans = objConn.BeginTransaction()
        Else
            objTrans = parTrans : objConn = parTrans.Connection
        End If
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        '取證號
        Dim strSql As String = "select Count(*) as actVisa1_Count from actVisa1 " _
                                & " where acmYear=" & parAcmYear _
                                & " and acmNo=" & parAcmNo _
                                & " and acmNo1=" & parAcmNo1
        Dim strTmp As String, intTmp As Integer
        strTmp = MsDbFun.GetDbVal(strSql, , objConn, objTrans)
        intTmp = StrFun.atoi(strTmp)
        If intTmp = 0 Then
            strSql = "select min(acvNo) as acvNo from actVisa " _
                        & " where acmYear=" & parAcmYear _
                        & " and acmNo=" & parAcmNo
            Dim strAcvNo As String, intAcvNo As Integer
            strAcvNo = MsDbFun.GetDbVal(strSql, , objConn, objTrans)
            intAcvNo = StrFun.atoi(strAcvNo)
            Call DB.BaseSql.DAT.BaseAct.InsertActVisa1Data(parAcmYear, parAcmNo, intAcvNo, parAcmNo1 _
                    , 1, 0, 0, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing _
                    , 0.0, 0.0, Nothing, Nothing, Nothing _
                    , 0.0, 0, Nothing _
                    , 0.0, 0.0, Nothing, Nothing, Nothing, Nothing _
                    , Nothing, "actVisa1" _
                    , objCmd, objTrans, objConn)
        End If

    End Sub
    ''' <summary>
    ''' A missing record reads as "" and shows a not-found message. BPMFlag "0" sends the record,
    ''' but only when FlowMod is "1" and the CallFlowWebService app setting is "1"; otherwise
    ''' nothing happens. Any other flag value reports that the record was already sent. A first
    ''' result element other than "-1" counts as success and sets BPMFlag.
    ''' </summary>
    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        '判斷是否已寫入簽核系統,寫入則不寫入
        Dim strCount As String, strBPMFlag As String
        Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
        strCount = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain1 where acmyear=" & intDefYear & " and acmno=" & Trim(TBAcmWordNum.ToolTip) & " and acmno1=" & intAcmNo1 & ""
        strBPMFlag = MsDbFun.GetDbVal(strCount)
        If If(strBPMFlag, "") <> "" Then
            If strBPMFlag = "0" Then
                Dim Item_strings2(2) As String
                '取web.config判斷是否呼叫WebService
                Dim CallFlowWebService As String = System.Configuration.ConfigurationSettings.AppSettings("CallFlowWebService")
                If strFlowModFlag = "1" Then '流程控制所見
                    If CallFlowWebService = "1" Then
                        Item_strings2 = Call_WebService(intAcmNo1)
                        If Item_strings2(0) <> "-1" Then
                            WebMsgFun.Show("寫入簽核系統成功")
                            '寫入成功續寫入表單單頭檔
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
    ''' <summary>
    ''' Sets BPMFlag '1' for the current record in its own transaction. That flag then blocks
    ''' editing, deletion and a second send.
    ''' </summary>
    Private Function UpdateBPMFlag() As String
        Dim objConn As SqlClient.SqlConnection = MsDbFun.NewConn
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand()
        objCmd.CommandType = CommandType.Text
        Dim objTrans As SqlClient.SqlTransaction = objConn.BeginTransaction()
        objCmd.Connection = objConn : objCmd.Transaction = objTrans
        Dim intAcmNo1 = objCtrl1.GetAcmNo1Val
        Dim strSqlAd As String
        strSqlAd = "update actmain1 set BPMFlag='1' "
        strSqlAd &= " where acmyear=" & intDefYear & " and acmno=" & Trim(TBAcmWordNum.ToolTip) & " and acmno1=" & intAcmNo1
        Try
            objCmd.CommandText = strSqlAd
            MsDbFun.GetDbVal(objCmd)
            objCmd.Parameters.Clear()
            objTrans.Commit()
            UpdateBPMFlag = "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            objTrans.Rollback()
            UpdateBPMFlag = "N"
        Finally
            objCmd.Dispose()
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function
End Class
