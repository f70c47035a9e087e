Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Record page that lists the user's records in DataGrid1 and edits the selected one through user
''' controls it loads at run time. Page_Load reads session and menu settings and loads the controls.
''' The click handlers change ViewState("strWorkStatus"). PreRender binds the grid and loads the
''' chosen row. PreRenderComplete unhooks the control events and sets the buttons. The three
''' approval checkboxes (accounting, secretary, unit) each write their approval to the database in
''' their own transaction.
''' </summary>
Public Class FrmActSubApply
    Inherits System.Web.UI.Page

#Region " Web 表單設計工具建立的程式碼 "
    ''' <summary>
    ''' Typed references to the loaded controls: objCtrl1 is the main record control and owns
    ''' acmNo1, objCtrl4 is the visa control. Both are always loaded; objCtrl2 and objCtrl3 stay
    ''' Nothing when their placeholder is not found or loading fails.
    ''' </summary>
    Private objCtrl1 As UCActMain1
    Private objCtrl2 As AppCtrls.UCActMainProd
    Private objCtrl3 As AppCtrls.UCProdApply
    Private objCtrl4 As UCActVisa1
    ''' <summary>
    ''' Declared As Object, so every member used on it (intCtrlAcmNo1, SaveData and so on) is bound
    ''' late and resolved at run time; a member name the loaded control lacks fails only when that
    ''' line runs.
    ''' </summary>
    Private objCtrl7 As Object
    ''' <summary>
    ''' Holders that receive the LoadControl result before it is assigned to the typed fields;
    ''' PreRenderComplete sets them back to Nothing.
    ''' </summary>
    Private objTmpCtrl7 As New Object
    Dim objTmpCtrl1 As New Object
    Dim objTmpCtrl2 As New Object
    Dim objTmpCtrl3 As New Object
    Dim objTmpCtrl4 As New Object
    ''' <summary>
    ''' Session year and month; intDefYear is the acmYear used in every query and update on this
    ''' page.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' Set by BindGrid1Data after it assigns a DataSource; PreRender calls DataBind once and clears
    ''' it, so several rebind requests in one postback bind the grid only once.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Filled from the AcmKidNum and BaseAcmKidNum entries of the menu mode string; they filter the
    ''' grid and are passed to objCtrl1 and objCtrl4.
    ''' </summary>
    Dim strDefKidNum, strDefBaseKidNum As String
    ''' <summary>
    ''' Menu mode "mod" value. "2" makes the accounting checkbox the active one, "3" the secretary
    ''' checkbox and "5" the unit checkbox; any other value leaves all three read-only.
    ''' </summary>
    Public strModFlag As String
    ''' <summary>
    ''' Integers in spite of the prefix. After a successful save they hold the saved acmNo and
    ''' acmNo1, so PreRender in the same request can move the grid to that record and hand acmNo1
    ''' back to objCtrl1.
    ''' </summary>
    Private strAddAcmNo, strAddAcmNo1 As Integer
    Private strAddAcmYear As Integer
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepNo, strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo, strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName As String
    Private strLoginUserNo As String
    Private strLoginDepName As String
    ''' <summary>
    ''' Set through objCtrl1's DDLAcmNo1_ChangeEven event and written back to objCtrl1 by
    ''' SetAllCtrlVariable.
    ''' </summary>
    Public bolDDLAcmNo1Flag As Boolean
    Private strLoadSortDepFlag As String = "0" '排序視窗列出科目選單之單位別，0：經費單位 1：承辦單位，預設值 0
    Private strAcmWordNum As String
    Private intHisListFlag As Integer = 9 '篩選是否要出現在History list，2：同組，9：全部
    Private bolAllowAdd As String '是否可按新增鈕，0：不可，1：可
    Private strShowNotUnitPass As String
    ''' <summary>
    ''' Word number of the record just saved. While it is set, LoadGrid1Data ORs that record into
    ''' the filter, so it appears in the grid even when the current filters would hide it.
    ''' </summary>
    Private strLoadAddMe As String = ""
    Private strLoadWorkDepFlag As String
    Private strDefBgtKind As String
    Private strSortPassStage As String
    Private strCateGrpFlag As String
    Private strEnableWorkUserName As String '是否可輸入 承辦人 1.可輸入 0.不可輸入
    Private strEnableMarkDate As String
    Private strAtkCode As String = ""
    ''' <summary>
    ''' Code looked up from the menu alias or name in Page_Load; when the lookup returns nothing,
    ''' the page drops its references to the payment control.
    ''' </summary>
    Private strAtkCodeForTmpPay As String = ""
    Private strMenuID As String
    ''' <summary>
    ''' User system number and power number for CheckActNotPowerCnt; a power number of 0 is replaced
    ''' by 1 at each call.
    ''' </summary>
    Private intUsrNo As Integer = 0
    Private intUsePowerNo As Integer = 0
    Private strDefUserLevel As String
    ''' <summary>
    ''' Lock date passed to CheckLockDate; "1911/01/01" is used when the session has none.
    ''' </summary>
    Private strLockDate As String
    ''' <summary>
    ''' When "1" and the mode is "2", BtnAddStatus checks the accounting approval box in advance for
    ''' the record being entered.
    ''' </summary>
    Private strAutoPassByModify As String = "0"
    ''' <summary>
    ''' acmNo1 to reselect, set by a "word-n" search or after an edit is saved. SetAcmNo1Data hands
    ''' it to objCtrl1 once and then resets it to 0.
    ''' </summary>
    Private intFindAcmNo1 As Integer
    ''' <summary>
    ''' When "1", the grid shows only rows with an empty acmFormName, and objCtrl1 gets filter mode
    ''' "0".
    ''' </summary>
    Private strFormNameFlag As String
    ''' <summary>
    ''' When "1", add, edit and delete first check whether the user has power over the record's
    ''' budget unit.
    ''' </summary>
    Private strchkPowerFlag As String

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TablePass As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents LBPassDate As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmPassDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents CBAcmUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSecrearyFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAllowanceFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSeparateFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBEPayment As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBDocFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoBid As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBAcmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBWordSubNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMarkDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder4 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder3 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBModFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As System.Web.UI.WebControls.Label
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortPassFlag As System.Web.UI.WebControls.DropDownList
#End Region

    ''' <summary>
    ''' Handler for objCtrl4's GetAcmMarkDate event; it returns the displayed mark date through the
    ''' ByRef parameter.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)


        parAcmMarkDate = TBAcmMarkDate.Text
    End Sub

    ''' <summary>
    ''' Handler for objCtrl2's SetQuotFlag event. It checks the secretary box only for "1" and
    ''' builds the tooltip as "user｜time"; for example "A" and "T" give "A｜T", while an empty time
    ''' gives just "A". The memo and money are not used.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)

        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
        Else
            CBSecrearyFlag.Checked = False
        End If
        CBSecrearyFlag.ToolTip = parUserName & ""
        If (parDateTime & "") <> "" Then
            CBSecrearyFlag.ToolTip &= "｜" & parDateTime
        Else
            CBSecrearyFlag.ToolTip &= parDateTime
        End If
    End Sub

    ''' <summary>
    ''' Handler for objCtrl2's GetCBStatus event and the reverse of SetQuotFlag: it reads the
    ''' secretary box back into the ByRef parameters, so the product control can store the same
    ''' approver that the page shows.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)

        If CBSecrearyFlag.Checked Then
            ' Only reached when the box is checked, so parQuot becomes "1".
            parQuot = IIf(CBSecrearyFlag.Checked, "1", "0")
            ' An empty tooltip means nobody has been recorded yet, so the current login user and
            ' the current time are reported.
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = DateTime.Now
            Else
                Dim strAry() As String = CBSecrearyFlag.ToolTip.Split("｜")
                parUserName = strAry(0)
                ' A tooltip with no "｜" separator gives the whole text as the user and an empty
                ' time.
                parDateTime = If(strAry.Length > 1, strAry(1), "")
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetVisaTypeVal event. Each option box is found by name, and a box
    ''' FindControl does not find is skipped, so the same code works for layouts that lack some of
    ''' them.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean, ByVal parEtcPayment As Boolean, ByVal parAutoBidFlag As Boolean, ByVal parAutoTmpPay As Boolean)
        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAllowanceFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAllowanceFlag
        objCtrl = FindControl("CBSeparateFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parSeparateFlag
        objCtrl = FindControl("CBEPayment")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parEtcPayment
        objCtrl = FindControl("CBDocFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parDocFlag
        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAutoBidFlag
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAutoTmpPay
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetAccPassVal event. Unlike the unit and secretary setters, it always
    ''' writes "user｜date" to the tooltip, even when the flag is not "1". The money is shown with
    ''' "#,0", so 12345.6 becomes "12,346".
    ''' </summary>
    Private Sub SetAccPassVal(ByVal parAccPassFlag As String, ByVal parPassUserName As String, ByVal parPassDate As String, ByVal parPassMemo As String, Optional ByVal parPassMoney As Double = 0)
        Dim objCtrl As Control

        ' Appending "" turns a Nothing flag into "", so only the exact string "1" checks the box.
        CBAccPassFlag.Checked = IIf((parAccPassFlag & "") = "1", True, False)
        CBAccPassFlag.ToolTip = parPassUserName & "｜" & parPassDate
        objCtrl = FindControl("TBAcmPassDate")
        If objCtrl IsNot Nothing Then CType(objCtrl, TextBox).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parPassDate) & ""
        objCtrl = FindControl("TBAcmPassMoney")
        If objCtrl IsNot Nothing Then CType(objCtrl, TextBox).Text = Format(parPassMoney, "#,0")
        objCtrl = FindControl("TBAcmPassMemo")
        If objCtrl IsNot Nothing Then CType(objCtrl, TextBox).Text = parPassMemo & ""
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetAcmUnitPassVal event. The tooltip carries "name｜date" only while
    ''' the flag is "1" and is cleared otherwise. The approval routines test that empty tooltip to
    ''' decide whether to write a proxy approval.
    ''' </summary>
    Private Sub SetAcmUnitPassVal(ByVal parAcmUnitPassFlag As String, ByVal parAcmUnitPassName As String, ByVal parAcmUnitPassDate As String, ByVal parAcmUnitPassMemo As String, Optional ByVal parAcmUnitPassMoney As Double = 0)

        CBAcmUnitPassFlag.Checked = IIf((parAcmUnitPassFlag & "") = "1", True, False)
        If (parAcmUnitPassFlag & "") = "1" Then
            CBAcmUnitPassFlag.ToolTip = parAcmUnitPassName & "｜" & parAcmUnitPassDate
        Else
            CBAcmUnitPassFlag.ToolTip = ""
        End If

    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetSecPassVal event; it uses the same rule as the unit setter,
    ''' applied to the secretary checkbox.
    ''' </summary>
    Private Sub SetSecPassVal(ByVal parAcmSecPassFlag As String, ByVal parAcmSecPassName As String, ByVal parAcmSecPassDate As String, ByVal parAcmSecPassMemo As String, Optional ByVal parAcmSecPassMoney As Double = 0)

        CBSecrearyFlag.Checked = IIf((parAcmSecPassFlag & "") = "1", True, False)
        If (parAcmSecPassFlag & "") = "1" Then
            CBSecrearyFlag.ToolTip = parAcmSecPassName & "｜" & parAcmSecPassDate
        Else
            CBSecrearyFlag.ToolTip = ""
        End If
    End Sub

    ''' <summary>
    ''' Raised by objCtrl1 and objCtrl4 when the remaining visa money forbids an action. It only
    ''' ever disables buttons. CheckBtnFun, which runs later in PreRenderComplete outside add and
    ''' edit, can set Edit and Delete again.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, Optional ByVal parEditFlag As Boolean = False, Optional ByVal parDelFlag As Boolean = False)
        If parAddFlag = True Then
            BtnAdd.Enabled = False
        End If
        If parEditFlag = True Then
            BtnEdit.Enabled = False
        End If
        If parDelFlag = True Then
            BtnDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's DDLAcmNo1_ChangeEven event; SetAllCtrlVariable passes the stored flag
    ''' back to objCtrl1.
    ''' </summary>
    Private Sub SetDDLAcmNo1Flag(ByVal parFlag As Boolean)
        bolDDLAcmNo1Flag = parFlag
    End Sub

    ''' <summary>
    ''' Handler raised by objCtrl2 and objCtrl4. It reads the current acmNo1 from objCtrl1 and
    ''' pushes it into every other loaded control, so all of them work on the same sub-record. The
    ''' payment control also gets the matching payment number.
    ''' </summary>
    Private Sub GetCurrentAcmNo1Val()
        Dim intCurrentAcmNo1 As Integer = 0
        Dim intDefAcpPayNo As Integer

        If objCtrl1 IsNot Nothing Then intCurrentAcmNo1 = objCtrl1.GetAcmNo1Val
        If objCtrl2 IsNot Nothing Then objCtrl2.SetDefAcmNo1 = intCurrentAcmNo1
        If objCtrl3 IsNot Nothing Then objCtrl3.SetDefAcmNo1 = intCurrentAcmNo1
        If objCtrl4 IsNot Nothing Then objCtrl4.SetDefAcmNo1 = intCurrentAcmNo1
        If objCtrl7 IsNot Nothing Then
            ' TBAcmWordNum.ToolTip holds acmNo (see ShowGridSelectData); Val turns an empty
            ' tooltip into 0.
            intDefAcpPayNo = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intCurrentAcmNo1)
            objCtrl7.intCtrlAcmNo1 = intCurrentAcmNo1
            objCtrl7.intCtrlAcpPayNo = intDefAcpPayNo
        End If
    End Sub

    ''' <summary>
    ''' Returns the lowest acpPayNo in actPay for this year, acmNo and acmNo1, ordering by the first
    ''' selected column. A NULL acmNo1 in the table counts as 0, so acmNo1 0 also matches those
    ''' rows.
    ''' </summary>
    Private Function GetTmpPayNo(ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As Integer
        Dim sql As String
        Dim objResult As Object

        sql = " Select Top 1 acpPayNo From actPay Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And IsNull(acmNo1,0)=" & parAcmNo1 & " Order By 1 "
        objResult = ToolsFun.MsDbFun.GetDbVal(sql)
        Return objResult
    End Function

    Private Sub FrmProdSubApply_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete

    End Sub

    ''' <summary>
    ''' Runs on every request. It checks the session, copies session values into fields, parses the
    ''' menu mode, reloads the user controls and wires their events, then on first load fills the
    ''' filters and binds the grid, and finally pushes the current state into the controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim SortList1 As System.Collections.SortedList
        Dim strAry() As String
        Dim intI As Integer

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' The session year scopes every grid query and database update on this page.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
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
        ' A missing level is treated as "9". CheckBtnFun and the stage checks restrict users whose
        ' level is above 2.
        If strDefUserLevel = "" Then strDefUserLevel = "9"
        strLockDate = Session("LockDate") & ""
        If strLockDate = "" Then strLockDate = "1911/01/01"

        intUsrNo = ToolsFun.StrFun.atoi(System.Web.HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = ToolsFun.StrFun.atoi(DB.sysMenu.DAT.sysMenuBZ.Request("usePowerNo", True))
        strMenuID = Request.QueryString("MenuID")
        ' In Visual Basic a string compared with Nothing is compared with "", so a missing or
        ' empty MenuID both end the response with the no-permission message.
        If strMenuID <> Nothing Then

            SortList1 = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID)
            ' Without a PK_MnuNo value for this menu ID, the user gets the no-permission message
            ' and the response ends.
            If SortList1("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is a list of "key=value" pairs joined by "&", with keys compared
                ' case-insensitively. For example "mod=2&AcmKidNum=X&HisListFlag=2" sets
                ' strModFlag "2", strDefKidNum "X" and intHisListFlag 2; unknown keys are ignored.
                strAry = Split(SortList1("mnuMode") & "", "&")
                For intI = 0 To UBound(strAry)
                    If LCase(Split(strAry(intI), "=")(0)) = "mod" Then
                        strModFlag = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("BaseAcmKidNum") Then
                        strDefBaseKidNum = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("HisListFlag") Then
                        ' The text value is converted to Integer on assignment.
                        intHisListFlag = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("AllowAdd") Then
                        bolAllowAdd = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("loadWorkDepflag") Then
                        ' An empty value for these switches is stored as "0".
                        strLoadWorkDepFlag = IIf(Split(strAry(intI), "=")(1) & "" = "", "0", Split(strAry(intI), "=")(1))
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(strAry(intI), "=")(1) & "" = "", "0", Split(strAry(intI), "=")(1))
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(strAry(intI), "=")(1) & "" = "", "0", Split(strAry(intI), "=")(1))
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf(Split(strAry(intI), "=")(1) & "" = "", "0", Split(strAry(intI), "=")(1))
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("FormNameFlag") Then
                        strFormNameFlag = Split(strAry(intI), "=")(1)
                    ElseIf LCase(Split(strAry(intI), "=")(0)) = LCase("chkPower") Then
                        strchkPowerFlag = Split(strAry(intI), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If
        ' A word number in the query string makes LoadGrid1Data drop the month and pass filters
        ' and show only that record.
        strAcmWordNum = Request.QueryString("acmwordnum") & ""
        ' Controls loaded at run time must be recreated on every request, before postback events
        ' are raised, or they lose their posted state and events.
        LoadAllAscx()
        ' The field starts as "" on each request, so this lookup runs every time. The menu alias
        ' is preferred over the name. With no code found, the payment control stays in its
        ' placeholder but the page stops driving it.
        If strAtkCodeForTmpPay & "" = "" Then
            Dim strNewName As String = ""
            strNewName = SortList1("mnuAlias") & ""
            If strNewName = "" Then
                strNewName = SortList1("mnuName") & ""
            End If
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strNewName & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If
        End If

        ' The pass-date table is shown only in accounting mode "2".
        If strModFlag = "2" Then
            TablePass.Visible = True
        Else
            TablePass.Visible = False
        End If

        If Not IsPostBack Then
            ' The item at position intDefMonth is selected, so the month list is expected to line
            ' up with month numbers by position.
            DDLSortMonth.SelectedIndex = intDefMonth
            ' Two confirm boxes must both be accepted before the delete posts back.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            ' DisableAfterSubmit blocks a second click in the browser; the explicit postback
            ' reference still sends the Save click after the button has been disabled.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")

            ' Accounting mode lists every department, with a "......" entry, and preselects the
            ' user's own; the other modes list only the user's department.
            If strModFlag = "2" Then
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , Today), "......")
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)
            Else
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , Today))
            End If

            ' Puts the page in browse state and assigns the grid data; the actual DataBind happens
            ' in PreRender.
            BtnSaveStatus()
            BindGrid1Data() '綁定Grid1
        End If
        ' Copies the mode into a hidden field for client script.
        TBModFlag.Value = strModFlag
        ' Pushes state to the controls before their postback events run; PreRender pushes it again
        ' after the events.
        SetAllCtrlVariable()
    End Sub
    ''' <summary>
    ''' Runs after all postback events. It binds the grid if requested and, in browse states, marks
    ''' the selected row with "V" and loads it into the header fields. In search mode it rebinds
    ''' first.
    ''' </summary>
    Private Sub FrmTravelApply_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' "search" is set by BtnSearch_Click, which also cleared the grid index;
        ' CheckGrid1IndexValide then moves the selection from -1 to 0.
        If ViewState("strWorkStatus") = "search" Then
            BindGrid1Data() '綁定Grid1
            BindFlag = False
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind() '綁定Grid1


            '變更所選到的Index
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Cell 2 of a grid row holds acmNo and cell 4 holds the word number;
                ' GetCurrentData loads the record by both.
                GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text) '取得目前資料
            Else


            End If
        Else
            ' Every status other than add and edit (blank, save, cancel, Delete) is treated as
            ' browse.
            If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                    ' strAddAcmNo is non-zero only after a save in this same request.
                    ' MoveToCurrentData moves to the page and row of that record, and
                    ' intFindAcmNo1 lets objCtrl1 reselect the saved sub-record.
                    If strAddAcmNo <> 0 Then
                        MoveToCurrentData(strAddAcmNo)
                        If strAddAcmNo1 <> 0 Then
                            intFindAcmNo1 = strAddAcmNo1
                        End If
                        strAddAcmNo = 0
                    Else
                        GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text) '取得目前資料
                    End If
                Else
                    ' Clears the header fields when the filtered grid is empty.
                    TBAcmWordNum.Text = ""
                    TBAcmWordNum.ToolTip = ""
                    TBWordSubNum.Text = ""
                    TBAcmMarkDate.Text = ""
                    TBAcmMoney.Text = ""
                    '無資料可顯示
                End If
                ' Resets the status, so a save, cancel or delete lasts only for the request in
                ' which it happened.
                ViewState("strWorkStatus") = ""
            Else
                ' During add and edit, only the remembered row is marked; the header fields keep
                ' what the user is editing.
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                End If
            End If
        End If
        ' Runs again because the row loaded above may have changed acmNo in TBAcmWordNum.ToolTip.
        SetAllCtrlVariable()
    End Sub

    ''' <summary>
    ''' Last page step. It builds the print link from the current record, removes every handler
    ''' LoadAllAscx added, drops the control references, then sets the buttons. For example acmNo
    ''' 15, word "W" and acmNo1 2 give "...&amp;acmNo=15&amp;acmwordnum=W&amp;acmNo1=2...".
    ''' </summary>
    Private Sub FrmProdSubApply_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        Dim strReportLink As String

        strReportLink = "&acmYear=" & intDefYear & "&acmNo=" & Val(TBAcmWordNum.ToolTip) & "&acmwordnum=" & TBAcmWordNum.Text & "&acmNo1=" & objCtrl1.GetAcmNo1Val & "&acpPayYear=0&acpPayNo=0&acmkidnum=" & strDefKidNum & "&page1qty=7&page2qty=43"
        BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" & strReportLink & "');")
        ' LoadAllAscx adds these handlers again on the next request, so removing them here keeps
        ' each control with a single subscription per request.
        RemoveHandler objCtrl1.DDLAcmNo1_ChangeEven, AddressOf SetDDLAcmNo1Flag
        RemoveHandler objCtrl1.CallSearchFun, AddressOf CallSearchFun
        RemoveHandler objCtrl1.GetAllSessionData_Even, AddressOf SetAllCtrlVariable
        RemoveHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler objCtrl1.SetAccPassVal, AddressOf SetAccPassVal
        RemoveHandler objCtrl1.SetSecPassVal, AddressOf SetSecPassVal
        RemoveHandler objCtrl1.SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
        RemoveHandler objCtrl1.SetAcmNo1Data, AddressOf SetAcmNo1Data
        If objCtrl2 IsNot Nothing Then
            RemoveHandler objCtrl2.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            RemoveHandler objCtrl2.GetCBStatus, AddressOf SetCBStatus
            RemoveHandler objCtrl2.SetQuotFlag, AddressOf SetQuotFlag
            RemoveHandler objCtrl2.GetAcmProdFac, AddressOf SetAllAcmProdFac
        End If
        RemoveHandler objCtrl4.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
        RemoveHandler objCtrl4.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl4.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        If Not objTmpCtrl1 Is Nothing Then objTmpCtrl1 = Nothing
        If Not objTmpCtrl2 Is Nothing Then objTmpCtrl2 = Nothing
        If Not objTmpCtrl3 Is Nothing Then objTmpCtrl3 = Nothing
        If Not objTmpCtrl4 Is Nothing Then objTmpCtrl4 = Nothing
        If Not objCtrl1 Is Nothing Then objCtrl1 = Nothing
        If Not objCtrl2 Is Nothing Then objCtrl2 = Nothing
        If Not objCtrl3 Is Nothing Then objCtrl3 = Nothing
        If Not objCtrl4 Is Nothing Then objCtrl4 = Nothing
        objTmpCtrl7 = Nothing
        objCtrl7 = Nothing
        ' Runs last so its rules override button states set during events, except in add and edit,
        ' where BtnAddStatus's states stay.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then CheckBtnFun()
    End Sub

    Private Sub ChkBtnEnable(ByVal parAcmNo As Integer)
        Dim SQL As String
        Dim dtTable As DataTable

        SQL = " Select Count(*) From actVisa2 Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And acmNo1 =0 " & vbCrLf
        SQL &= " Union "
        SQL &= " Select Count(*) From actPayVisa Where acmYear=" & intDefYear & " And acmNo=" & parAcmNo & " And acmNo1=0 " & vbCrLf
        ToolsFun.MsDbFun.GetDbTable(SQL)
        If dtTable.Rows.Count > 0 Then
            For intI As Integer = 0 To dtTable.Rows.Count - 1

            Next
        End If
    End Sub

    ''' <summary>
    ''' objCtrl1 event: builds "word-acmNo1", for example "W-3", and runs the search handler
    ''' directly, which then selects sub-record 3 of W.
    ''' </summary>
    Private Sub CallSearchFun(ByVal parAcmNo1 As Integer)
        TBSearchSql.Text = TBAcmWordNum.Text & "-" & parAcmNo1
        TBSearchSql_TextChanged(TBSearchSql, Nothing)
    End Sub

    ''' <summary>
    ''' One-time handoff to objCtrl1: it returns the acmNo1 to reselect, then resets it to 0 so
    ''' later requests do not repeat it.
    ''' </summary>
    Private Sub SetAcmNo1Data(ByRef parAcmNo1 As Integer)
        parAcmNo1 = intFindAcmNo1
        intFindAcmNo1 = 0
    End Sub

    ''' <summary>
    ''' Controls 1 and 4 are always loaded from fixed paths. Controls 2, 3 and 7 are loaded only
    ''' when their placeholder is found, and a failed load leaves the reference Nothing, so the rest
    ''' of the page skips them. PreRenderComplete removes the handlers added here.
    ''' </summary>
    Private Sub LoadAllAscx()

        objTmpCtrl1 = LoadControl("AppCtrls\CtrlsAct\UCActMain1.ascx")
        objCtrl1 = objTmpCtrl1
        PlaceHolder1.Controls.Add(objCtrl1)

        objTmpCtrl4 = LoadControl("AppCtrls\CtrlsAct\UCActVisa1.ascx")
        objCtrl4 = objTmpCtrl4
        PlaceHolder4.Controls.Add(objCtrl4)

        ' PlaceHolder2, PlaceHolder3 and PlaceHolder7 are found by name, so whether those controls
        ' are loaded depends on the page layout.
        Dim objPlaceHolder As PlaceHolder = FindControl("PlaceHolder2")
        If Not objPlaceHolder Is Nothing Then
            Try
                objTmpCtrl2 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                objCtrl2 = objTmpCtrl2
                If Not objCtrl2 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl2)
            Catch ex As Exception
                objTmpCtrl2 = Nothing
                objCtrl2 = Nothing
            End Try
        End If

        objPlaceHolder = FindControl("PlaceHolder3")
        If Not objPlaceHolder Is Nothing Then
            Try
                objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                objCtrl3 = objTmpCtrl3
                If Not objCtrl3 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl3)
            Catch ex As Exception
                objTmpCtrl3 = Nothing
                objCtrl3 = Nothing
            End Try
        End If

        '新增暫付款控制項
        objPlaceHolder = FindControl("PlaceHolder7")
        If Not objPlaceHolder Is Nothing Then
            Try
                objTmpCtrl7 = LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If Not objCtrl7 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl7)
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try
        End If

        ' objCtrl1 is always loaded, so its handlers are attached without a Nothing test.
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

        If objCtrl3 IsNot Nothing Then
        End If

        If objCtrl4 IsNot Nothing Then
            AddHandler objCtrl4.GetCurrentAcmNo1Val, AddressOf GetCurrentAcmNo1Val
            AddHandler objCtrl4.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
            AddHandler objCtrl4.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        End If
    End Sub

    ''' <summary>
    ''' Pushes page state into each control: work status, year and month, acmNo from
    ''' TBAcmWordNum.ToolTip, acmNo1 from objCtrl1, mode, kid numbers and option flags. It runs at
    ''' the end of Page_Load and of PreRender, and whenever objCtrl1 raises GetAllSessionData_Even.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        Dim intCurrentAcmNo1 As Integer = objCtrl1.GetAcmNo1Val
        Dim objTmpCtrl As CheckBox

        objCtrl1.SetWorkStatus = ViewState("strWorkStatus")
        objCtrl1.SetDefYear = intDefYear
        objCtrl1.SetDefMonth = intDefMonth
        objCtrl1.SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
        objCtrl1.strCtrlAcmKidNum = strDefKidNum
        objCtrl1.strCtrlModFlag = strModFlag
        objCtrl1.strCtrlStageFlag = "1"
        objCtrl1.bolDDLAcmNo1Flag = bolDDLAcmNo1Flag
        objCtrl1.strCtrlLoginDepNo = strLoginDepNo
        objCtrl1.strCtrlLoginUserName = strLoginUserName
        objCtrl1.strCtrlLoginUserNo = strLoginUserNo
        objCtrl1.strCtrlDefWorkDepNo = strDefDepNo
        objCtrl1.strCtrlDefUserName = strDefUserName
        objCtrl1.strSetWorkUserName = strDefUserName
        ' Checkbox states are passed to the control as the strings "1" and "0".
        objCtrl1.strDocFlag = IIf(CBDocFlag.Checked, "1", "0")
        objCtrl1.strSeparateFlag = IIf(CBSeparateFlag.Checked, "1", "0")
        objCtrl1.strAllowanceFlag = IIf(CBAllowanceFlag.Checked, "1", "0")
        objTmpCtrl = FindControl("CBAutoBid")
        If objTmpCtrl IsNot Nothing Then objCtrl1.strAutoBidFlag = IIf(objTmpCtrl.Checked, "1", "0")
        objTmpCtrl = FindControl("CBAutoTempPay")
        If objTmpCtrl IsNot Nothing Then objCtrl1.strAutoPrePayFlag = IIf(objTmpCtrl.Checked, "1", "0")
        objCtrl1.strCtrlBaseAcmKidNum = strDefBaseKidNum
        objCtrl1.strCtrlAcmKidNum = strDefKidNum
        objCtrl1.strCtrlCateGrpFlag = strCateGrpFlag
        objTmpCtrl = FindControl("CBEPayment")
        If objTmpCtrl IsNot Nothing Then objCtrl1.strCtrlAcmEtcPayment = IIf(objTmpCtrl.Checked, "1", "0")
        objCtrl1.strCtrlEnableWorkUserName = strEnableWorkUserName
        objCtrl1.strCtrlEnableMarkDate = strEnableMarkDate

        ' strLoadSortDepFlag is compared with the number 0, so "0" sends the selected department
        ' as the work-unit filter and any other number sends it as the budget-unit filter.
        If Not DDLSortDep.SelectedValue = "" Then
            If strLoadSortDepFlag = 0 Then
                objCtrl1.strCtrlDefSortWorkDepCode = DDLSortDep.SelectedValue
                objCtrl1.strCtrlDefSortBgtDepCode = ""
            Else
                objCtrl1.strCtrlDefSortWorkDepCode = ""
                objCtrl1.strCtrlDefSortBgtDepCode = DDLSortDep.SelectedValue
            End If
        End If

        ' objCtrl1 gets filter mode "0" only when strFormNameFlag is "1".
        If strFormNameFlag = "1" Then
            objCtrl1.strCtrlFilterFormNameMod = "0"
        End If

        If objCtrl2 IsNot Nothing Then
            objCtrl2.SetWorkStatus = ViewState("strWorkStatus")
            objCtrl2.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            objCtrl2.strCtrlModFlag = strModFlag
            objCtrl2.SetDefYear = intDefYear
            ' objCtrl2 and objCtrl3 receive -1 for acmNo1 0, while objCtrl4 and objCtrl7 receive
            ' 0. For example, with no sub-record selected, objCtrl2 gets -1 and objCtrl4 gets 0.
            objCtrl2.SetDefAcmNo1 = IIf((intCurrentAcmNo1 = 0), -1, intCurrentAcmNo1)
        End If

        If objCtrl3 IsNot Nothing Then
            objCtrl3.SetWorkStatus = ViewState("strWorkStatus")
            objCtrl3.SetDefYear = intDefYear
            objCtrl3.SetDefMonth = intDefMonth
            objCtrl3.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            objCtrl3.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            objCtrl3.SetDefAcmNo1 = IIf((intCurrentAcmNo1 = 0), -1, intCurrentAcmNo1)
        End If

        objCtrl4.SetWorkStatus = ViewState("strWorkStatus")
        objCtrl4.SetDefYear = intDefYear
        objCtrl4.SetDefMonth = intDefMonth
        objCtrl4.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
        objCtrl4.SetDefAcmNoPrv = Val(TBAcmWordNum.ToolTip)
        objCtrl4.strCtrlAcmKidNum = strDefKidNum
        objCtrl4.strCtrlModFlag = strModFlag
        objCtrl4.SetDefAcmNo1 = intCurrentAcmNo1
        objCtrl4.intCtrlAcmWordNum = TBAcmWordNum.Text
        objCtrl4.strCtrlStageFlag = "1"

        ' Each call also queries the database for the payment number of the current acmNo and
        ' acmNo1 through GetTmpPayNo.
        If objCtrl7 IsNot Nothing Then '新增暫付款控制項
            objCtrl7.strCtrlWorkStatus = ViewState("strWorkStatus")
            objCtrl7.intCtrlAcmYear = intDefYear
            objCtrl7.intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
            objCtrl7.intCtrlAcmNo1 = intCurrentAcmNo1
            objCtrl7.intCtrlAcpPayYear = intDefYear
            Dim intDefAcpPayNo As Integer = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intCurrentAcmNo1)
            objCtrl7.intCtrlAcpPayNo = intDefAcpPayNo
            objCtrl7.intCtrlAcpPayNo1 = 0
            objCtrl7.strCtrlMenuCode = strMenuID
            objCtrl7.strCtrlAtkCode = strAtkCodeForTmpPay
        End If
    End Sub

    ''' <summary>
    ''' Clamps the selection to a real row: with 5 rows, index 7 becomes 4 and -1 becomes 0. Callers
    ''' check first that the grid has rows.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Decides Edit and Delete in three steps: per-mode rules based on the approval boxes, then a
    ''' user-level override based on grid cells 11 and 12, then CheckLockDate against the mark date.
    ''' Each step can overwrite the one before it.
    ''' </summary>
    Private Sub CheckBtnFun()
        Dim strAutoBidFlag, strAutoTempPayFlag As String
        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then strAutoBidFlag = IIf(objCtrl.Checked, "1", "0")
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then strAutoTempPayFlag = IIf(objCtrl.Checked, "1", "0")

        If strAutoBidFlag = "1" Or strAutoTempPayFlag = "1" Then
        End If

        ' Mode "3" locks once accounting has approved; mode "5" locks once accounting or the
        ' secretary has approved.
        Select Case strModFlag
            Case "2"
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
            Case "3"
                If CBAccPassFlag.Checked Then
                    CBSecrearyFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBSecrearyFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case "5"
                If CBAccPassFlag.Checked Or CBSecrearyFlag.Checked Then
                    CBAcmUnitPassFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBAcmUnitPassFlag.Enabled = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case Else
                ' Other modes allow changes only while none of the three approvals is checked.
                If (CBAccPassFlag.Checked = False And CBSecrearyFlag.Checked = False) And CBAcmUnitPassFlag.Checked = False Then
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                Else
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
        End Select

        ' The level string is compared numerically, so "9" counts as above 2. Levels 1 and 2 get
        ' Add, Edit and Delete unconditionally.
        If strDefUserLevel > 2 Or strDefUserLevel = "" Then
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                ' Cells 11 and 12 hold counts read with Val. For example, cell 11 "3", cell 12 "0"
                ' and auto-bid checked keeps the buttons enabled; without auto-bid or auto temp
                ' pay, the buttons and two approval boxes are disabled.
                If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 OrElse Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0 Then
                    If (strAutoBidFlag = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) = 0) Or strAutoTempPayFlag = "1" Then
                        BtnDelete.Enabled = True
                        BtnEdit.Enabled = True
                    Else
                        BtnDelete.Enabled = False
                        BtnEdit.Enabled = False
                        CBAccPassFlag.Enabled = False
                        CBAcmUnitPassFlag.Enabled = False
                    End If
                Else
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            Else
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
            End If
        Else
            BtnAdd.Enabled = True
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        End If
        ' The lock-date check runs last, so it can disable Edit and Delete after everything above.
        DB.Base.BIZ.BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)
    End Sub

    ''' <summary>
    ''' Loads a single record by acmNo and word number into the header fields. When no row comes
    ''' back, the fields are cleared and the accounting box is disabled.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dtTable As New DataTable

        dtTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, Nothing, 0, parAcmNo, parAcmWordNum, "1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0, -1, Nothing, Nothing, parOrderTxt, 1, strDefBaseKidNum, Nothing, "1", "1")
        With dtTable
            If .Rows.Count > 0 Then
                ShowGridSelectData(dtTable.Rows(0)) '將傳票主檔的值show出來

            Else
                TBAcmWordNum.Text = ""
                TBAcmWordNum.ToolTip = ""
                TBWordSubNum.Text = ""
                TBAcmMarkDate.Text = ""
                TBAcmMoney.Text = ""
                CBAccPassFlag.Enabled = False
            End If
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Reloads the grid with the current filters, sorts its DefaultView by acmNo or word number
    ''' descending, finds the row's position and turns it into a page and row. The bound grid
    ''' follows the same sorted view.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dtTable As New DataTable
        Dim intIdx As Integer
        Dim aryTmp() As String

        If strLoadSortDepFlag = 0 Then
            ' Positional arguments: the month goes in as the end month, the department as the work
            ' unit or budget unit, and TBFindSql as extra WHERE text.
            dtTable = LoadGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue, , , TBFindSql.Value)
        Else
            dtTable = LoadGrid1Data(, , , DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue, , TBFindSql.Value)
        End If

        If parAcmNo > 0 Then
            dtTable.DefaultView.Sort = "acmNo Desc "
            intIdx = dtTable.DefaultView.Find(parAcmNo)
        ElseIf parAcmWordNum <> Nothing Then
            ' For a search like "W-3", only "W" is looked up; the "-3" part is handled through
            ' intFindAcmNo1.
            aryTmp = parAcmWordNum.Split("-")
            dtTable.DefaultView.Sort = "acmWordNum Desc "
            intIdx = dtTable.DefaultView.Find(aryTmp(0))
        End If
        ' Find returns -1 when the record is filtered out, which shows the "filtered" message.
        ' intIdx is still 0 when neither key is given, which selects the first row. With PageSize
        ' 10 and intIdx 23, the grid shows page 2, row 3.
        If intIdx > -1 Then
            With DataGrid1
                .DataSource = dtTable
                .SelectedIndex = intIdx Mod DataGrid1.PageSize
                .CurrentPageIndex = intIdx \ DataGrid1.PageSize
                .DataBind()
            End With

        Else
            ToolsFun.WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Copies a row into the header fields. The tooltip of TBAcmWordNum keeps acmNo, which the rest
    ''' of the page uses as the record key. The money is shown with "#,0", so 1234.6 becomes
    ''' "1,235".
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)

        TBAcmWordNum.Text = parRow("acmWordNum") & ""
        TBAcmWordNum.ToolTip = parRow("acmNo") & ""
        TBWordSubNum.Text = parRow("acmWordNumSubNo") & ""

        TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmMarkDate") & "")
        TBAcmMoney.Text = Format(Val(parRow("acmMoney") & ""), "#,0")
    End Sub

    ''' <summary>
    ''' Editing state: only Save and Cancel work, filters and grid paging are locked, and the
    ''' approval boxes stop posting back. Only the box for the current mode stays enabled.
    ''' GetCurrentIndex remembers the row, so row clicks can be undone.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        BtnPrint1.Disabled = True
        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
            ' In accounting mode with AutoPassByModify "1", the record starts out approved.
            If strAutoPassByModify = "1" Then CBAccPassFlag.Checked = True
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAllowanceFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = FindControl("CBSeparateFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = FindControl("CBEPayment")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = FindControl("CBDocFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True

        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False

        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Browse state. The approval box for the current mode becomes enabled with AutoPostBack, so a
    ''' single click posts back and its CheckedChanged handler writes the approval at once.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        BtnPrint1.Disabled = False
        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
            CBAccPassFlag.AutoPostBack = True
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcmUnitPassFlag.Enabled = False
            CBSecrearyFlag.AutoPostBack = True
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True
            CBAcmUnitPassFlag.AutoPostBack = True
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAllowanceFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBSeparateFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBEPayment")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBDocFlag")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True
    End Sub

    ''' <summary>
    ''' Prepares the header for a new record: it clears all three approvals and their tooltips, so
    ''' they count as having no approver. It clears the option boxes except CBDocFlag, which starts
    ''' checked, and clears the pass date, money and memo.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

        CBAccPassFlag.Checked = False
        CBSecrearyFlag.Checked = False
        CBAcmUnitPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAllowanceFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBSeparateFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBEPayment")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBDocFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = True
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        Dim objTextBox As TextBox

        objTextBox = FindControl("TBAcmPassDate")
        If objTextBox IsNot Nothing Then objTextBox.Text = ""
        objTextBox = FindControl("TBAcmPassMoney")
        If objTextBox IsNot Nothing Then objTextBox.Text = ""
        objTextBox = FindControl("TBAcmPassMemo")
        If objTextBox IsNot Nothing Then objTextBox.Text = ""

    End Sub

    ''' <summary>
    ''' Clears the header fields and all checkboxes, including CBDocFlag; the approval tooltips are
    ''' left as they are.
    ''' </summary>
    Private Sub ClearMasterData(Optional ByVal parReSetFlag As Boolean = False)

        TBAcmWordNum.Text = ""
        TBAcmWordNum.ToolTip = ""
        TBWordSubNum.Text = ""
        TBAcmMarkDate.Text = ""
        TBAcmMoney.Text = ""
        CBAccPassFlag.Checked = False
        CBSecrearyFlag.Checked = False
        CBAcmUnitPassFlag.Checked = False

        Dim objCtrl As CheckBox

        objCtrl = FindControl("CBAllowanceFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBSeparateFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBEPayment")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBDocFlag")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBAutoTempPay")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
        objCtrl = FindControl("CBAutoBid")
        If objCtrl IsNot Nothing Then objCtrl.Checked = False
    End Sub

    '按下新增時要做的事
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' Creates a new sub-record (acmNo1) under the selected record. A row must be selected, the
        ' power check must pass, and VerifyRule01 must allow it. Each loaded control then starts
        ' an add, and objCtrl4 and objCtrl7 get the acmNo1 that objCtrl1 produced.
        Dim parAcmNo, intAcmNo1 As Integer
        If DataGrid1.SelectedIndex < 0 Or (DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1) Then
            MyWebTools.WebMsgBox.Show("請點選一筆資料。")
            Exit Sub
        End If

        If strchkPowerFlag = "1" Then
            ' A count above 0 means the user lacks power over the record's budget unit.
            Dim intPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
            If intPowerCnt > 0 Then
                ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                Exit Sub
            End If
        End If

        ' A non-numeric tooltip gives 0 and skips the VerifyRule01 check.
        parAcmNo = IIf(IsNumeric(TBAcmWordNum.ToolTip), Integer.Parse(TBAcmWordNum.ToolTip), 0)
        If parAcmNo > 0 Then
            ' Uses the year from SysSessions, not intDefYear.
            If Not VerifyRule01(Sys.BusinessLayer.Info.SysSessions.default_Year, parAcmNo) Then
                ToolsFun.WebMsgFun.Show("此筆動支不可進行再簽。原因為決標或報支階段已經有資料存在。")
                Exit Sub
            End If
        End If

        ' Set before the later steps, so DisableGrid1LinkBtn and the grid handlers already treat
        ' the page as editing.
        ViewState("strWorkStatus") = "add"
        TxtClear(True) '清空畫面資料

        GetCurrentIndex()

        DisableGrid1LinkBtn()
        BtnAddStatus()

        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
        End If

        intAcmNo1 = 0
        With objCtrl1
            .SetDefAcmNoPrv = TBAcmWordNum.ToolTip
            ' The memo is copied from cell 8 of the selected row.
            .strSetAcmMemo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text
            .AddData()
            ' AddData on objCtrl1 decides the new acmNo1, which is read back here and given to the
            ' visa and payment controls.
            intAcmNo1 = .GetAcmNo1Val
        End With

        If Not objCtrl2 Is Nothing Then
            With objCtrl2 '新增產品成果
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .AddData()
            End With
        End If

        With objCtrl4
            .SetDefAcmNo = TBAcmWordNum.ToolTip
            .SetDefAcmNo1 = intAcmNo1
            .AddData()
        End With

        If objCtrl7 IsNot Nothing Then '新增暫付款
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = intAcmNo1
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                Dim intDefAcpPayNo As Integer = GetTmpPayNo(Val(TBAcmWordNum.ToolTip), intAcmNo1)
                .intCtrlAcpPayNo = intDefAcpPayNo
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If

    End Sub

    '按下修改時要做的事
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        ' Starts editing the selected sub-record. It checks the selection and the power, then
        ' ChkStageData, which returns "OK" or a message; users of level 2 or below are not blocked
        ' by that message. Then each loaded control switches to edit.
        Dim strStageChk As String

        DisableGrid1LinkBtn()

        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or (DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1) Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If

            If strchkPowerFlag = "1" Then
                Dim intPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If intPowerCnt > 0 Then
                    ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            strStageChk = DB.BaseSql.DAT.BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
            ' strDefUserLevel is compared numerically; a missing level was already set to "9" in
            ' Page_Load.
            If strStageChk <> "OK" AndAlso strDefUserLevel > 2 Then
                ToolsFun.WebMsgFun.Show(strStageChk)
                Exit Sub
            End If
            ViewState("strWorkStatus") = "edit"
            BtnAddStatus()

            If Not objCtrl1 Is Nothing Then objCtrl1.EditData()
            If Not objCtrl2 Is Nothing Then objCtrl2.EditData()
            If Not objCtrl3 Is Nothing Then objCtrl3.EditData()
            If Not objCtrl4 Is Nothing Then objCtrl4.EditData()
            If objCtrl7 IsNot Nothing Then objCtrl7.EditData() '動支編輯時，自動連動編輯暫付款

        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If

    End Sub

    '按下取消時要做的事
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" is a browse status, so PreRender reloads the selected row into the header and
        ' then clears the status.
        ViewState("strWorkStatus") = "cancel"
        DisableGrid1LinkBtn()

        BindGrid1Data() '綁定Grid1

        BtnSaveStatus() '處理一些按鈕的Enable

        If Not objCtrl1 Is Nothing Then objCtrl1.CancelData()
        If Not objCtrl2 Is Nothing Then objCtrl2.CancelData()
        If Not objCtrl3 Is Nothing Then objCtrl3.CancelData()
        If Not objCtrl4 Is Nothing Then objCtrl4.CancelData()
        If objCtrl7 IsNot Nothing Then objCtrl7.CancelData() '新增暫付款控制項
    End Sub

    '按下儲存時要做的事情
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' Validates and saves according to the status. On failure ("N"), each control is put back
        ' into editing state and the status stays, so the user keeps the input. On success, the
        ' saved keys are stored so PreRender can select the record.
        Dim strChk2 As String

        DisableGrid1LinkBtn()
        strChk2 = CheckAllInputData() '輸入資料檢查
        If strChk2 = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then

                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()
                    If objCtrl7 IsNot Nothing Then objCtrl7.BtnAddStatus() '新增暫付款控制項
                    Exit Sub
                Else
                    strAddAcmYear = intDefYear
                    ' The acmNo text in the tooltip is converted to Integer on assignment.
                    strAddAcmNo = TBAcmWordNum.ToolTip
                    strAddAcmNo1 = objCtrl1.GetAcmNo1Val
                    strLoadAddMe = TBAcmWordNum.Text
                    ' Clears objCtrl4's cached outlay data after a successful edit.
                    objCtrl4.ClearVSOutlayDT(0)
                End If
            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()
                    If objCtrl7 IsNot Nothing Then objCtrl7.BtnAddStatus() '新增暫付款控制項
                    Exit Sub
                Else
                    strAddAcmYear = intDefYear
                    strAddAcmNo = TBAcmWordNum.ToolTip
                    strLoadAddMe = TBAcmWordNum.Text
                    ' Resets the page and selection; PreRender then moves to strAddAcmNo anyway.
                    ClearGrid1Index()
                End If
            End If

            ViewState("strWorkStatus") = "save"
            BindGrid1Data()
            BtnSaveStatus() '處理一些按鈕的Enable
        Else
            ToolsFun.WebMsgFun.Show(strChk2)
        End If
    End Sub

    '按下刪除時要做的事
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        ' Deletes the selected sub-record after the stage and power checks. If it was the only row
        ' on a later page, the grid steps back one page; for example, one row on page 3 leads to
        ' page 2.
        Dim strStageChk As String
        If DataGrid1.Items.Count > 0 Then
            strStageChk = DB.BaseSql.DAT.BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
            If strStageChk <> "OK" AndAlso strDefUserLevel > 2 Then
                ToolsFun.WebMsgFun.Show(strStageChk)
                Exit Sub
            End If
            If strchkPowerFlag = "1" Then
                Dim intPowerCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If intPowerCnt > 0 Then
                    ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            ViewState("strWorkStatus") = "Delete"

            ' UpdateDeleteData shows its own error message; the grid is rebound in either case.
            UpdateDeleteData() '資料刪除到資料庫

            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then DataGrid1.CurrentPageIndex -= 1
            BindGrid1Data() '綁定Grid1
            ViewState("strWorkStatus") = ""
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    '按下尋找時要做的事
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' Resets the filters: the first department and month, and the last pass-flag entry. The
        ' search dialog is opened in the browser by fnCallSearchDialog. The "search" status makes
        ' PreRender rebind and load the first row.
        DDLSortDep.SelectedIndex = 0
        DDLSortMonth.SelectedIndex = 0
        DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
    End Sub

    '按下列表時要做的事
    Private Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click

    End Sub

    ''' <summary>
    ''' Cell 0 of each row must contain the row's select LinkButton as its first control. The links
    ''' work only in browse states.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        For i As Integer = 0 To DataGrid1.Items.Count - 1
            If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
                CType(DataGrid1.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
            Else
                CType(DataGrid1.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
            End If
        Next
    End Sub

    '資料繫結與顯示
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' Only assigns the data source and sets BindFlag; PreRender binds. A parEMonth of 0 means
        ' the month in the month list is used.
        Dim dtTable As DataTable

        If strLoadSortDepFlag = 0 Then
            dtTable = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), DDLSortDep.SelectedValue, , parField, parWhereTxt, parOrderTxt)
        Else
            dtTable = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), , DDLSortDep.SelectedValue, parField, parWhereTxt, parOrderTxt)
        End If

        DataGrid1.DataSource = dtTable
        BindFlag = True
    End Sub

    '載入動支單主檔資料
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' Builds extra WHERE text for GetAllActMainDT, in order: owner or team scope, kid number,
        ' per-mode approval filters, parWhereTxt and the dialog's TBFindSql, form name, an OR for
        ' the just-saved record, then bgt kind and word number. It also writes the row count to
        ' LBRecordCnt.
        Dim dtTable As DataTable
        Dim SortWhereTxt As String = ""

        ' A word number from the query string overrides the filters: the month is cleared and the
        ' pass flag moves to its last entry. Modes "2" and "3" also drop the department filter.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = 0
            parEMonth = 0
            If strModFlag = "2" Or strModFlag = "3" Then
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
                DDLSortDep.SelectedIndex = -1
            End If
        End If
        ' With HisListFlag 9, the grid shows only records whose employee number is the user's.
        ' When the user has no number, it matches the work user by name instead.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                SortWhereTxt &= " And M.acmEmpNo='" & strDefUserNo & "'"
            Else
                SortWhereTxt &= " And M.acmWorkUserNo='" & strDefUserName & "'"
            End If
        End If
        SortWhereTxt &= " And IsNull(M.acmKidNum, '') ='" & strDefKidNum & "'" & vbCrLf
        ' With HisListFlag 2, the grid is limited to the user's team.
        If intHisListFlag = 2 Then SortWhereTxt &= " And M.acmTeaCode='" & strDefTeamNo & "'"
        Select Case strModFlag
            Case "2"
                ' ShowNotUnitPass "0" hides records that have not passed unit approval.
                If strShowNotUnitPass = "0" Then SortWhereTxt &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                If DDLSortPassFlag.SelectedValue <> "" Then SortWhereTxt &= " And IsNull(M1.acmPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
            Case "3"
                If strShowNotUnitPass = "0" Then SortWhereTxt &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                ' Compares the smallest acmProdAssFlag among the record's product rows, so "1"
                ' matches only when every product row is "1"; for example, flags "1" and "0" give
                ' a minimum of "0".
                If DDLSortPassFlag.SelectedValue <> "" Then SortWhereTxt &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)=M.acmWorkUnitNo ),'0')='" & DDLSortPassFlag.SelectedValue & "'"
            Case "5"
                If DDLSortPassFlag.SelectedValue <> "" Then SortWhereTxt &= " And IsNull(M1.acmUnitPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
            Case Else
                If strShowNotUnitPass = "0" Then SortWhereTxt &= " And IsNull(M1.acmUnitPassFlag,'0')='1' "
                If DDLSortPassFlag.SelectedValue <> "" Then
                    If strSortPassStage = "2" Then
                        SortWhereTxt &= " And IsNull(M1.acmPassFlag,'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    ElseIf strSortPassStage = "3" Then
                        SortWhereTxt &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo And IsNull(MA.assWorkUnitNo, M1D.acmWorkUnitNo)=M1D.acmWorkUnitNo ),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    Else
                        ' The default stage filters on the smallest unit-pass flag across the
                        ' record's actMain1 rows for this kid number.
                        SortWhereTxt &= " And IsNull((Select Min(IsNull(M1D.acmUnitPassFlag,'0')) From actMain1 M1D Where M1D.acmYear = M.acmYear And M1D.acmNo=M.acmNo And IsNull(M1D.acmKidNum, '" & strDefKidNum & "')='" & strDefKidNum & "' And IsNull(MA.assWorkUnitNo, M1D.acmWorkUnitNo)=M1D.acmWorkUnitNo),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    End If
                End If
        End Select

        ' TBFindSql's value comes from the search dialog and is appended as given.
        SortWhereTxt &= parWhereTxt & TBFindSql.Value

        If strFormNameFlag = "1" Then
            SortWhereTxt &= " And ISNULL(M.acmFormName,'') = '' "
        End If

        ' Wraps the filters as "And (1=1 <filters> Or (word = saved word And department =
        ' selected))", so the just-saved record appears even when the filters exclude it. Single
        ' quotes in the word number are doubled.
        If strLoadAddMe <> "" Then '剛新增的資料要能撈到
            If strLoadSortDepFlag = 0 Then
                SortWhereTxt = " And (1=1" & SortWhereTxt & " Or ( M.acmWordNum='" & strLoadAddMe.Replace("'", "''") & "' And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)='" & DDLSortDep.SelectedValue & "' ) )" & vbCrLf
            Else
                SortWhereTxt = " And (1=1" & SortWhereTxt & " Or ( M.acmWordNum='" & strLoadAddMe.Replace("'", "''") & "' And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)='" & DDLSortDep.SelectedValue & "' ) )" & vbCrLf
            End If
        End If

        If strDefBgtKind <> "" Then SortWhereTxt &= " And IsNull(M.acmBgtKind,'0')='" & strDefBgtKind & "'" & vbCrLf
        If strAcmWordNum <> "" Then
            SortWhereTxt &= " And M.acmWordNum='" & strAcmWordNum.Replace("'", "''") & "'"
        End If
        dtTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, Nothing, 0, parAcmNo, parAcmWordNum, "1", parSMonth, DDLSortMonth.SelectedValue, , parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, parField, SortWhereTxt, parOrderTxt, 1, strDefBaseKidNum, , "1", "1")
        ' Shows the row count with thousands separators, for example 1234 as "1,234".
        LBRecordCnt.Text = Format(dtTable.Rows.Count, "#,0")
        Return dtTable
    End Function


    Private Sub DataGrid1_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then '控制分頁
            ' Spreads the pager cell across 10 columns.
            CType(e.Item.Controls(0), System.Web.UI.WebControls.TableCell).Attributes.Add("colspan", 10)
        End If
    End Sub

    ' -------------- DataGrid1 單元資料繫結時所要執行的函數
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Column 3 holds a date, converted for display through WDateToCDate.
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' During add, edit or search, a click on another row is undone by restoring the index
        ' remembered by GetCurrentIndex.
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub

    '換頁時所要做的事
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Changing pages is ignored during add, edit and search, so the edited record stays on
        ' screen.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex '設定要換的頁數
            BindGrid1Data()
        End If
    End Sub

    ''' <summary>
    ''' Remembers the page and row, so DataGrid1_SelectedIndexChanged can restore the row while
    ''' editing.
    ''' </summary>
    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Page 0 and no selection; CheckGrid1IndexValide later turns -1 into 0.
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ' 階段防呆
    Private Function VerifyRule01(acmYear As Short, acmNo As Integer)
        Dim sqlScript As New TM.Controller.SQLScript("檢查是否有決標或報支階段且再簽次號不為 0 的資料，若有即不可進行再簽")
        sqlScript.SQL = "SELECT ISNULL(SUM(CNT),0) FROM ("
        ' 廠商保證金登錄檔 actVisa2 決標
        sqlScript.SQL = vbTab & "("
        sqlScript.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        sqlScript.SQL = vbTab & "FROM actVisa2"
        sqlScript.SQL = vbTab & "WHERE acmNo1=0"
        sqlScript.SQL = vbTab & "AND acmYear=@acmYear"
        sqlScript.SQL = vbTab & "AND acmNo=@acmNo"
        sqlScript.SQL = vbTab & ")"
        sqlScript.SQL = "UNION ALL"
        ' 實付保證金 actPayVisa 報支
        sqlScript.SQL = vbTab & "("
        sqlScript.SQL = vbTab & "SELECT COUNT(*) AS 'CNT'"
        sqlScript.SQL = vbTab & "FROM actPayVisa"
        sqlScript.SQL = vbTab & "WHERE acmNo1=0"
        sqlScript.SQL = vbTab & "AND acmYear=@acmYear"
        sqlScript.SQL = vbTab & "AND acmNo=@acmNo"
        sqlScript.SQL = vbTab & ")"
        sqlScript.SQL = ")tb"

        ' Year and number are sent as the @acmYear and @acmNo parameters, not joined into the SQL
        ' text.
        Dim sqlParam As New TM.Controller.DBParam
        sqlParam.Add("@acmYear", acmYear)
        sqlParam.Add("@acmNo", acmNo)

        Dim dt As DataTable = TM.Controller.CtrlDB.ExecQuery(sqlScript, sqlParam)

        ' ISNULL(SUM(...),0) always yields one row with a number, 0 when nothing matches.
        If Integer.Parse(dt.Rows(0).Item(0).ToString) > 0 Then
            Return False
        End If

        Return True

    End Function

    ' 資料檢查
    Private Function CheckAllInputData()
        ' Reads the product and visa totals, then sets objCtrl1's record money to objCtrl4's visa
        ' total when they differ. For example, a main total of 1000 and a visa total of 1200 set
        ' the main total to 1200. "OK" lets BtnSave_Click continue.
        Dim strAlert As String
        Dim bolFlag As Boolean = False
        Dim dblAcmProdMoney, dblActVisaMoney, dblAcmMoney As Double

        dblAcmProdMoney = 0
        dblActVisaMoney = 0
        dblAcmMoney = 0
        If objCtrl3 IsNot Nothing Then
            dblAcmProdMoney = Val(objCtrl3.GetProdTotalMoney & "") '取得產品之總價
        End If
        If objCtrl4 IsNot Nothing Then
            dblActVisaMoney = Val(objCtrl4.GetAllActVisaMoney & "") '取得動支補助之總價
        End If
        If objCtrl1 IsNot Nothing Then
            dblAcmMoney = Val(objCtrl1.GetAcmMoney & "")
        End If


        If Not objCtrl1.GetAcmMoney = objCtrl4.GetAllActVisaMoney Then

            objCtrl1.setAcmMoney = objCtrl4.GetAllActVisaMoney
        End If

        If strAlert = "" Then Return "OK"
        Return strAlert
    End Function

    '資料刪除到資料庫
    Private Function UpdateDeleteData() As String
        ' Runs every delete on one connection and transaction: each control's DeleteData, then the
        ' auto-bid and automatic temporary payment rows, then the payment control. An exception
        ' shows its message and returns "N"; closing the connection in Finally rolls back an
        ' uncommitted SqlClient transaction.
        Dim cn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        cn.Open()
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Dim Task As SqlTransaction = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = Task
        Dim objCtrl As CheckBox
        Dim intAutoPayNo, intAcmNo1 As Integer

        Try
            If Not objCtrl1 Is Nothing Then objCtrl1.DeleteData(, Task)
            If Not objCtrl2 Is Nothing Then objCtrl2.DeleteData(, Task)
            If Not objCtrl3 Is Nothing Then objCtrl3.DeleteData(, Task)
            If Not objCtrl4 Is Nothing Then objCtrl4.DeleteData(, Task)

            Dim intBidCnt As Integer = 0
            '刪除自動決標資料
            objCtrl = FindControl("CBAutoBid")
            If objCtrl IsNot Nothing Then
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, cmd, Task, cn)
                intBidCnt = 1
            End If

            intAcmNo1 = objCtrl1.GetAcmNo1Val
            '刪除自動暫付款資料
            objCtrl = FindControl("CBAutoTempPay")
            If objCtrl IsNot Nothing Then
                ' Looks up the existing automatic payment number; when none exists, GetNewPayNoVal
                ' supplies one before the delete.
                intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, cmd, Task, cn)
                If intAutoPayNo = 0 Then
                    intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, cmd, Task, cn)
                End If
                '刪除自動暫付款
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1, intAutoPayNo, cmd, Task, cn)
            End If

            ' The payment control deletes under the same payment number and acmNo1, inside the
            ' same transaction.
            If objCtrl7 IsNot Nothing Then '刪除暫付款
                With objCtrl7
                    .intCtrlAcpPayNo = intAutoPayNo
                    .intCtrlAcmNo1 = intAcmNo1
                    .DeleteData(, Task)
                End With
            End If


            Task.Commit()
            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function
    '資料更新到資料庫 Edit
    Private Function UpdateEditData() As String
        ' Saves an edit in one transaction, in this order: main record, then product controls
        ' unless CBDocFlag is checked, then visa, the department money check, auto-bid
        ' replacement, automatic temporary payment replacement and the payment control. After the
        ' commit, it runs the approval for the current mode and the ready flags.
        Dim cn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim cmd As SqlCommand
        Dim Task As SqlTransaction
        Dim objCtrl As CheckBox
        Dim intAutoPayNo, intAcmNo1 As Integer

        cn.Open()
        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Task = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = Task

        Try
            Try
                If Not objCtrl1 Is Nothing Then objCtrl1.SaveData(, Task)
            Catch ex As Exception
                objCtrl3.SaveGrid2Data()
                objCtrl4.SaveGrid2Data()
                Throw ex
            End Try
            ' A checked CBDocFlag skips saving the product controls.
            If Not CBDocFlag.Checked Then
                Try

                    If Not objCtrl2 Is Nothing Then objCtrl2.SaveData(, Task)
                Catch ex As Exception
                    objCtrl3.SaveGrid2Data()
                    objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try

                Try
                    If Not objCtrl3 Is Nothing Then objCtrl3.SaveData(, Task)
                Catch ex As Exception
                    objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try
            End If
            If Not objCtrl4 Is Nothing Then objCtrl4.SaveData(, Task)

            DB.BaseSql.DAT.BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, cn, cmd, Task)

            Dim intBidCnt As Integer = 0
            objCtrl = FindControl("CBAutoBid")
            If objCtrl IsNot Nothing Then
                ' Auto-bid data is deleted first and saved again only if the box is checked.
                ' intBidCnt = 1 tells the temporary payment that an auto-bid exists.
                DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, cmd, Task, cn)
                If objCtrl.Checked Then
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, cmd, Task, cn) '自動決標
                    intBidCnt = 1
                End If
            End If

            intAutoPayNo = 0
            intAcmNo1 = objCtrl1.GetAcmNo1Val
            objCtrl = FindControl("CBAutoTempPay")
            If objCtrl IsNot Nothing Then
                ' The existing payment number is reused; only when it is 0 does GetNewPayNoVal
                ' supply a new one. With the box unchecked, the payment control gets 0.
                intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, cmd, Task, cn)
                DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1, intAutoPayNo, cmd, Task, cn)
                If objCtrl.Checked Then
                    If intAutoPayNo = 0 Then '都沒有核銷資料，要重新讀取號次
                        intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, cmd, Task, cn)
                    End If
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, intBidCnt, IIf(intBidCnt > 0, 1, 0), intAutoPayNo, cmd, Task, cn) '自動暫付款
                Else
                    intAutoPayNo = 0
                End If
            End If


            If objCtrl7 IsNot Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intAutoPayNo
                    .intCtrlAcmNo1 = intAcmNo1
                    .SaveData(, Task)
                End With
            End If
            ' Committed before the approval step. AccPassProcess, SecPassProcess and
            ' DepPassProcess use their own connections, so a failure there does not undo this
            ' save.
            Task.Commit()
            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "3" Then
                SecPassProcess()
            ElseIf strModFlag = "5" Then
                DepPassProcess()
            End If

            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            ' Before reporting the error, objCtrl4 keeps its list input through SaveList1Data.
            objCtrl4.SaveList1Data()
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function
    '資料更新到資料庫 Add
    Private Function UpdateAddData()
        Dim cn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim objCtrl As CheckBox
        Dim cmd As SqlCommand
        Dim Task As SqlTransaction
        Dim intAutoPayNo, intAcmNo1 As Integer

        cn.Open()
        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Task = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = Task

        Try


            Try
                If Not objCtrl1 Is Nothing Then objCtrl1.SaveData(, Task)
            Catch ex As Exception
                If Not objCtrl3 Is Nothing Then objCtrl3.SaveGrid2Data()
                If Not objCtrl4 Is Nothing Then objCtrl4.SaveGrid2Data()
                Throw ex
            End Try

            ' These deletes run even when CBDocFlag is checked, so a record with the doc flag ends
            ' up without product rows.
            If Not objCtrl2 Is Nothing Then objCtrl2.DeleteData(, Task)
            If Not objCtrl3 Is Nothing Then objCtrl3.DeleteData(, Task)
            If Not CBDocFlag.Checked Then
                Try
                    If Not objCtrl2 Is Nothing Then objCtrl2.SaveData(, Task)
                Catch ex As Exception
                    If Not objCtrl3 Is Nothing Then objCtrl3.SaveGrid2Data()
                    If Not objCtrl4 Is Nothing Then objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try

                Try
                    If Not objCtrl3 Is Nothing Then objCtrl3.SaveData(, Task)
                Catch ex As Exception
                    If Not objCtrl4 Is Nothing Then objCtrl4.SaveGrid2Data()
                    Throw ex
                End Try
            End If

            If Not objCtrl4 Is Nothing Then objCtrl4.SaveData(, Task)
            DB.BaseSql.DAT.BasicActFun.ChkWorkDepMoney(intDefYear, TBAcmWordNum.Text, objCtrl1.GetAcmWorkUnitNo, cn, cmd, Task)

            Dim intBidCnt As Integer = 0
            objCtrl = FindControl("CBAutoBid")
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then '自動決標
                    DB.BaseSql.DAT.BaseBidMDL.SaveAutoBidData(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, cmd, Task, cn)
                    intBidCnt = 1
                End If
            End If

            intAcmNo1 = objCtrl1.GetAcmNo1Val
            objCtrl = FindControl("CBAutoTempPay")
            intAutoPayNo = 0
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then
                    intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, cmd, Task, cn)
                    DB.BaseSql.DAT.BasePayMDL.SaveAutoTempPay(intDefYear, Trim(TBAcmWordNum.ToolTip), objCtrl1.GetAcmNo1Val, intBidCnt, IIf(intBidCnt > 0, 1, 0), intAutoPayNo, cmd, Task, cn) '自動暫付款
                End If
            End If

            If objCtrl7 IsNot Nothing Then
                With objCtrl7
                    .intCtrlAcpPayNo = intAutoPayNo
                    .intCtrlAcmNo1 = intAcmNo1
                    .SaveData(, Task)
                End With
            End If
            Task.Commit()
            If strModFlag = "2" Then
                AccPassProcess()
            ElseIf strModFlag = "3" Then
                SecPassProcess()
            ElseIf strModFlag = "5" Then
                DepPassProcess()
            End If

            UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            objCtrl4.SaveList1Data()
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Accepts "W" or "W-n". ChkSearchAcmWordNumM1 returns "OK" and fills the department, month and
    ''' pass flag through its ByRef arguments, so the record is visible under those filters. For
    ''' "W-3", the department becomes sub-record 3's work unit and intFindAcmNo1 becomes 3.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        Dim strSortDep, strSortPassFlag, strResult, strFindAcmWorkUnitNo As String
        Dim intSortMonth As Integer

        If TBSearchSql.Text <> "" Then

            strSortDep = ""
            strSortPassFlag = ""
            intSortMonth = 0
            strResult = DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM1(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, strDefBaseKidNum, strLoadSortDepFlag, strShowNotUnitPass, strSortDep, intSortMonth, strSortPassFlag)
            If strResult = "OK" Then
                ' IndexOf > 0 requires a dash after at least one character; a leading dash is
                ' treated as a plain word number.
                If TBSearchSql.Text.IndexOf("-") > 0 Then
                    strFindAcmWorkUnitNo = DB.ActComFun.DAT.CoreFun.GetM1AcmWorkUnitNoData(intDefYear, Trim(TBSearchSql.Text))
                    If strFindAcmWorkUnitNo & "" <> "" Then
                        strSortDep = strFindAcmWorkUnitNo
                    End If
                    intFindAcmNo1 = Val(Trim(TBSearchSql.Text).Split("-")(1) & "")
                End If
                TBFindSql.Value = ""

                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strSortDep & "")
                DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, intSortMonth)
                DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortPassFlag.Items, strSortPassFlag)
                BtnSaveStatus()
                MoveToCurrentData(, Trim(TBSearchSql.Text), TBFindSql.Value)
            Else
                ToolsFun.WebMsgFun.Show(strResult)
            End If
        End If
        ' The prompt text is put back after every search, so typing any real value raises
        ' TextChanged again.
        TBSearchSql.Text = "尋找動支編號"

    End Sub
    ''' <summary>
    ''' Any filter change goes back to page 0, returns to browse state and rebinds with the new
    ''' filter.
    ''' </summary>
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        ClearGrid1Index()
        BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        ClearGrid1Index()
        BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
    End Sub


    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged

        ClearGrid1Index()
        BtnSaveStatus()
        BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)

    End Sub

    '會計室簽章
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        ' Acts only in browse state, and only when this checkbox caused the postback according to
        ' __EVENTTARGET. CheckedChanged can also fire on other postbacks when the posted state
        ' differs from the saved state.
        Dim strStageChk As String

        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then

                strStageChk = DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(intDefYear, TBAcmWordNum.ToolTip, TBAcmWordNum.Text, objCtrl1.GetAcmNo1Val)
                ' A non-zero status means payment data is already approved, so the accounting
                ' approval is left as it is.
                If Val(strStageChk & "") = 0 Then
                    AccPassProcess()
                    UpdateAcmReadyFlag()
                Else
                    ToolsFun.WebMsgFun.Show("本筆資料已有核銷資料被會計室審核，無法取消審核。")
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the accounting approval in one transaction. Checking it also checks unit and
    ''' secretary approval; unchecking removes those only when they were proxy approvals. A
    ''' ChkStageData message is shown, but processing continues.
    ''' </summary>
    Private Sub AccPassProcess()
        Dim strStageChk As String
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim Task As SqlTransaction
        Dim intAcmNo1 As Integer
        Dim objCtrl As CheckBox

        strStageChk = DB.BaseSql.DAT.BaseFun.ChkStageData(intDefYear, TBAcmWordNum.ToolTip, 2, objCtrl1.GetAcmNo1Val)
        If strStageChk <> "OK" Then
            ToolsFun.WebMsgFun.Show(strStageChk)
        End If

        cn = ToolsFun.MsDbFun.NewConn()
        cn.Open()
        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Task = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = Task
        Try
            Dim strUnitPassDate As String = ""
            Dim strUnitPassUserName As String = ""
            Dim strPassFlag As String = ""
            Dim strPassUserName As String = strLoginUserName
            Dim strPassDate As String = ""
            Dim intAutoPayNo As Integer
            Dim objTextBox As TextBox
            If CBAccPassFlag.Checked Then
                objTextBox = FindControl("TBAcmPassDate")
                If Trim(objTextBox.Text) <> "" Then
                    ' The pass date comes from TBAcmPassDate; when that is blank or unparsable,
                    ' today's date is used.
                    strPassDate = ToolsFun.WebDateFun.StrToDate(objTextBox.Text) & ""
                End If

                If strPassDate = "" Then
                    strPassDate = Date.Today.Date
                End If
                CBAcmUnitPassFlag.Checked = True
                CBSecrearyFlag.Checked = True

            Else
                strPassDate = ""
                strPassFlag = ""
                strPassUserName = ""

                Dim objCtrlCBSecrearyFlag As CheckBox = FindControl("CBSecrearyFlag")
                If Not objCtrlCBSecrearyFlag Is Nothing AndAlso objCtrlCBSecrearyFlag.Visible Then
                    ' "-(代)" in a tooltip marks a proxy approval written by this page, for example
                    ' "A-(代)｜T". Only proxy approvals are undone. When the secretary box is
                    ' visible, the unit approval is undone only together with a proxy secretary
                    ' approval.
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

            Dim intAcmNo As Integer = 0
            Dim intAutoTmpPayFlag As Integer = 0
            intAcmNo1 = objCtrl1.GetAcmNo1Val()

            ' An empty tooltip, or one holding only the separator, means no approver is recorded.
            ' The approval is then written in the login user's name with the "-(代)" proxy suffix.
            If CBSecrearyFlag.ToolTip.Replace("｜", "") = "" Then
                '更新秘書審核註記
                DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), intAcmNo1, IIf(CBSecrearyFlag.Checked, "1", "0"), strLoginUserName & "-(代)", , , , cn, cmd, Task)
            End If

            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '更新機關審核註記
                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName & "-(代)", , intAcmNo1, , , cn, cmd, Task)
            End If

            '更新會計室審核註記
            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, , intAcmNo1, , , cn, cmd, Task)
            ' Once approval data is written, the e-payment option can no longer be changed.
            objCtrl = FindControl("CBEPayment")
            If objCtrl IsNot Nothing Then
                objCtrl.Enabled = False
            End If
            objCtrl = FindControl("CBAutoBid")
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then
                    '更新會計室審核註記

                    DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAccPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, , intAcmNo1, , , cn, cmd, Task)
                    intAutoTmpPayFlag = 1
                End If
            End If

            objCtrl = FindControl("CBAutoTempPay")
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then
                    ' With automatic temporary payment, the approval is written to that payment
                    ' row in actPay, found by its payment number.
                    intAutoPayNo = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, cmd, Task, cn)
                    DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), intDefYear, intAutoPayNo, IIf(CBAccPassFlag.Checked, "1", "0"), strPassDate, -1, 0, Nothing, strLoginUserName, intAcmNo1, 0, cn, cmd, Task)
                End If
            End If
            Task.Commit()
        Catch ex As Exception
            Task.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Task.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    '秘書Pass
    Protected Sub CBSecrearyFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBSecrearyFlag.CheckedChanged

        ' Same guard as CBAccPassFlag_CheckedChanged: browse state only, and only when this box is
        ' the postback target.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBSecrearyFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBSecrearyFlag.UniqueID Then
                SecPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the secretary approval in one transaction. The date is objCtrl2's quote date, or
    ''' today when objCtrl2 is absent or its date does not parse. Checking also checks the unit
    ''' approval; unchecking removes a proxy unit approval.
    ''' </summary>
    Private Sub SetSecPass()
        Dim strQuotDate As String
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim Task As SqlTransaction
        Dim intAcmNo1 As Integer

        cn = ToolsFun.MsDbFun.NewConn()
        cn.Open()
        cmd = cn.CreateCommand()
        cmd.CommandType = CommandType.Text
        Task = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = Task
        Try
            If objCtrl2 IsNot Nothing Then strQuotDate = objCtrl2.GetAcmQuotDate
            If strQuotDate = "" Then
                strQuotDate = Date.Today.Date
            Else
                strQuotDate = ToolsFun.WebDateFun.StrToDate(strQuotDate) & ""
                If strQuotDate = "" Then
                    strQuotDate = Date.Today.Date
                End If
            End If
            If CBSecrearyFlag.Checked Then
                CBAcmUnitPassFlag.Checked = True
            Else
                If CBAcmUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    CBAcmUnitPassFlag.ToolTip = ""
                    CBAcmUnitPassFlag.Checked = False
                End If

            End If


            intAcmNo1 = objCtrl1.GetAcmNo1Val()
            Dim intAutoTmpPayFlag As Integer = 0

            ' Unit approval is written, as a proxy, only when no unit approver is recorded.
            ' actMain2 and actPay are updated only in that case as well.
            If CBAcmUnitPassFlag.ToolTip.Replace("｜", "") = "" Then
                '更新機關審核註記
                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strQuotDate, strLoginUserName & "-(代)", , objCtrl1.GetAcmNo1Val(), , , cn, cmd, Task)

                Dim objCtrl As CheckBox = FindControl("CBEPayment")
                If objCtrl IsNot Nothing Then
                    objCtrl.Enabled = False
                End If

                objCtrl = FindControl("CBAutoBid")
                If objCtrl IsNot Nothing Then
                    If objCtrl.Checked Then
                        '更新機關審核註記
                        DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strQuotDate, strLoginUserName & "-(代)", , objCtrl1.GetAcmNo1Val(), , , cn, cmd, Task)
                        intAutoTmpPayFlag = 1
                    End If
                End If
                objCtrl = FindControl("CBAutoTempPay")
                If objCtrl IsNot Nothing Then
                    If objCtrl.Checked Then
                        Dim intAutoPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, cmd, Task, cn)
                        ' intAutoTmpPayFlag is 1 when auto-bid is checked, which tells the payment
                        ' update that an auto-bid exists.
                        DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strQuotDate, strLoginUserName & "-(代)", , intAcmNo1, intAutoTmpPayFlag, intDefYear, intAutoPayNo, , , cn, cmd, Task)
                    End If
                End If
            End If

            '秘書審核
            DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(TBAcmWordNum.ToolTip), intAcmNo1, IIf(CBSecrearyFlag.Checked, "1", "0"), strLoginUserName, , , , cn, cmd, Task)

            Task.Commit()
        Catch ex As Exception
            Task.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Task.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    Private Sub SecPassProcess()
        SetSecPass()

    End Sub
    ''' <summary>
    ''' Handles CBAcmUnitPassFlag in spite of its name, with the same guard as the other approval
    ''' boxes.
    ''' </summary>
    Protected Sub CBDepPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcmUnitPassFlag.CheckedChanged

        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAcmUnitPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAcmUnitPassFlag.UniqueID Then
                DepPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the unit approval under the login user's name. cn, cmd and Task are passed to
    ''' CheckConnection, and the code below uses them as an open connection and transaction.
    ''' </summary>
    Private Sub DepPassProcess()
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim Task As SqlTransaction
        Dim intAcmNo1 As Integer

        Dim bolCn As Boolean = MyDBTools.DBSQLTool.CheckConnection(cmd, Task, cn)
        Try
            intAcmNo1 = objCtrl1.GetAcmNo1Val()
            Dim intAutoTmpPayFlag As Integer = 0
            '更新機關審核註記
            Dim strPassDate As String = ""
            ' strPassDate starts empty, so checking always gives today's date and unchecking
            ' clears the date.
            If CBAcmUnitPassFlag.Checked Then
                If strPassDate = "" Then
                    strPassDate = Date.Today.Date
                End If
            Else
                strPassDate = ""
            End If
            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain1", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, , objCtrl1.GetAcmNo1Val(), , , cn, cmd, Task)

            Dim objCtrl As CheckBox = FindControl("CBEPayment")
            If objCtrl IsNot Nothing Then
                objCtrl.Enabled = False
            End If

            objCtrl = FindControl("CBAutoBid")
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then
                    '更新機關審核註記
                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag("actMain2", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, , objCtrl1.GetAcmNo1Val(), , , cn, cmd, Task)
                    intAutoTmpPayFlag = 1
                End If
            End If
            objCtrl = FindControl("CBAutoTempPay")
            If objCtrl IsNot Nothing Then
                If objCtrl.Checked Then
                    Dim intAutoPayNo As Integer = DB.BaseSql.DAT.BasePayVal.GetAutoTmpPayNoVal(intDefYear, Trim(TBAcmWordNum.ToolTip), intDefYear, intAcmNo1, cmd, Task, cn)
                    DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(TBAcmWordNum.ToolTip), IIf(CBAcmUnitPassFlag.Checked, "1", "0"), strPassDate, strLoginUserName, , intAcmNo1, intAutoTmpPayFlag, intDefYear, intAutoPayNo, , , cn, cmd, Task)
                End If
            End If

            Task.Commit()
        Catch ex As Exception
            Task.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Task.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Runs outside the save and approval transactions, after each of them, to refresh the ready
    ''' flags for the current acmNo and acmNo1.
    ''' </summary>
    Private Sub UpdateAcmReadyFlag()
        Dim intAcmNo1 As Integer

        intAcmNo1 = objCtrl1.GetAcmNo1Val
        DB.BaseSql.DAT.BaseAct.UpdateActReadyFlag("actMain1Stage", "actMain1", intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1)
        DB.BaseSql.DAT.BaseAct.UpdateAutoSaveDataReadyFlag(intDefYear, Trim(TBAcmWordNum.ToolTip), intAcmNo1)
    End Sub

    ''' <summary>
    ''' Handler for objCtrl2's GetAcmProdFac event. It copies the factor, money and quantity values
    ''' from objCtrl3 into objCtrl2; Val turns blank money values into 0. objCtrl2 is not tested for
    ''' Nothing, since only objCtrl2 raises this event.
    ''' </summary>
    Private Sub SetAllAcmProdFac()

        If objCtrl3 Is Nothing Then Exit Sub
        If objCtrl1 Is Nothing Then Exit Sub
        objCtrl2.strAcmProdFac1 = objCtrl3.GetAcmProdFac1
        objCtrl2.strAcmProdFac2 = objCtrl3.GetAcmProdFac2
        objCtrl2.strAcmProdFac3 = objCtrl3.GetAcmProdFac3
        objCtrl2.strAcmProdFac = objCtrl3.GetAcmProdFac
        objCtrl2.dblAcmProdMoney1 = Val(objCtrl3.GetAcmProdMoney1 & "")
        objCtrl2.dblAcmProdMoney2 = Val(objCtrl3.GetAcmProdMoney2 & "")
        objCtrl2.dblAcmProdMoney3 = Val(objCtrl3.GetAcmProdMoney3 & "")
        objCtrl2.dblAcmProdQty = objCtrl3.GetMaxProdQty

    End Sub

End Class
