' Switches the application edit form between an entry mode and a browse mode, empties it for a new
' record, and handles the Add and Edit buttons. BtnAdd_Click and BtnEdit_Click first store "add"
' or "edit" in ViewState("strWorkStatus"), and BtnAddStatus later reads that value. They then call
' BtnAddStatus to unlock the entry fields, then load the dropdowns, then make the child controls
' objCtrl1 to objCtrl7 start their own add or edit. BtnSaveStatus sets the opposite, browse-mode
' state. The page-level strModFlag decides which approval checkbox is editable in both modes. Many
' optional controls are looked up by name and skipped when this page instance does not contain
' them.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ToolsFun.MsDbFun

Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlTransaction
Imports ToolsFun

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Puts the page into entry mode. Only Save and Cancel stay usable, and AutoPostBack is turned
    ''' off on the four approval checkboxes, so ticking them while entering does not post back.
    ''' BtnSaveStatus turns AutoPostBack back on for the checkbox that is active in the current
    ''' mode. Callers must set ViewState("strWorkStatus") before calling this.
    ''' </summary>
    Private Sub BtnAddStatus()
        Me.BtnAdd.Enabled = False
        Me.BtnEdit.Enabled = False
        Me.BtnDelete.Enabled = False
        Me.BtnSave.Enabled = True
        Me.BtnCancel.Enabled = True
        Me.BtnSearch.Enabled = False
        Me.BtnPrint1.Disabled = True
        Me.CBAccPassFlag.AutoPostBack = False
        Me.CBAcmPassFlag.AutoPostBack = False
        Me.CBSecrearyFlag.AutoPostBack = False
        Me.CBAcmUnitPassFlag.AutoPostBack = False

        ' strModFlag picks the editable approval checkbox. "2" opens both CBAccPassFlag and
        ' CBAcmPassFlag and shows CBCateGrpFlag. "3" opens only CBSecrearyFlag. "5" opens only
        ' CBAcmUnitPassFlag. Any other value, Nothing included, locks all four.
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBAcmPassFlag.Enabled = True
            ' When strAutoPassByModify is "1", both checkboxes are pre-ticked in add and in edit,
            ' overriding whatever state they had before.
            If strAutoPassByModify = "1" Then
                Me.CBAccPassFlag.Checked = True
                Me.CBAcmPassFlag.Checked = True
            End If
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
            Me.CBCateGrpFlag.Visible = True
            Me.CBCateGrpFlag.Enabled = True

            ' Only a new record resets CBCateGrpFlag to its first item. In edit the current
            ' selection is kept, which is why BtnEdit_Click sets "edit" before calling this
            ' method.
            If Me.ViewState("strWorkStatus") = "add" Then
                Me.CBCateGrpFlag.SelectedIndex = 0
            End If
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
        End If

        '動態建立控制項

        Dim objCtrlCB1 As CheckBox = Me.FindControl("CBAllowanceFlag")
        ' FindControl returns Nothing when the control is absent, so each lookup is guarded and a
        ' missing control is silently skipped.
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        ' CBDocFlag stays disabled in both modes, so the user can never change it; TxtClear ticks
        ' it on every clear.
        objCtrlCB1 = Me.FindControl("CBDocFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        MyWebTools.ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", True)
        objCtrlCB1 = Me.FindControl("CBAcmActKind")
        If Not objCtrlCB1 Is Nothing Then
            ' Both sides are lower-cased, so the match ignores case: "TRL2" and "trl2" both tick
            ' the box. The box is only ever ticked here, never cleared; TxtClear(True) clears it
            ' beforehand on Add.
            If LCase(strDefKidNum) = LCase("Trl2") = True Then
                objCtrlCB1.Checked = True
            End If
        End If

        objCtrlCB1 = Me.FindControl("CBSeparateFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objCtrlCB1 = Me.FindControl("CBAddVisa")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        Dim objCtrlTB As TextBox = Me.FindControl("TBAcmMarkDate")
        If Not objCtrlTB Is Nothing Then
            ' The mark date is editable only if strEnableMarkDate is "1" or the user level is 2 or
            ' lower. For example, level 3 with the flag "0" leaves it disabled.
            If strEnableMarkDate = "1" OrElse strDefUserLevel <= 2 Then
                objCtrlTB.Enabled = True
            Else
                objCtrlTB.Enabled = False
            End If
        End If

        Me.TBAcmTopWordNum.Enabled = True
        Me.DDLWorkDep.Enabled = True
        objCtrlTB = Me.FindControl("TBPayName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        Dim objDDL As DropDownList = Me.FindControl("DDLSubCat")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If


        ' The list filters are locked for the whole entry session, and BtnSaveStatus unlocks them
        ' again.
        Me.DDLSortMonth.Enabled = False
        Me.DDLSortDep.Enabled = False
        Me.DDLSortPassFlag.Enabled = False

        objCtrlTB = Me.FindControl("TBAcmMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        Dim objCtrlButton As HtmlControls.HtmlInputButton = Me.FindControl("BtnPhrase")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcmSubMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objCtrlButton = Me.FindControl("BtnSubPhrase")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = False
        End If

        objCtrlButton = Me.FindControl("BtnTel")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = False
        End If

        objCtrlTB = Me.FindControl("TBEmpName")
        If Not objCtrlTB Is Nothing Then
            ' Same permission rule as the mark date, but driven by strEnableWorkUserName: flag "1"
            ' or user level 2 or lower makes the worker name editable.
            If strEnableWorkUserName = "1" OrElse strDefUserLevel <= 2 Then
                objCtrlTB.Enabled = True
            Else
                objCtrlTB.Enabled = False
            End If
        End If

        objDDL = Me.FindControl("DDLStaffName")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If


        ' The search box mirrors the filters: disabled during entry, enabled again in browse mode.
        Me.TBSearchSql.Enabled = False

        objCtrlCB1 = Me.FindControl("CBEPayment")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objCtrlCB1 = Me.FindControl("CBAutoBid")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objCtrlCB1 = Me.FindControl("CBAutoTempPay")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objCtrlCB1 = Me.FindControl("CBSelfProdFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objDDL = Me.FindControl("DDLAcmProdDepCode")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If

        objDDL = Me.FindControl("DDLAcmVisaKind")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If

        objDDL = Me.FindControl("DDLAcmProdMethod")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcpPayHour")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcpReturnDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcpPrePayDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objDDL = Me.FindControl("DDLRequireDep")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBRequireUserName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcmRequireDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        objCtrlCB1 = Me.FindControl("CBAcmReserveFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcmReserveWordNum")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = True
        End If

        ' These run after every field has been set. BtnAdd_Click has already called
        ' GetCurrentIndex before this method, so on Add it runs twice.
        Me.DisableGrid1Caption(False, 2)
        Call GetCurrentIndex()
    End Sub


    ''' <summary>
    ''' Browse-mode counterpart of BtnAddStatus, flipping the toolbar and locking every entry field.
    ''' It mostly does the reverse of BtnAddStatus, but CBCateGrpFlag stays visible while disabled
    ''' in mode "2".
    ''' </summary>
    Private Sub BtnSaveStatus()
        Me.BtnAdd.Enabled = True
        Me.BtnEdit.Enabled = True
        Me.BtnDelete.Enabled = True
        Me.BtnSave.Enabled = False
        Me.BtnCancel.Enabled = False
        Me.BtnSearch.Enabled = True
        Me.BtnPrint1.Disabled = False

        ' Only the branch for the current strModFlag sets AutoPostBack to True, so changing the
        ' one editable approval checkbox posts back immediately. The other checkboxes keep
        ' whatever AutoPostBack value they already had.
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBAccPassFlag.AutoPostBack = True
            Me.CBAcmPassFlag.Enabled = True
            Me.CBAcmPassFlag.AutoPostBack = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
            Me.CBCateGrpFlag.Visible = True
            Me.CBCateGrpFlag.Enabled = False
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBSecrearyFlag.AutoPostBack = True
            Me.CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = True
            Me.CBAcmUnitPassFlag.AutoPostBack = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcmPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcmUnitPassFlag.Enabled = False
        End If


        Dim objCtrlCB1 As CheckBox = Me.FindControl("CBAllowanceFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        '動態建立控制項
        objCtrlCB1 = Me.FindControl("CBDocFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        ' CBAcmActKind is locked through the helper, and its checked state is left as it is.
        MyWebTools.ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", False)

        objCtrlCB1 = Me.FindControl("CBSeparateFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objCtrlCB1 = Me.FindControl("CBAddVisa")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        ' Unlike BtnAddStatus, these are disabled for every user regardless of strEnableMarkDate
        ' or the user level. They are reached directly through Me, with no FindControl guard.
        Me.TBAcmMarkDate.Enabled = False
        Me.TBAcmTopWordNum.Enabled = False
        Me.DDLWorkDep.Enabled = False

        Dim objDDL As DropDownList = Me.FindControl("DDLStaffName")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        Dim objCtrlTB As TextBox = Me.FindControl("TBPayName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objDDL = Me.FindControl("DDLSubCat")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        ' The filters are unlocked again, undoing the lock applied in BtnAddStatus.
        Me.DDLSortMonth.Enabled = True
        Me.DDLSortDep.Enabled = True
        Me.DDLSortPassFlag.Enabled = True

        objCtrlTB = Me.FindControl("TBAcmMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        Dim objCtrlButton As HtmlControls.HtmlInputButton = Me.FindControl("BtnPhrase")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = True
        End If

        objCtrlTB = Me.FindControl("TBAcmSubMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objCtrlButton = Me.FindControl("BtnSubPhrase")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = True
        End If

        objCtrlButton = Me.FindControl("BtnTel")
        If Not objCtrlButton Is Nothing Then
            objCtrlButton.Disabled = True
        End If

        ' TBEmpName is accessed directly here, while BtnAddStatus looks it up with FindControl.
        Me.TBEmpName.Enabled = False

        Me.TBSearchSql.Enabled = True


        objCtrlCB1 = Me.FindControl("CBEPayment")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objCtrlCB1 = Me.FindControl("CBAutoBid")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objCtrlCB1 = Me.FindControl("CBAutoTempPay")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objCtrlCB1 = Me.FindControl("CBSelfProdFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objDDL = Me.FindControl("DDLAcmProdDepCode")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        objDDL = Me.FindControl("DDLAcmVisaKind")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        objDDL = Me.FindControl("DDLAcmProdMethod")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcpPayHour")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcpReturnDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcpPrePayDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objDDL = Me.FindControl("DDLRequireDep")
        If Not objDDL Is Nothing Then
            objDDL.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBRequireUserName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcmRequireDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

        objCtrlCB1 = Me.FindControl("CBAcmReserveFlag")
        If Not objCtrlCB1 Is Nothing Then
            objCtrlCB1.Enabled = False
        End If

        objCtrlTB = Me.FindControl("TBAcmReserveWordNum")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Empties the form's data fields. With parReSetFlag True, as on Add, it fills defaults instead
    ''' of blanks: today's date (formatted yyyy/MM/dd and passed through WDateToCDate) for the mark
    ''' and require dates, strCateGrpFlag, and strDefUserName. With the default False those fields
    ''' are blanked too.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        Me.TBAcmWordNum.Text = ""
        ' The ToolTip of TBAcmWordNum holds the record number generated in BtnAdd_Click, and the
        ' child controls read it through CInt. Clearing it here discards any earlier number.
        Me.TBAcmWordNum.ToolTip = ""

        Dim objCtrlTB As TextBox = Me.FindControl("TBWordSubNum")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If
        Me.TBAcmTopWordNum.Text = ""
        Me.TBAcmTopWordNum.ToolTip = ""

        objCtrlTB = Me.FindControl("TBPayName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If
        Me.TBAcmMoney.Text = ""


        ' The staff list is emptied of its items, not merely deselected, so it has to be reloaded
        ' before use.
        Dim objDDL As DropDownList = Me.FindControl("DDLStaffName")
        If Not objDDL Is Nothing Then
            objDDL.Items.Clear()
        End If

        If parReSetFlag = True Then
            ' Mark date and require date receive the same converted value of today, so on a new
            ' record both start equal.
            Me.TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            objCtrlTB = Me.FindControl("TBAcmRequireDate")
            If Not objCtrlTB Is Nothing Then
                objCtrlTB.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            End If
            objCtrlTB = Me.FindControl("TBCateGrpFlag")
            If Not objCtrlTB Is Nothing Then
                objCtrlTB.Text = strCateGrpFlag
            End If
            Me.TBEmpName.Text = strDefUserName
        Else
            Me.TBAcmMarkDate.Text = ""
            Me.TBEmpName.Text = ""
            objCtrlTB = Me.FindControl("TBAcmRequireDate")
            If Not objCtrlTB Is Nothing Then
                objCtrlTB.Text = ""
            End If
            objCtrlTB = Me.FindControl("TBCateGrpFlag")
            If Not objCtrlTB Is Nothing Then
                objCtrlTB.Text = ""
            End If
        End If

        objCtrlTB = Me.FindControl("TBAcmMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objCtrlTB = Me.FindControl("TBAcmSubMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        ' Guarded so that an empty department list is left alone; otherwise the first department
        ' becomes the default.
        If Me.DDLWorkDep.Items.Count > 0 Then Me.DDLWorkDep.SelectedIndex = 0
        ' CBAcmUnitPassFlag is not cleared here; BtnAdd_Click sets it explicitly for each mode.
        Me.CBAccPassFlag.Checked = False
        Me.CBAccPassFlag.ToolTip = ""
        Me.CBAcmPassFlag.Checked = False
        Me.CBAcmPassFlag.ToolTip = ""
        Me.CBSecrearyFlag.Checked = False
        Me.CBSecrearyFlag.ToolTip = ""

        Dim objCtrlCB As CheckBox = Me.FindControl("CBAllowanceFlag")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.Checked = False
            objCtrlCB.ToolTip = ""
        End If

        ' CBDocFlag is the one checkbox whose cleared state is ticked rather than unticked.
        objCtrlCB = Me.FindControl("CBDocFlag")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.ToolTip = ""
            objCtrlCB.Checked = True
        End If

        ' The helper disables CBAcmActKind, and its tick is cleared only on reset. On Add,
        ' BtnAddStatus runs after this method, re-enables it and may tick it again for "Trl2", so
        ' TxtClear must come first.
        MyWebTools.ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", False)
        objCtrlCB = Me.FindControl("CBAcmActKind")
        If Not objCtrlCB Is Nothing AndAlso parReSetFlag Then
            objCtrlCB.Checked = False
        End If

        objCtrlCB = Me.FindControl("CBSeparateFlag")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.ToolTip = ""
            objCtrlCB.Checked = False
        End If

        objCtrlCB = Me.FindControl("CBAddVisa")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.ToolTip = ""
            objCtrlCB.Checked = False
        End If

        objCtrlCB = Me.FindControl("CBEPayment")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.Checked = False
            objCtrlCB.ToolTip = ""
        End If

        objCtrlCB = Me.FindControl("CBAutoBid")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.ToolTip = ""
            objCtrlCB.Checked = False
        End If

        objCtrlCB = Me.FindControl("CBAutoTempPay")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.Checked = False
            objCtrlCB.ToolTip = ""
        End If

        objCtrlCB = Me.FindControl("CBSelfProdFlag")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.ToolTip = ""
            objCtrlCB.Checked = False
        End If

        objDDL = Me.FindControl("DDLAcmProdDepCode")
        If Not objDDL Is Nothing Then
            ' SelectedIndex -1 leaves these dropdowns with no selection instead of defaulting to
            ' their first item.
            objDDL.SelectedIndex = -1
        End If

        objDDL = Me.FindControl("DDLAcmVisaKind")
        If Not objDDL Is Nothing Then
            objDDL.SelectedIndex = -1
        End If

        objDDL = Me.FindControl("DDLAcmProdMethod")
        If Not objDDL Is Nothing Then
            objDDL.SelectedIndex = -1
        End If

        objCtrlTB = Me.FindControl("TBAcpPayHour")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objCtrlTB = Me.FindControl("TBAcpReturnDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objCtrlTB = Me.FindControl("TBAcpPrePayDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objDDL = Me.FindControl("DDLRequireDep")
        If Not objDDL Is Nothing Then
            objDDL.SelectedIndex = -1
        End If

        objCtrlTB = Me.FindControl("TBRequireUserName")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        ' The pass date and pass memo are cleared here, and neither mode method enables them.
        objCtrlTB = Me.FindControl("TBAcmPassDate")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objCtrlTB = Me.FindControl("TBAcmPassMemo")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

        objCtrlCB = Me.FindControl("CBAcmReserveFlag")
        If Not objCtrlCB Is Nothing Then
            objCtrlCB.Checked = False
            objCtrlCB.ToolTip = ""
        End If

        objCtrlTB = Me.FindControl("TBAcmReserveWordNum")
        If Not objCtrlTB Is Nothing Then
            objCtrlTB.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Order matters. The "add" status must be stored before BtnAddStatus reads it, TxtClear must
    ''' run before BtnAddStatus so that the latter's enabling wins, and the new number must exist
    ''' before the child controls are set up.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Me.ViewState("strWorkStatus") = "add"
        Call TxtClear(True)
        Call GetCurrentIndex()
        Call DisableGrid1LinkBtn()
        Me.BtnAddStatus()
        ' The generated number is kept in the ToolTip, not in Text, so the visible box stays empty
        ' while the child controls below read it back with CInt.
        Me.TBAcmWordNum.ToolTip = GetDbTableYearInc("actMain", "acmYear", intDefYear, "acmNo", 1, False, Nothing, Nothing)
        Me.CBAccPassFlag.ToolTip = ""
        Me.CBAcmPassFlag.ToolTip = ""
        Me.CBSecrearyFlag.ToolTip = ""
        Me.CBAcmUnitPassFlag.ToolTip = ""

        ' Starting ticks for a new record depend on the mode. "2" ticks all four approval boxes.
        ' "3" ticks only CBSecrearyFlag and leaves CBAcmUnitPassFlag untouched. "5" ticks only
        ' CBAcmUnitPassFlag. Any other mode unticks all four.
        If strModFlag = "2" Then
            Me.CBAccPassFlag.Checked = True
            Me.CBAcmPassFlag.Checked = True
            Me.CBSecrearyFlag.Checked = True
            Me.CBAcmUnitPassFlag.Checked = True
            Me.CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBAcmPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = True
            Me.CBSecrearyFlag.AutoPostBack = False
        ElseIf strModFlag = "5" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBAcmPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcmUnitPassFlag.Checked = True
        Else
            Me.CBAccPassFlag.Checked = False
            Me.CBAcmPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcmUnitPassFlag.Checked = False

        End If

        ' The dropdowns are loaded after BtnAddStatus has enabled them and after TxtClear emptied
        ' the staff list.
        Call LoadDDLData()

        Dim objCtrlTB As TextBox = Me.FindControl("TBTel")
        If Not objCtrlTB Is Nothing Then
            Dim objDDL As DropDownList = Me.FindControl("DDLStaffName")

            If Not objDDL Is Nothing Then
                objDDL.Items.Clear()
                objCtrlTB.Text = GetWorkUserTel(objDDL.SelectedValue)
            End If
        End If

        ' Each child control is set up only if it exists on the page. CInt of the ToolTip throws
        ' if the generated number is not numeric, which would stop the remaining setup.
        If Not Me.objCtrl1 Is Nothing Then
            With objCtrl1
                ' objCtrl1 also starts its pay numbering at year intDefYear with number "1".
                .SetDefAcmNo = CInt(Me.TBAcmWordNum.ToolTip)
                .SetDefPayYear = intDefYear
                .SetDefPayNo = "1"
                .AddData()
            End With
        End If

        If Not Me.objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = CInt(Me.TBAcmWordNum.ToolTip)
                .AddData()
            End With
        End If

        If Not Me.objCtrl3 Is Nothing Then
            With objCtrl3
                .SetDefAcmNo = CInt(Me.TBAcmWordNum.ToolTip)
                .AddData()
            End With
        End If

        If Not Me.objCtrl4 Is Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                ' The string ToolTip is assigned without CInt, relying on VB's implicit conversion
                ' to the property's type.
                .intCtrlAcmNo = Me.TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCode
                .AddData()
            End With
        End If

        If Not Me.objCtrl5 Is Nothing Then
            With objCtrl5
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Me.TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        If Not Me.objCtrl6 Is Nothing Then
            With objCtrl6
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Me.TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If

        ' objCtrl7 uses strAtkCodeForTmpPay rather than strAtkCode. Its own pay numbering starts
        ' at year intDefYear, number 1, sub-number 0.
        If Not Me.objCtrl7 Is Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Me.TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCodeForTmpPay
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .AddData()
            End With
        End If


    End Sub

    ''' <summary>
    ''' Checks that a row is selected and is still editable, then enters edit mode and lets each
    ''' child control load the record. The grid link buttons are disabled before the checks, so this
    ''' happens even when the edit is refused.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        Call DisableGrid1LinkBtn()

        If Me.DataGrid1.Items.Count > 0 Then
            ' The valid range is 0 to Items.Count - 1. The default -1 (no selection) or a stale
            ' index beyond the current rows both show the prompt.
            If Me.DataGrid1.SelectedIndex < 0 Or Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If

            With Me

                ' The record number is read from the third grid cell; CInt throws if that cell's
                ' text is not numeric.
                Dim tmpAcmNo As Integer = CInt(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text)

                ' This call returns a count of records. The record and year passed in identify the
                ' selected row, and the user's department is passed as strDefDepNo.
                Dim iRecordCount As Integer = BL.ActFun.Biz.DataChecker.CheckDepPassByOtherDep(intDefYear, tmpAcmNo, Me.strDefDepNo, Nothing, Nothing)

                ' Appending "" makes strModFlag a string even when it is Nothing. Only mode "2"
                ' may edit a row with a nonzero count. For example, mode "3" with a count of 1 is
                ' refused, while mode "2" with a count of 1 proceeds.
                If (strModFlag & "" <> "2") AndAlso iRecordCount > 0 Then
                    ToolsFun.WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
                    Exit Sub
                End If

                ' "edit" is stored before BtnAddStatus so that CBCateGrpFlag keeps its selection.
                ' Edit does not call TxtClear, so the displayed values are kept.
                Me.ViewState("strWorkStatus") = "edit"
                Me.BtnAddStatus()
                Me.LoadDDLData()
                ' Unlike Add, no record number is passed to the child controls here; EditData is
                ' called on each one that exists.
                If Not .objCtrl1 Is Nothing Then
                    .objCtrl1.EditData()
                End If
                If Not .objCtrl2 Is Nothing Then
                    .objCtrl2.EditData()
                End If
                If Not .objCtrl3 Is Nothing Then
                    .objCtrl3.EditData()
                End If
                If Not Me.objCtrl4 Is Nothing Then
                    Me.objCtrl4.EditData()
                End If
                If Not Me.objCtrl5 Is Nothing Then
                    Me.objCtrl5.EditData()
                End If
                If Not Me.objCtrl6 Is Nothing Then
                    Me.objCtrl6.EditData()
                End If
                If Not Me.objCtrl7 Is Nothing Then
                    Me.objCtrl7.EditData()
                End If
            End With
        Else
            ' An empty grid gives the same prompt as a missing selection.
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If

    End Sub


End Class
