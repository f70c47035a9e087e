' Switches the apply page between an editing state and a browsing state, and empties its input
' fields. BtnAddStatus unlocks the inputs and leaves only Save and Cancel usable. BtnSaveStatus
' reverses this: it locks the inputs and restores the navigation, search and send buttons.
' TxtClear either blanks the fields or, for a new record, fills in defaults. All three read
' page-level settings assigned elsewhere (strModFlag, strWorkStatus in ViewState and the various
' enable flags). Most optional controls are fetched with FindControl and skipped when absent, so
' the same routines work for page layouts that leave some of those controls out.
Imports ComponentArt.Web.UI
Imports MyWebTools
Imports Sys.DataAccess
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports DB.DbSum.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.ActComFun.DAT
Imports DB.BaseSql.DAT
Imports DB.AttItems.DAT
Imports DB.sysMenu.DAT
Imports System.Web.UI
Imports DB.Base.BIZ
Imports System.Web.UI.HtmlControls
Imports BL.ActFun.Biz
Imports BL.ActBudgetCheck.Biz
Imports Sys.BusinessLayer.Info
Imports BL.Act.WS
Imports UI.FlowWebService.Web
Imports DB.BasicData
Imports MyClassLibrary

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region "Set Button Status Sub"
    ''' <summary>
    ''' Puts the page into the editing state for both adding and editing. It disables Add, Edit,
    ''' Delete, Search, Print and Send and enables Save and Cancel. It opens the data fields, making
    ''' some of them conditional on mode flags or the user level. Any field that TxtClear locked
    ''' (CBAcmActKind) is reopened here, so TxtClear must run before this routine and not after it.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint1.Disabled = True
        ' AutoPostBack is turned off on all four pass checkboxes while editing, so ticking one
        ' does not post the page mid-edit. BtnSaveStatus turns it back on only for the boxes that
        ' belong to the active mode.
        CBAccPassFlag.AutoPostBack = False
        CBAcmPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False
        ' strModFlag decides which pass checkboxes can be edited. "2" opens CBAccPassFlag and
        ' CBAcmPassFlag, "3" opens only CBSecrearyFlag and "5" opens only CBAcmUnitPassFlag. Any
        ' other value, including an empty one, locks all four.
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBAcmPassFlag.Enabled = True
            ' When strAutoPassByModify is "1", both boxes are ticked on every entry into this
            ' state. This includes editing an existing record, so any unticked state loaded for
            ' that record is overwritten.
            If strAutoPassByModify = "1" Then
                CBAccPassFlag.Checked = True
                CBAcmPassFlag.Checked = True
            End If
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
            CBCateGrpFlag.Visible = True
            CBCateGrpFlag.Enabled = True
            ' The category group selection goes back to its first item only when a new record is
            ' being added. Editing keeps the selection that was loaded.
            If Me.ViewState("strWorkStatus") = "add" Then
                CBCateGrpFlag.SelectedIndex = 0
            End If
        ElseIf strModFlag = "3" Then
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcmUnitPassFlag.Enabled = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = True

        Else
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If

        ' FindControl returns Nothing when the page has no control with that id. Each optional
        ' control is therefore null-checked before use, and a missing one is simply skipped.
        Dim objCtl As CheckBox
        objCtl = FindControl("CBAllowanceFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objCtl = FindControl("CBDocFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", True)
        objCtl = FindControl("CBSeparateFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objCtl = FindControl("CBAddVisa")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        Dim objtb As TextBox
        objtb = CType(FindControl("TBAcmMarkDate"), TextBox)
        If Not objtb Is Nothing Then
            ' The mark date can be edited when strEnableMarkDate is "1" or the user level is 2 or
            ' lower. For example, level 3 with the flag set to "0" gives a locked box, while level
            ' 1 with "0" gives an editable one.
            If strEnableMarkDate = "1" OrElse strDefUserLevel <= 2 Then
                objtb.Enabled = True
            Else
                objtb.Enabled = False
            End If
        End If
        TBAcmTopWordNum.Enabled = True
        DDLWorkDep.Enabled = True
        objtb = CType(FindControl("TBPayName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        Dim objbt As HtmlInputButton
        Dim objddl As DropDownList
        objddl = CType(FindControl("DDLSubCat"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If
        ' The sort filters and the search box are locked while a record is open. BtnSaveStatus
        ' re-enables them.
        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False
        objtb = CType(FindControl("TBAcmMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objbt = CType(FindControl("BtnPhrase"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = False
        End If
        objtb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objbt = CType(FindControl("BtnSubPhrase"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = False
        End If
        objbt = CType(FindControl("BtnTel"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = False
        End If
        objtb = CType(FindControl("TBEmpName"), TextBox)
        If Not objtb Is Nothing Then
            ' The same rule as the mark date applies, using strEnableWorkUserName in place of
            ' strEnableMarkDate.
            If strEnableWorkUserName = "1" OrElse strDefUserLevel <= 2 Then
                objtb.Enabled = True
            Else
                objtb.Enabled = False
            End If

        End If
        objddl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If
        TBSearchSql.Enabled = False
        objCtl = CType(FindControl("CBEPayment"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objCtl = CType(FindControl("CBAutoBid"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objCtl = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objCtl = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If

        objddl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If
        objddl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If

        objddl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If

        objtb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objtb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objtb = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If

        objddl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If
        objtb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objtb = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objCtl = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        objtb = CType(FindControl("TBAcmReserveWordNum"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        objtb = CType(FindControl("txtacmExt"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = True
        End If
        ' The upload control is shown only in the editing state, and BtnSaveStatus hides it again.
        Dim objfile As Global.Sys.FileUploadManager.ServerControl.FileUploadManagerX
        objfile = FindControl("FileUploadManagerX1")
        If Not objfile Is Nothing Then
            objfile.Visible = True
        End If

        ' The form name can be chosen when adding but is locked when editing an existing record.
        objddl = CType(FindControl("DDLAcmFormName"), DropDownList)
        If Not objddl Is Nothing Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                objddl.Enabled = False
            Else
                objddl.Enabled = True
            End If
        End If
        ' The hidden flag is reset to "0" first, so a "1" left over from an earlier edit does not
        ' carry into an add. TBAcmMoney1 ends up enabled in every branch; only the hidden value
        ' differs. Editing with strCheckModFlag "9" gives "0", editing with any other value gives
        ' "1", and adding gives "0".
        hdnTBA1Disable.Value = "0"
        objtb = CType(FindControl("TBAcmMoney1"), TextBox)
        If Not objtb Is Nothing Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                If strCheckModFlag = "9" Then
                    objtb.Enabled = True
                Else
                    objtb.Enabled = True
                    hdnTBA1Disable.Value = "1"
                End If
            Else
                objtb.Enabled = True
            End If

        End If
        ' The order matters here. The box is enabled first, and the IsFlowFlag check that follows
        ' can lock it again.
        objCtl = CType(FindControl("CBAcmAddInMisFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = True
        End If
        If IsFlowFlag = True AndAlso Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If


        objddl = CType(FindControl("DDLBPMAccount"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If

        BtnSend.Enabled = False

        ' These two calls run last, after every control state has been set. BtnSaveStatus does not
        ' call either of them.
        DisableGrid1Caption(False, 2)
        GetCurrentIndex()
    End Sub
    ''' <summary>
    ''' Puts the page into the browsing state after a save or cancel. It re-enables Add, Edit,
    ''' Delete, Search, Print and Send, locks the data fields and reopens the sort and search
    ''' controls. The hidden TBAcmMoney1 flag is left as BtnAddStatus set it.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint1.Disabled = False
        ' The same strModFlag mapping as in BtnAddStatus applies. Here the active mode's boxes
        ' also get AutoPostBack turned on, so ticking one in the browsing state posts back right
        ' away. In mode "2" the category group stays visible but locked.
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBAccPassFlag.AutoPostBack = True
            CBAcmPassFlag.Enabled = True
            CBAcmPassFlag.AutoPostBack = True
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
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
            CBAccPassFlag.Enabled = False
            CBAcmPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False
        End If
        Dim objCtl As CheckBox
        objCtl = FindControl("CBAllowanceFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objCtl = FindControl("CBDocFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", False)
        objCtl = FindControl("CBSeparateFlag")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objCtl = FindControl("CBAddVisa")
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If

        ' TBAcmMarkDate and TBEmpName (further down) are referenced directly rather than through
        ' FindControl. This routine therefore needs both controls to exist on the page.
        TBAcmMarkDate.Enabled = False
        TBAcmTopWordNum.Enabled = False
        DDLWorkDep.Enabled = False
        Dim objddl As DropDownList
        ' DDLStaffName is enabled in this state too, so it stays usable in both states.
        objddl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = True
        End If
        Dim objbt As HtmlInputButton
        Dim objtb As TextBox
        objtb = CType(FindControl("TBPayName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objddl = CType(FindControl("DDLSubCat"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If
        ' The sort filters are reopened here, matching the locking in BtnAddStatus.
        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True

        objtb = CType(FindControl("TBAcmMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objbt = CType(FindControl("BtnPhrase"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = True
        End If
        objtb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objbt = CType(FindControl("BtnSubPhrase"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = True
        End If
        objbt = CType(FindControl("BtnTel"), HtmlInputButton)
        If Not objbt Is Nothing Then
            objbt.Disabled = True
        End If
        TBEmpName.Enabled = False
        TBSearchSql.Enabled = True
        objCtl = CType(FindControl("CBEPayment"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objCtl = CType(FindControl("CBAutoBid"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objCtl = CType(FindControl("CBAutoTempPay"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objCtl = CType(FindControl("CBSelfProdFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objddl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If
        objddl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If
        objddl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If

        objtb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objtb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objtb = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If

        objddl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If
        objtb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objtb = CType(FindControl("TBAcmRequireDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objCtl = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If
        objtb = CType(FindControl("TBAcmReserveWordNum"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objtb = CType(FindControl("txtacmExt"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        ' The upload control is hidden while browsing.
        Dim objfile As Global.Sys.FileUploadManager.ServerControl.FileUploadManagerX
        objfile = FindControl("FileUploadManagerX1")
        If Not objfile Is Nothing Then
            objfile.Visible = False
        End If
        objddl = CType(FindControl("DDLAcmFormName"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If

        objtb = CType(FindControl("TBAcmMoney1"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Enabled = False
        End If
        objCtl = CType(FindControl("CBAcmAddInMisFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Enabled = False
        End If

        objddl = CType(FindControl("DDLBPMAccount"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.Enabled = False
        End If
        ' Send is available only in the browsing state, because BtnAddStatus disables it.
        BtnSend.Enabled = True
    End Sub

    ''' <summary>
    ''' Empties the form's fields, checkboxes and tooltips. With parReSetFlag True (the default is
    ''' False), it also fills new-record defaults. The mark and require dates get today's date,
    ''' formatted as a year/month/day string and passed through BaseBiz.WDateToCDate. TBCateGrpFlag
    ''' gets strCateGrpFlag and TBEmpName gets strDefUserName. With False, those fields are blanked
    ''' instead.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' Tooltips are cleared together with values, so hover text from the previous record does
        ' not stay on an empty field.
        TBAcmWordNum.Text = ""
        TBAcmWordNum.ToolTip = ""
        Dim objtb As TextBox
        objtb = CType(FindControl("TBWordSubNum"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        TBAcmTopWordNum.Text = ""
        TBAcmTopWordNum.ToolTip = ""
        objtb = CType(FindControl("TBPayName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        TBAcmMoney.Text = ""
        Dim objddl As DropDownList
        objddl = CType(FindControl("DDLStaffName"), DropDownList)
        If Not objddl Is Nothing Then
            ' The staff list loses all its items, not just its selection, so it has to be
            ' repopulated before anything can be picked again.
            objddl.Items.Clear()
        End If
        If parReSetFlag Then
            ' The date is the server's current date (Date.Today), not the client's. The text
            ' placed in the box is whatever WDateToCDate returns for the formatted string.
            TBAcmMarkDate.Text = BaseBiz.WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            objtb = CType(FindControl("TBAcmRequireDate"), TextBox)
            If Not objtb Is Nothing Then
                objtb.Text = BaseBiz.WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
            End If
            objtb = CType(FindControl("TBCateGrpFlag"), TextBox)
            If Not objtb Is Nothing Then
                objtb.Text = strCateGrpFlag
            End If
            TBEmpName.Text = strDefUserName
        Else
            TBAcmMarkDate.Text = ""
            TBEmpName.Text = ""
            objtb = CType(FindControl("TBAcmRequireDate"), TextBox)
            If Not objtb Is Nothing Then
                objtb.Text = ""
            End If
            objtb = CType(FindControl("TBCateGrpFlag"), TextBox)
            If Not objtb Is Nothing Then
                objtb.Text = ""
            End If
        End If
        objtb = CType(FindControl("TBAcmMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objtb = CType(FindControl("TBAcmSubMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        ' The work department is reset only when the list has items, because setting SelectedIndex
        ' 0 on an empty list would throw.
        If DDLWorkDep.Items.Count > 0 Then
            DDLWorkDep.SelectedIndex = 0
        End If
        ' Only three of the four pass checkboxes are cleared here. CBAcmUnitPassFlag keeps
        ' whatever state it had.
        CBAccPassFlag.Checked = False
        CBAccPassFlag.ToolTip = ""
        CBAcmPassFlag.Checked = False
        CBAcmPassFlag.ToolTip = ""
        CBSecrearyFlag.Checked = False
        CBSecrearyFlag.ToolTip = ""
        Dim objCtl As CheckBox
        objCtl = FindControl("CBAllowanceFlag")
        If Not objCtl Is Nothing Then
            objCtl.Checked = False
            objCtl.ToolTip = ""
        End If
        objCtl = FindControl("CBDocFlag")
        If Not objCtl Is Nothing Then
            objCtl.ToolTip = ""
            objCtl.Checked = False
        End If
        ' This changes CBAcmActKind's enabled state rather than its value. It is the reason
        ' TxtClear must come before BtnAddStatus when a record is being opened for input.
        ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", False)
        objCtl = FindControl("CBSeparateFlag")
        If Not objCtl Is Nothing Then
            objCtl.ToolTip = ""
            objCtl.Checked = False
        End If
        objCtl = FindControl("CBAddVisa")
        If Not objCtl Is Nothing Then
            objCtl.ToolTip = ""
            objCtl.Checked = False
        End If

        LBShowAllAcmWord.Text = ""
        objCtl = FindControl("CBEPayment")
        If Not objCtl Is Nothing Then
            objCtl.Checked = False
            objCtl.ToolTip = ""
        End If
        objCtl = FindControl("CBAutoBid")
        If Not objCtl Is Nothing Then
            objCtl.ToolTip = ""
            objCtl.Checked = False
        End If
        objCtl = FindControl("CBAutoTempPay")
        If Not objCtl Is Nothing Then
            objCtl.Checked = False
            objCtl.ToolTip = ""
        End If
        objCtl = FindControl("CBSelfProdFlag")
        If Not objCtl Is Nothing Then
            objCtl.ToolTip = ""
            objCtl.Checked = False
        End If
        objddl = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not objddl Is Nothing Then
            ' SelectedIndex -1 removes the selection from the drop-down. The browser then shows
            ' the first item.
            objddl.SelectedIndex = -1
        End If
        objddl = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.SelectedIndex = -1
        End If

        objddl = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.SelectedIndex = -1
        End If

        objtb = CType(FindControl("TBAcpPayHour"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objtb = CType(FindControl("TBAcpReturnDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objtb = CType(FindControl("TBAcpPrePayDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If

        objddl = CType(FindControl("DDLRequireDep"), DropDownList)
        If Not objddl Is Nothing Then
            objddl.SelectedIndex = -1
        End If
        objtb = CType(FindControl("TBRequireUserName"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        ' The pass date and pass memo are cleared here even though neither status routine changes
        ' whether they can be edited.
        objtb = CType(FindControl("TBAcmPassDate"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objtb = CType(FindControl("TBAcmPassMemo"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objCtl = CType(FindControl("CBAcmReserveFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Checked = False
            objCtl.ToolTip = ""
        End If
        objtb = CType(FindControl("TBAcmReserveWordNum"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objtb = CType(FindControl("txtacmExt"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        Dim objfile As Global.Sys.FileUploadManager.ServerControl.FileUploadManagerX
        objfile = FindControl("FileUploadManagerX1")
        If Not objfile Is Nothing Then
            ' For the upload control, its Start method is called rather than a text value being
            ' reset.
            objfile.Start()
        End If
        ' The second money box is cleared separately from TBAcmMoney, which is cleared near the
        ' top of this routine.
        objtb = CType(FindControl("TBAcmMoney1"), TextBox)
        If Not objtb Is Nothing Then
            objtb.Text = ""
        End If
        objCtl = CType(FindControl("CBAcmAddInMisFlag"), CheckBox)
        If Not objCtl Is Nothing Then
            objCtl.Checked = False
            objCtl.ToolTip = ""
        End If


    End Sub
#End Region

End Class
