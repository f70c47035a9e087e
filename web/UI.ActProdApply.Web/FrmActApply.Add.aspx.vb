' Sets up the toolbar and form state of the activity application page for browsing and for adding
' a record. BtnSaveStatus puts the page into a browsing state: Add, Edit, Delete and Search are
' on, and Save, Cancel and the detail fields are off. TxtClear empties the entry fields.
' BtnAdd_Click starts a blank record, and CopyAdd starts a copy of the record named in the query
' string. Both clear the form, take a new record number, preset the approval checkboxes by
' strModFlag and reset the attached sub-controls with that number, which is kept in
' TBAcmWordNum.ToolTip. Optional controls are found with FindControl and skipped when absent, so
' the same code serves layouts that leave some fields out.
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports ToolsFun
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.ActComFun.DAT
Imports UI.FlowWebService.Web
Imports BL.Act.WS
Imports DB.Base.BIZ
Imports BL.ActFun.Biz
Imports BL.ActBudgetCheck.Biz
Imports Sys.BusinessLayer.Info
Imports DB.LSBAct.DAT
Imports DB.DbSum.DAT

Imports MyDBTools
Imports MyClassLibrary


Imports MyWebTools
Imports MyExtensionsTools.StrTool
Imports MyExtensionsTools.CompareTool

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

#Region "主菜单"

#Region "主菜单初始状态"

    ''' <summary>设置一组按钮连接的状态和事件。</summary>
    Private Sub BtnSaveStatus()

        ' Browsing state: record-level actions are on, and Save and Cancel stay off until an add
        ' or edit turns them back on, so a save cannot be posted without an open record.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint1.Disabled = False

        ' strModFlag picks which approval checkbox this user may toggle: mode 2 gets the two
        ' plan-department flags, mode 3 the secretary flag and mode 5 the unit flag. AutoPostBack
        ' makes each enabled box post back at once when clicked. Any other mode locks all four.
        If strModFlag = "2" Then
            ' 2：事业单位的计划科
            CBAccPassFlag.Enabled = True
            CBAccPassFlag.AutoPostBack = True

            CBAcmPassFlag.Enabled = True
            CBAcmPassFlag.AutoPostBack = True

            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False

            ' Only mode 2 shows the category-group flag, and even there it is shown read-only.
            CBCateGrpFlag.Visible = True
            CBCateGrpFlag.Enabled = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False

            CBSecrearyFlag.Enabled = True
            CBSecrearyFlag.AutoPostBack = True

            CBAcmUnitPassFlag.Enabled = False

        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False

            CBSecrearyFlag.Enabled = False

            CBAcmUnitPassFlag.Enabled = True
            CBAcmUnitPassFlag.AutoPostBack = True
        Else
            ' Any mode other than 2, 3 or 5 may only view the approval flags.
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        ' Each optional control is looked up by id and changed only if it exists. Casting a
        ' missing control gives Nothing rather than an error, so layouts without these fields
        ' still load.
        Dim objCtrl2 As CheckBox
        objCtrl2 = CType(FindControl("CBAllowanceFlag"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBDocFlag"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        ' CBAcmActKind is locked through the shared helper instead of a direct lookup, and
        ' TxtClear locks it the same way.
        SetCtrlEnabled("CBAcmActKind", False)

        objCtrl2 = CType(FindControl("CBSeparateFlag"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBAddVisa"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        TBAcmMarkDate.Enabled = False
        TBAcmTopWordNum.Enabled = False

        DDLWorkDep.Enabled = False

        ' Unlike the other detail fields, the staff dropdown stays enabled in the browsing state.
        Dim objCtrl3 As DropDownList
        objCtrl3 = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = True
        End If

        Dim objCtrl4 As HtmlInputButton

        Dim objCtrl1 As TextBox
        objCtrl1 = CType(FindControl("TBPayName"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl3 = CType(FindControl("DDLSubCat"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = False
        End If

        ' The sort filters and the search box stay usable so the user can filter the list while no
        ' record is being edited.
        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True

        objCtrl1 = CType(FindControl("TBAcmMemo"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl4 = CType(FindControl("BtnPhrase"), HtmlInputButton)
        If Not objCtrl4 Is Nothing Then
            objCtrl4.Disabled = True
        End If

        objCtrl1 = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl4 = CType(FindControl("BtnSubPhrase"), HtmlInputButton)
        If Not objCtrl4 Is Nothing Then
            objCtrl4.Disabled = True
        End If

        objCtrl4 = CType(FindControl("BtnTel"), HtmlInputButton)
        If Not objCtrl4 Is Nothing Then
            objCtrl4.Disabled = True
        End If

        TBEmpName.Enabled = False

        TBSearchSql.Enabled = True

        objCtrl2 = CType(FindControl("CBEPayment"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBAutoBid"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl3 = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = False
        End If

        objCtrl3 = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = False
        End If

        objCtrl3 = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl3 = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBRequireUserName"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

        objCtrl2 = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        If Not objCtrl2 Is Nothing Then
            objCtrl2.Enabled = False
        End If

        objCtrl1 = CType(FindControl("TBAcmReserveWordNum"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Enabled = False
        End If

    End Sub

    ''' <summary>清空文本框的值。</summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

        ' Clears the record's entry fields. With parReSetFlag True it also fills the defaults a
        ' new record needs: today's date, the category group and the current user. With False
        ' those fields are blanked as well, as when leaving a record.
        TBAcmWordNum.Text = ""
        TBAcmWordNum.ToolTip = ""

        Dim objCtrl1 As TextBox
        objCtrl1 = CType(FindControl("TBWordSubNum"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        TBAcmTopWordNum.Text = ""
        TBAcmTopWordNum.ToolTip = ""

        objCtrl1 = CType(FindControl("TBPayName"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If
        TBAcmMoney.Text = ""

        Dim objCtrl As DropDownList
        objCtrl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objCtrl Is Nothing Then
            objCtrl.Items.Clear()
        End If

        ' The reset branch fills the mark and require dates with today's date. The date is first
        ' formatted as "yyyy/MM/dd" and then passed through WDateToCDate. It also fills
        ' TBCateGrpFlag from strCateGrpFlag and the employee name from strDefUserName.
        If parReSetFlag Then
            TBAcmMarkDate.Text = WDateToCDate(Format(System.DateTime.Today.Date, "yyyy/MM/dd"))

            objCtrl1 = CType(FindControl("TBAcmRequireDate"), TextBox)
            If Not objCtrl1 Is Nothing Then
                objCtrl1.Text = WDateToCDate(Format(System.DateTime.Today.Date, "yyyy/MM/dd"))
            End If

            objCtrl1 = CType(FindControl("TBCateGrpFlag"), TextBox)
            If Not objCtrl1 Is Nothing Then
                objCtrl1.Text = strCateGrpFlag
            End If

            TBEmpName.Text = strDefUserName
        Else
            ' Without reset, the fields that the reset branch prefills are emptied instead, so no
            ' stale values remain.
            TBAcmMarkDate.Text = ""
            TBEmpName.Text = ""

            objCtrl1 = CType(FindControl("TBAcmRequireDate"), TextBox)
            If Not objCtrl1 Is Nothing Then
                objCtrl1.Text = ""
            End If

            objCtrl1 = CType(FindControl("TBCateGrpFlag"), TextBox)
            If Not objCtrl1 Is Nothing Then
                objCtrl1.Text = ""
            End If
        End If

        objCtrl1 = CType(FindControl("TBAcmMemo"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl1 = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        ' Selecting index 0 on an empty list would throw, so the department is only reset when the
        ' list has items.
        If DDLWorkDep.Items.Count > 0 Then
            DDLWorkDep.SelectedIndex = 0
        End If

        CBAccPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""

        CBAcmPassFlag.Checked = False
        CBAcmPassFlag.ToolTip = ""

        CBSecrearyFlag.Checked = False
        CBSecrearyFlag.ToolTip = ""

        Dim objCtrl3 As CheckBox
        objCtrl3 = CType(FindControl("CBAllowanceFlag"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Checked = False
            objCtrl3.ToolTip = ""
        End If

        ' CBDocFlag is the one checkbox here reset to checked, so a cleared form starts with it on
        ' while every other flag starts off.
        objCtrl3 = CType(FindControl("CBDocFlag"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.ToolTip = ""
            objCtrl3.Checked = True
        End If

        SetCtrlEnabled("CBAcmActKind", False)

        objCtrl3 = CType(FindControl("CBSeparateFlag"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.ToolTip = ""
            objCtrl3.Checked = False
        End If

        objCtrl3 = CType(FindControl("CBAddVisa"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.ToolTip = ""
            objCtrl3.Checked = False
        End If

        LBShowAllAcmWord.Text = ""

        objCtrl3 = CType(FindControl("CBEPayment"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Checked = False
            objCtrl3.ToolTip = ""
        End If

        objCtrl3 = CType(FindControl("CBAutoBid"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.ToolTip = ""
            objCtrl3.Checked = False
        End If

        objCtrl3 = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Checked = False
            objCtrl3.ToolTip = ""
        End If

        objCtrl3 = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.ToolTip = ""
            objCtrl3.Checked = False
        End If

        ' SelectedIndex -1 clears the selection without removing the loaded items, so the lists
        ' need not be refilled for the next record.
        objCtrl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objCtrl Is Nothing Then
            objCtrl.SelectedIndex = -1
        End If

        objCtrl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objCtrl Is Nothing Then
            objCtrl.SelectedIndex = -1
        End If

        objCtrl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objCtrl Is Nothing Then
            objCtrl.SelectedIndex = -1
        End If

        objCtrl1 = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl1 = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl1 = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not objCtrl Is Nothing Then
            objCtrl.SelectedIndex = -1
        End If

        objCtrl1 = CType(FindControl("TBRequireUserName"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl1 = CType(FindControl("TBAcmPassDate"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl1 = CType(FindControl("TBAcmPassMemo"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

        objCtrl3 = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        If Not objCtrl3 Is Nothing Then
            objCtrl3.Checked = False
            objCtrl3.ToolTip = ""
        End If

        objCtrl1 = CType(FindControl("TBAcmReserveWordNum"), TextBox)
        If Not objCtrl1 Is Nothing Then
            objCtrl1.Text = ""
        End If

    End Sub

#End Region

#Region "添加"

    ''' <summary>复制添加的处理</summary>
    Private Sub CopyAdd()

        ' Marking the view state as "add" keeps the page in add mode across postbacks.
        ViewState("strWorkStatus") = "add"

        ' 清空文本框
        TxtClear(True)

        ' 取得目前加入记录的笔数信息
        GetCurrentIndex()

        DisableGrid1LinkBtn()
        BtnAddStatus()

        ' The new record number is kept in the ToolTip, not the Text, of TBAcmWordNum. Every
        ' sub-control below is given this same value, so it must be fetched before they are set
        ' up.
        TBAcmWordNum.ToolTip = GetDbTableYearInc("actMain", "acmYear", intDefYear, "acmNo", 1, False, Nothing, Nothing)


        CBAccPassFlag.ToolTip = ""
        CBAcmPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        ' The approval flags are prechecked by mode. Mode 2 prechecks all four and stops its
        ' accounting box from posting back. Mode 3 prechecks only the secretary flag and stops it
        ' from posting back. Mode 5 prechecks only the unit flag. Any other mode leaves all four
        ' unchecked.
        If strModFlag = "2" Then
            '2：事业单位的计划科
            CBAccPassFlag.Checked = True
            CBAcmPassFlag.Checked = True
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.AutoPostBack = False

        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False

            CBAcmUnitPassFlag.Checked = True

        Else
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = False
        End If

        Dim dt_actVisa As DataTable
        Dim intAcmNo As Integer
        Dim strAcmTopWordNum As String

        ' Val turns the query value into a number: acmNo=15 gives 15, and a missing or non-numeric
        ' value gives 0.
        intAcmNo = Val(Request.QueryString("acmNo"))
        strAcmTopWordNum = Request.QueryString("acmTopWordNum")

        Dim dt_Mainact As DataTable
        ' Loads the source record, filtered by the default year and kid number, the query's acmNo
        ' and its top word number.
        dt_Mainact = GetAllActMainDT(intDefYear, strDefKidNum, 0, intAcmNo, strAcmTopWordNum, "-1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0, -1, Nothing, Nothing, Nothing, "0", Nothing, Nothing, Nothing, "1")

        ' The dropdowns are filled before the copied row is shown, so its values have items to
        ' select.
        LoadDDLData()

        ' The copied row keeps its content but takes the new record number, an empty word number,
        ' the query's top word number and today's mark date. Only then is it pushed into the form,
        ' so the copy is saved as a new record. If no row matched, the form stays as cleared.
        If dt_Mainact.Rows.Count > 0 Then
            dt_Mainact.Rows(0).Item("acmNo") = TBAcmWordNum.ToolTip
            dt_Mainact.Rows(0).Item("acmWordNum") = ""
            dt_Mainact.Rows(0).Item("acmTopWordNum") = strAcmTopWordNum
            dt_Mainact.Rows(0).Item("acmMarkDate") = Now.Date

            ShowGridSelectData(dt_Mainact.Rows(0))
        End If

        Dim objCtrl As TextBox
        Dim objStaffCtrl As DropDownList

        ' The phone box is refreshed from the staff dropdown, and only when both controls exist on
        ' the page.
        objCtrl = CType(FindControl("TBTel"), TextBox)
        If Not objCtrl Is Nothing Then
            objStaffCtrl = CType(FindControl("DDLStaffName"), DropDownList)
            If Not objStaffCtrl Is Nothing Then
                objStaffCtrl.Items.Clear()
                objCtrl.Text = GetWorkUserTel(objStaffCtrl.SelectedValue)
            End If
        End If

        ' Each sub-control is pointed at the new record number and reset with AddData.
        ' Payment-related ones also get the default year and payment number 1, so they start on
        ' the first payment of the new record.
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .SetDefPayYear = intDefYear
                .SetDefPayNo = "1"
                .AddData()
            End With
        End If

        ' The visa rows are read under the source record's number, not the new one, so the copy
        ' carries over the source record's visas.
        dt_actVisa = GetActVisaDT(intDefYear, intAcmNo, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0.0, Nothing, Nothing, "0", Nothing, Nothing, Nothing, Nothing, Nothing)

        ' AddData resets this sub-control first, and the copied visa rows are then bound on top of
        ' it. Swapping the order would let the reset discard the bound rows.
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
                .DataSource = dt_actVisa
                .BindGridData()
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If

        ' The remaining sub-controls take the year, the new number and zero sub-numbers, and they
        ' start empty. Only the visa grid receives copied data.
        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCode
                .AddData()
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If

        ' This sub-control takes strAtkCodeForTmpPay where objCtrl4 takes strAtkCode, and it also
        ' takes payment year intDefYear, payment number 1 and sub-number 0.
        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If
    End Sub


    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' Same setup as CopyAdd, but no source record or visa rows are loaded, so the new record
        ' starts blank apart from the defaults TxtClear(True) fills.
        ViewState("strWorkStatus") = "add"

        ' 清空文本框
        TxtClear(True)

        ' 取得目前加入记录的笔数信息
        GetCurrentIndex()

        DisableGrid1LinkBtn()
        BtnAddStatus()

        ' Fetches the new record number before any sub-control is set up, since all of them take
        ' it from this ToolTip.
        TBAcmWordNum.ToolTip = GetDbTableYearInc("actMain", "acmYear", intDefYear, "acmNo", 1, False, Nothing, Nothing)


        CBAccPassFlag.ToolTip = ""
        CBAcmPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        ' The approval flags are prechecked by mode, in the same way as in CopyAdd.
        If strModFlag = "2" Then
            '2：事业单位的计划科
            CBAccPassFlag.Checked = True
            CBAcmPassFlag.Checked = True
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.AutoPostBack = False

        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False

            CBAcmUnitPassFlag.Checked = True

        Else
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = False
        End If

        ' The dropdowns are refilled for the new record after the flags are set and before the
        ' phone box reads the staff list.
        LoadDDLData()

        Dim objCtrl As TextBox
        Dim objStaffCtrl As DropDownList

        objCtrl = CType(FindControl("TBTel"), TextBox)
        If Not objCtrl Is Nothing Then
            objStaffCtrl = CType(FindControl("DDLStaffName"), DropDownList)
            If Not objStaffCtrl Is Nothing Then
                objStaffCtrl.Items.Clear()
                objCtrl.Text = GetWorkUserTel(objStaffCtrl.SelectedValue)
            End If
        End If

        ' The first sub-control is reset for payment 1 of the default year under the new record
        ' number.
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .SetDefPayYear = intDefYear
                .SetDefPayNo = "1"
                .AddData()
            End With
        End If

        ' Unlike CopyAdd, the visa grid is only reset here, and no rows are bound to it.
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetDefAcmNo = TBAcmWordNum.ToolTip
                .AddData()
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCode
                .AddData()
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If

        ' The last sub-control gets the same year, payment number and code settings as in CopyAdd,
        ' so both add paths leave the sub-controls in the same starting state.
        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If


    End Sub

#End Region


#End Region


End Class
