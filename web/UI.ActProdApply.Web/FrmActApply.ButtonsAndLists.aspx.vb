' Sets up the page's user controls, drop-down lists, grid navigation and edit/delete button
' states. Page fields and ViewState("strWorkStatus") are copied into the user controls by
' SetAllCtrlVariable, and SetAllAcmProdFac copies product figures from objCtrl1 to objCtrl3.
' LoadDDLData fills the department lists from the current year and month, then calls
' LoadDDLStaffData, which for mode flags "2" and "3" reads the budget department from objCtrl2.
' MoveToCurrentData reloads the grid, finds a record, pages to it and shows it; GetCurrentData
' shows one record without rebinding the grid. CheckBtnFun then sets edit and delete from the user
' level, the selected row and the pass-flag check boxes, and applies the lock-date check last.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports DB.LSBAct.DAT
Imports DB.MenuSystem.DAT
Imports System.Data.OleDb
Imports Sys.BusinessLayer.Info
Imports ToolsFun
Imports DB.SystemData.DAT
Imports MyWebTools.ReportSetting
Imports MyWebTools.BaseWebFun
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ.BaseBiz
Imports DB.BasicData.DAT
Imports DB.AttItems.DAT
Imports MyExtensionsTools.UCWebFun
Imports BL.Act.WS
Imports BL.ActFun.Biz
Imports MyWebTools.WebJQuery
Imports BL.ActBudgetCheck.Biz
Imports DB.ActComFun.DAT
Imports MyClassLibrary
Imports MyCKEditor
Imports DB.DbSum.DAT

Partial Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These pass-flag check boxes are both read and changed by CheckBtnFun and CheckBtnFun2.
    ''' Turning AutoPostBack on there makes a later click post the page back at once.
    ''' </summary>
    Protected WithEvents CBAcmPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAcmUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSecrearyFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoBid As System.Web.UI.WebControls.CheckBox

    '需動態生成的控件
    Private intDefYear As Integer      '目前年度
    Private intDefMonth As Integer     '目前月份
    Public strDefKidNum As String    '此功能代號
    Public strModFlag As String    '明細+查詢狀態
    Private strDefUserNo As String    '預設選取之使用者帳號
    Private strDefUserName As String    '預設選取之使用者名稱
    Private strDefDepNo As String         '預設選取之使用者部門編號
    Private strDefUserLevel As String         '預設選取之使用者級別
    Private strLockDate As String         '鎖定日期
    ''' <summary>
    ''' objCtrl1 supplies the product figures that SetAllAcmProdFac copies into objCtrl3. The setup
    ''' methods check these controls for Nothing, but LoadDDLStaffData (modes "2"/"3") and
    ''' MoveToCurrentData use objCtrl2 directly, so those paths need it to be set.
    ''' </summary>
    Private objCtrl1 As AppCtrls.UCProdApply '產品資料控件
    Private objCtrl2 As UCActVisa     '可用數 控件
    Private objCtrl3 As AppCtrls.UCActMainProd    '本次提要 總產品數控件


    Private strMenuID As String    '選單代號

#Region "程式選項設定"

#Region "副程式-設定控件"

    Private Sub SetAllAcmProdFac()
        ' Both controls must exist, because values are only ever copied from objCtrl1 into
        ' objCtrl3.
        If Not objCtrl3 Is Nothing AndAlso Not objCtrl1 Is Nothing Then
            With objCtrl3
                .strAcmProdFac1 = objCtrl1.GetAcmProdFac1
                .strAcmProdFac2 = objCtrl1.GetAcmProdFac2
                .strAcmProdFac3 = objCtrl1.GetAcmProdFac3
                .strAcmProdFac = objCtrl1.GetAcmProdFac
                ' Appending "" turns a Nothing result into an empty string, so Val returns 0
                ' instead of failing. For example, "12.5" gives 12.5 and Nothing gives 0.
                .dblAcmProdMoney = Val(objCtrl1.GetAcmProdMoney & "")
                .dblAcmProdMoney1 = Val(objCtrl1.GetAcmProdMoney1 & "")
                .dblAcmProdMoney2 = Val(objCtrl1.GetAcmProdMoney2 & "")
                .dblAcmProdMoney3 = Val(objCtrl1.GetAcmProdMoney3 & "")
                .dblAcmProdQty = objCtrl1.GetMaxProdQty
            End With
        End If
    End Sub

    '設定user control的變數
    Private Sub SetAllCtrlVariable()
        '設定產品控件參數
        If Not objCtrl1 Is Nothing Then
            ' Every control gets the same work status and year, and gets the record number from
            ' TBAcmWordNum.ToolTip. An empty tooltip passes 0 through Val.
            With objCtrl1
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            End With
        End If

        '設定可用數控件
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)

                ' Only the objCtrl2 block also receives the function code, mode flag and user
                ' department, so that control's behaviour can depend on the mode and the
                ' department.
                .strCtrlAcmKidNum = strDefKidNum
                .strCtrlModFlag = strModFlag
                .strCtrlBgtDepNo = strDefDepNo
            End With
        End If

        '主系統 設定 控件參數
        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        '設定附件控件參數-文書處理
        If Not objCtrl4 Is Nothing Then
            ' Sub-numbers are fixed at 0, so the attachment controls always refer to the main
            ' record only.
            With objCtrl4
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCode
            End With
        End If

        '設定附件控件參數-預算書
        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
            End With
        End If

        '設定附件控件參數-採購卷
        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0

            End With
        End If

        '設定附件控件參數-請購單
        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                ' This control also gets a payment key made from the current year with payment
                ' number 1 and sub-number 0, and a different code (strAtkCodeForTmpPay) from
                ' objCtrl4.
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If
    End Sub

#End Region

#Region "檢查資料庫"

    ''' <summary>
    ''' Keeps SelectedIndex inside the rows on the current page. With 5 items, an index of 7 becomes
    ''' 4 and -2 becomes 0. On an empty grid, an index of 0 or more becomes -1.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

#End Region

#Region "副程式-設定計算功能按紐"

    '設定資料內容控制項之狀態

    Private Sub CheckBtnFun()
        ' Page.FindControl returns Nothing when the box is not on the page. The flag string then
        ' stays unset, and an unset flag never equals "1" in the tests below.
        Dim objAutoBid As CheckBox = CType(Page.FindControl("CBAutoBid"), CheckBox)
        Dim strAutoBidValue As String

        If Not objAutoBid Is Nothing Then
            strAutoBidValue = IIf(objAutoBid.Checked = True, "1", "0")
        End If

        Dim objAutoTempPay As CheckBox = CType(Page.FindControl("CBAutoTempPay"), CheckBox)
        Dim strAutoTempPay As String
        If Not objAutoTempPay Is Nothing Then
            strAutoTempPay = IIf(objAutoTempPay.Checked = True, "1", "0")
        End If

        If strAutoBidValue = "1" OrElse strAutoTempPay = "1" Then
        End If

        If DataGrid1.Items.Count > 0 Then
            ' An empty level, or a level above 2 after VB's numeric conversion of the string,
            ' takes the restricted path. Levels 1 and 2 get add, edit and delete with no row
            ' checks. The empty test comes first, so "" never reaches the numeric comparison.
            If strDefUserLevel = "" OrElse strDefUserLevel > 2 Then
                '控制 刪除、修改功能
                If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                    ' Once any AP, BQ or temp count on the selected row is above zero and the unit
                    ' pass flag is still 0, edit and delete stay open only if auto bid is on with
                    ' a temp count of 0, or if auto temp pay is on. Otherwise both buttons and both
                    ' pass check boxes are turned off.
                    If (Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(CellDefine.AcmProdAPNum).Text) > 0 OrElse
                      Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(CellDefine.AcmProdBQNum).Text) > 0 OrElse
                        Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(CellDefine.AcmProdTmpNum).Text) > 0) AndAlso
                        Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(CellDefine.UnitPassFlag).Text) = 0 Then
                        ' For example, with auto bid on and a temp count of 0, edit and delete
                        ' stay open even when the AP or BQ count is above zero. Auto temp pay
                        ' alone is enough, whatever the counts.
                        If (strAutoBidValue = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(CellDefine.AcmProdTmpNum).Text) = 0) OrElse
                            strAutoTempPay = "1" Then
                            BtnDelete.Enabled = True           '刪除
                            BtnEdit.Enabled = True          '修改
                            CheckBtnFun2()
                        Else
                            BtnDelete.Enabled = False           '刪除
                            BtnEdit.Enabled = False          '修改
                            CBAccPassFlag.Enabled = False  '審核呈核
                            CBAcmUnitPassFlag.Enabled = False   '審核呈核
                        End If
                    Else
                        CheckBtnFun2()
                    End If
                Else
                    ' The selected index is outside the page's rows, so there is no record to act
                    ' on.
                    BtnEdit.Enabled = False                 '修改
                    BtnDelete.Enabled = False       '刪除
                End If
            Else
                BtnAdd.Enabled = True  '新增
                BtnEdit.Enabled = True          '修改
                BtnDelete.Enabled = True        '刪除

            End If
        Else
            ' An empty grid leaves nothing to edit or delete. Add is left in whatever state it
            ' already had.
            BtnEdit.Enabled = False                 '修改
            BtnDelete.Enabled = False       '刪除
        End If
        '鎖帳狀態下只能查詢
        CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)
    End Sub

    '設定資料內容控制項之狀態
    Private Sub CheckBtnFun2()
        ' Each mode flag locks editing once a pass flag from a later stage is checked, and opens
        ' only its own stage's check box. Mode "2" always opens edit and delete and enables the
        ' acc pass box. Mode "3" watches acc and acm, mode "5" also watches the secretary flag,
        ' and any other flag watches all four.
        Select Case strModFlag
            Case "2" '獨立使用填列
                BtnEdit.Enabled = True         '修改
                BtnDelete.Enabled = True        '刪除
                CBAccPassFlag.Enabled = True
                CBAccPassFlag.AutoPostBack = True
                CBAcmPassFlag.Enabled = False
            Case "3"    '與採購系統整合填列
                ' VB's Or evaluates both sides, but the sides are plain property reads, so the
                ' result is the same as OrElse.
                If CBAccPassFlag.Checked = True Or CBAcmPassFlag.Checked = True Then
                    CBSecrearyFlag.Enabled = False
                    BtnEdit.Enabled = False         '修改
                    BtnDelete.Enabled = False        '刪除
                Else
                    CBSecrearyFlag.Enabled = True
                    CBSecrearyFlag.AutoPostBack = True
                    BtnEdit.Enabled = True         '修改
                    BtnDelete.Enabled = True        '刪除
                End If
            Case "5"    '與零用金系統整合填列
                If CBAccPassFlag.Checked = True Or CBAcmPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Then
                    CBAcmUnitPassFlag.Enabled = False
                    BtnEdit.Enabled = False         '修改
                    BtnDelete.Enabled = False        '刪除
                Else
                    CBAcmUnitPassFlag.Enabled = True
                    CBAcmUnitPassFlag.AutoPostBack = True
                    BtnEdit.Enabled = True         '修改
                    BtnDelete.Enabled = True        '刪除
                End If
            Case Else
                If CBAccPassFlag.Checked = True Or CBAcmPassFlag.Checked = True Or CBSecrearyFlag.Checked = True Or CBAcmUnitPassFlag.Checked = True Then
                    BtnEdit.Enabled = False         '修改
                    BtnDelete.Enabled = False        '刪除
                Else
                    BtnEdit.Enabled = True         '修改
                    BtnDelete.Enabled = True        '刪除
                End If
        End Select
    End Sub
#End Region

#Region "副程式-載入DDL資料"

    Private Sub LoadDDLData()
        Dim ddlCtrl As DropDownList
        Dim objDT As DataTable
        Dim strStopDate As String

        ' Each lookup list is filled only if the control exists on the page, so a layout without
        ' one of these lists is skipped quietly.
        ddlCtrl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not ddlCtrl Is Nothing Then
            '取得單位資料
            objDT = DB.BasicData.DAT.codBaseItems.GetBaseItemsDT("01")
            '載入部門資料
            WebDDListFun.SetItems(ddlCtrl, objDT)
        End If

        ddlCtrl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not ddlCtrl Is Nothing Then
            '取得中心支出計劃代號資料
            objDT = DB.BasicData.DAT.codVisaKind.GetVisaKindDT(Nothing, Nothing, "1", Nothing, Nothing)
            '載入部門資料
            WebDDListFun.SetItems(ddlCtrl, objDT)
        End If

        ddlCtrl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not ddlCtrl Is Nothing Then
            '取得產品作法資料
            objDT = DB.BasicData.DAT.codProdMethod.GetProdMethodDT()
            '載入部門資料
            WebDDListFun.SetItems(ddlCtrl, objDT)
        End If

        ' The stop date comes from the current year and month and is passed to every department
        ' query. Departments are therefore filtered as of that period.
        strStopDate = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth)

        ' Modes "2" and "3" list all departments in both lists. Other modes can limit the
        ' work-department list to the user's own department, depending on strLoadWorkDepFlag.
        If strModFlag = "2" OrElse strModFlag = "3" Then
            ddlCtrl = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not ddlCtrl Is Nothing Then
                '取得所有部門
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                '載入部門資料
                WebDDListFun.SetItems(ddlCtrl, objDT, , , , True)
                ' A default department is selected only when adding. In other states the selection
                ' is left to the code that shows the record.
                If ViewState("strWorkStatus") = "add" Then
                    ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefDepNo)
                End If
            End If

            ddlCtrl = CType(FindControl("DDLWorkDep"), DropDownList)
            If Not ddlCtrl Is Nothing Then
                '取得所有部門
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                '載入部門資料
                WebDDListFun.SetItems(ddlCtrl, objDT, , , , True)
                If ViewState("strWorkStatus") = "add" Then
                    ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefDepNo)
                End If
            End If
        Else
            ddlCtrl = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not ddlCtrl Is Nothing Then
                '取得所有部門
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)
                '載入部門資料
                WebDDListFun.SetItems(ddlCtrl, objDT, , , , True)
                If ViewState("strWorkStatus") = "add" Then
                    ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefDepNo)
                End If
            End If
            If strLoadWorkDepFlag = "0" Then
                ddlCtrl = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not ddlCtrl Is Nothing Then
                    '取得構程內科室資料
                    objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , strStopDate)
                    '載入部門資料
                    WebDDListFun.SetItems(ddlCtrl, objDT, , , True, True)
                    If ViewState("strWorkStatus") = "add" Then
                        ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefDepNo)
                    End If
                End If
            Else
                ddlCtrl = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not ddlCtrl Is Nothing Then
                    '取得所有科室資料
                    objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strStopDate)

                    '載入部門資料
                    WebDDListFun.SetItems(ddlCtrl, objDT, , , True, True)
                    If ViewState("strWorkStatus") = "add" Then
                        ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefDepNo)
                    End If
                End If
            End If
            ' Automatic postback on the work-department list is turned off only for modes other
            ' than "2" and "3".
            DDLWorkDep.AutoPostBack = False

        End If

        ' The staff list is loaded last because in modes "2"/"3" it depends on objCtrl2's budget
        ' department rather than on these lists.
        LoadDDLStaffData()
    End Sub

    Private Sub LoadDDLStaffData()
        Dim ddlCtrl As DropDownList
        Dim objDT As DataTable
        Dim objLi As ListItem
        Dim txtTelno As TextBox
        Dim strBgtDepNo As String

        ddlCtrl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not ddlCtrl Is Nothing Then
            Select Case strModFlag
                ' Staff are filtered by objCtrl2's budget department in modes "2"/"3", but by the
                ' user's own department in mode "5". In add mode both preselect the current user
                ' and fill TBTel with that user's phone number.
                Case "2", "3"          '未指定第3碼為0時使用
                    '取得計劃代號
                    strBgtDepNo = objCtrl2.GetBgtDep
                    '取得所有人員資料
                    objDT = DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strBgtDepNo)
                    WebDDListFun.SetItems(ddlCtrl, objDT, , , True)
                    If ViewState("strWorkStatus") = "add" Then
                        ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefUserNo)
                        txtTelno = CType(FindControl("TBTel"), TextBox)
                        If Not txtTelno Is Nothing Then
                            txtTelno.Text = GetWorkUserTel(ddlCtrl.SelectedValue)
                        End If
                    End If
                Case "5"          '指定第3碼為0時使用
                    '取得所有人員資料
                    objDT = DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strDefDepNo)
                    WebDDListFun.SetItems(ddlCtrl, objDT, , , True)
                    If ViewState("strWorkStatus") = "add" Then
                        ddlCtrl.SelectedIndex = WebDDListFun.FindIdx(ddlCtrl.Items, strDefUserNo)
                        txtTelno = CType(FindControl("TBTel"), TextBox)
                        If Not txtTelno Is Nothing Then
                            txtTelno.Text = GetWorkUserTel(ddlCtrl.SelectedValue)
                        End If
                    End If
                ' In any other mode the list holds only the current user, shown as "number name",
                ' and the phone number is filled whatever the work status.
                Case Else
                    objLi = New ListItem
                    objLi.Text = strDefUserNo & " " & strDefUserName
                    objLi.Value = strDefUserNo
                    With ddlCtrl
                        .Items.Clear()
                        .Items.Add(objLi)
                    End With
                    txtTelno = CType(FindControl("TBTel"), TextBox)
                    If Not txtTelno Is Nothing Then
                        txtTelno.Text = GetWorkUserTel(ddlCtrl.SelectedValue)
                    End If
            End Select
        End If
    End Sub

#End Region

#Region "副程式 - Get OR Show Master Table"
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dtTmp As New DataTable
        ' Only year, function code, record number and word number vary here; every other filter is
        ' fixed. parWhereTxt and parOrderTxt are not passed on.
        dtTmp = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0, -1, Nothing, Nothing, Nothing, "0", Nothing, Nothing, Nothing, "1")

        With dtTmp
            ' Only the first returned row is shown. No match clears the detail fields through
            ' TxtClear(False).
            If .Rows.Count > 0 Then
                '顯示GridVIEW 上被選取的資料到 DetailsView1
                ShowGridSelectData(.Rows(0))
            Else
                TxtClear(False)
            End If
            .Dispose()
        End With
    End Sub

    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0)
        '載入主畫面GridView1 資料
        Dim dtTmp As New DataTable

        ' A month argument of 0 means "use the sort-month drop-down", so passing neither month
        ' limits the grid to that single month.
        If parSMonth = 0 Then parSMonth = CInt(DDLSortMonth.SelectedValue)
        If parEMonth = 0 Then parEMonth = CInt(DDLSortMonth.SelectedValue)

        ' The flag decides which LoadGrid1Data parameter gets the sort-department value: the fifth
        ' parameter when it is 0, otherwise the sixth. The stored order text always comes from
        ' TBOrderTxt.
        If CDbl(strLoadSortDepFlag) = 0 Then
            dtTmp = LoadGrid1Data(-1, , parSMonth, parEMonth, DDLSortDep.SelectedValue, , , parWhereTxt, TBOrderTxt.Value)
        Else
            dtTmp = LoadGrid1Data(-1, , parSMonth, parEMonth, , DDLSortDep.SelectedValue, , parWhereTxt, TBOrderTxt.Value)
        End If

        With dtTmp
            If .Rows.Count > 0 Then
                Dim i As Integer

                For i = 0 To .Rows.Count - 1
                    ' A record number above 0 takes priority; the word number is only used
                    ' otherwise. In VB, an empty string compares equal to Nothing, so "" counts as
                    ' no word number.
                    If parAcmNo > 0 Then
                        If .Rows(i).Item("acmYear") = intDefYear And .Rows(i).Item("acmNo") = parAcmNo Then
                            '進行控制 分頁跟選項 的 綁結
                            '指定GridView1 連結到 dtTmp 這個 DataTable
                            DataGrid1.DataSource = dtTmp
                            '設定DataGrid1 選取哪一筆( index 值 )
                            '與 dtTmp Datatable 無關
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            ' The row's position in the whole table sets the page and the row
                            ' within it. For example, with i = 23 and PageSize 10, this gives page
                            ' 2 and row 3.
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            '將 DataGrid1 綁結資料來源
                            DataGrid1.DataBind()
                            '將 DataGrid1 被選取到的資料顯示到細項 ( 上面 )
                            ShowGridSelectData(.Rows(i))

                            '設定附件控件參數
                            objCtrl2.SetDefAcmNo = .Rows(i).Item("acmNo")
                            ' Leaving at the first match skips the not-found message below, even
                            ' when the match is the last row.
                            Exit For
                        End If
                    ElseIf Not parAcmWordNum = Nothing Then
                        If .Rows(i).Item("acmWordNum") = parAcmWordNum Then
                            '進行控制 分頁跟選項 的 綁結
                            '指定GridView1 連結到 dtTmp 這個 DataTable
                            DataGrid1.DataSource = dtTmp
                            '設定DataGrid1 選取哪一筆( index 值 )
                            '與 dtTmp Datatable 無關
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            '將 DataGrid1 綁結資料來源
                            DataGrid1.DataBind()
                            '將 DataGrid1 被選取到的資料顯示到細項 ( 上面 )
                            ShowGridSelectData(.Rows(i))

                            '設定附件控件參數
                            objCtrl2.SetDefAcmNo = .Rows(i).Item("acmNo")
                            Exit For
                        End If
                    End If

                    ' This point is reached on the last row only when no row matched. When neither
                    ' key is given, the loop always ends here and shows the message.
                    If i = dtTmp.Rows.Count - 1 Then
                        WebMsgFun.Show("無法移動到該筆資料。")
                    End If
                Next
            Else
                ' An empty result shows the same message, and the grid keeps its previous binding.
                WebMsgFun.Show("無法移動到該筆資料。")
            End If
            .Dispose()
        End With

    End Sub
#End Region

#End Region

End Class
