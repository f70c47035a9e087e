' Code-behind for the FrmCysalinApply page that keeps its buttons, lists and child controls in
' step with the record shown in DataGrid1 and with the page state. Much of it hinges on
' ViewState("strWorkStatus"): button permissions are worked out only outside "add" and "edit", by
' CheckBtnFun and then CheckBtnFun2, which read the selected grid row, the approval checkboxes and
' strModFlag. The objCtrl fields are fed from page state by SetAllCtrlVariable, and objCtrl2 and
' objCtrl3 exchange values with the page through event handlers. PreRenderComplete detaches those
' handlers and clears every control reference at the end of each request. LoadDDLData fills the
' department lists before calling LoadDDLStaffData, so the staff list is filled last.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebControlTools
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs after all control events of the request, so the button state it sets reflects any
    ''' changes those events made. It then detaches the objCtrl2 and objCtrl3 handlers before
    ''' clearing the references, so those controls no longer call back into this page.
    ''' </summary>
    Private Sub FrmProdApply_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' Buttons are recalculated only outside add and edit; while editing they keep the state
        ' the edit code gave them.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If

        ' The ToolTip holds the record number; Val makes it numeric, so "123" gives acmno=123 and
        ' a non-numeric tooltip gives 0.
        If TBAcmWordNum.ToolTip <> "" Then
            strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & _
                            "&acmno=" & Val(TBAcmWordNum.ToolTip)
        End If

        Dim objDataGrid As DataGrid
        objDataGrid = DataGrid1
        ' An empty grid always disables printing; with rows, printing is enabled only outside add
        ' and edit, and otherwise keeps its earlier state.
        If DataGrid1.Items.Count = 0 Then
            BtnPrint1.Disabled = True
        Else
            If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
                BtnPrint1.Disabled = False
            End If
        End If
        objDataGrid = Nothing

        ' bolAllowAdd is compared as a string, so only the text "0" turns adding off.
        If bolAllowAdd = "0" Then BtnAdd.Enabled = False

        If Not objCtrl3 Is Nothing Then RemoveHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
        If Not objCtrl3 Is Nothing Then RemoveHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
        If Not objCtrl3 Is Nothing Then RemoveHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag

        If Not objCtrl2 Is Nothing Then RemoveHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
        If Not objCtrl2 Is Nothing Then RemoveHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
        If Not objCtrl2 Is Nothing Then RemoveHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
        If Not objCtrl2 Is Nothing Then RemoveHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum


        objTmpCtrl1 = Nothing
        objTmpCtrl2 = Nothing
        objTmpCtrl3 = Nothing
        ' Of the temporary controls only objTmpCtrl4 is disposed; the rest are just dropped.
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

    ''' <summary>
    ''' Handler for objCtrl3.SetQuotFlag, and the inverse of SetCBStatus. When parQuot is "1" it
    ''' ticks CBSecrearyFlag and stores "name｜time" in its ToolTip, which is the format SetCBStatus
    ''' later splits. Other values clear both. It ends with CheckBtnFun because the secretary flag
    ''' decides whether editing is locked in several modes.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, _
                            ByRef parPassMemo As String, ByRef parPassMoney As Double)
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.ToolTip = parUserName & ""
            If parDateTime <> "" Then
                CBSecrearyFlag.ToolTip = CBSecrearyFlag.ToolTip & "｜" & parDateTime
            Else
                ' When the time is empty, no separator is added. The tooltip then holds just
                ' the name, or nothing.
                CBSecrearyFlag.ToolTip = CBSecrearyFlag.ToolTip & parDateTime
            End If
        Else
            CBSecrearyFlag.Checked = False
            CBSecrearyFlag.ToolTip = ""
        End If
        CheckBtnFun()
    End Sub

    ''' <summary>
    ''' Handler for objCtrl3.GetCBStatus, which fills the ByRef arguments from CBSecrearyFlag. An
    ''' unchecked box returns "0" with empty name and time. A checked box with an empty ToolTip is
    ''' treated as newly ticked, so it returns the login user and the current time converted to
    ''' text.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        If CBSecrearyFlag.Checked = True Then
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = Date.Now
            Else
                ' A tooltip without the full-width bar holds only a name, and is passed back
                ' whole as the user name with an empty time.
                If CBSecrearyFlag.ToolTip.IndexOf("｜") >= 0 Then
                    ' A tooltip of "A｜B" gives user "A" and time "B"; any parts after a second bar
                    ' are dropped.
                    Dim strSplit As String() = CBSecrearyFlag.ToolTip.Split("｜"c)
                    parUserName = strSplit(0)
                    parDateTime = strSplit(1)
                Else
                    parUserName = CBSecrearyFlag.ToolTip
                    parDateTime = ""
                End If
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    ''' <summary>
    ''' Handler for objCtrl2.GetAcmMarkDate; it hands back the raw text of TBAcmMarkDate without
    ''' checking it.
    ''' </summary>
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        parAcmMarkDate = TBAcmMarkDate.Text
    End Sub

    ''' <summary>
    ''' Handler for objCtrl3.GetAcmProdFac, which copies values from objCtrl1 into objCtrl3 and does
    ''' nothing unless both controls exist. Appending "" turns a Nothing amount into "", which Val
    ''' reads as 0; Val also reads "12.5x" as 12.5.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        If Not objCtrl3 Is Nothing AndAlso Not objCtrl1 Is Nothing Then
            objCtrl3.strAcmProdFac1 = objCtrl1.GetAcmProdFac1
            objCtrl3.strAcmProdFac2 = objCtrl1.GetAcmProdFac2
            objCtrl3.strAcmProdFac3 = objCtrl1.GetAcmProdFac3
            objCtrl3.strAcmProdFac = objCtrl1.GetAcmProdFac
            objCtrl3.dblAcmProdMoney = Val(objCtrl1.GetAcmProdMoney & "")
            objCtrl3.dblAcmProdMoney1 = Val(objCtrl1.GetAcmProdMoney1 & "")
            objCtrl3.dblAcmProdMoney2 = Val(objCtrl1.GetAcmProdMoney2 & "")
            objCtrl3.dblAcmProdMoney3 = Val(objCtrl1.GetAcmProdMoney3 & "")
            objCtrl3.dblAcmProdQty = objCtrl1.GetMaxProdQty
        End If
    End Sub

    ''' <summary>
    ''' Pushes the current work status, year, month and record number into each child control that
    ''' exists. The record number is Val of the TBAcmWordNum ToolTip, so an empty tooltip sends 0.
    ''' The sub-numbers are always 0, and objCtrl7 always gets pay number 1 for the default year.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
            End With
        End If

        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .strCtrlAcmKidNum = strDefKidNum
                .strCtrlModFlag = strModFlag
                .strCtrlBgtDepNo = strDefDepNo
            End With
        End If

        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCode
            End With
        End If

        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
            End With
        End If

        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
            End With
        End If

        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If
    End Sub

    ''' <summary>
    ''' Clamps SelectedIndex into the row range. With 5 rows, index 7 becomes 4 and index -1 becomes
    ''' 0.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Sets BtnEdit and BtnDelete, and sometimes the pass-flag checkboxes, for the selected grid
    ''' row. The result depends on the user level, the amounts in cells 10 to 12, cell 15, and the
    ''' optional CBAutoBid and CBAutoTempPay checkboxes.
    ''' </summary>
    Private Sub CheckBtnFun()
        Dim CBAutoBid As CheckBox = FindControl("CBAutoBid")
        Dim strAutoBid As String
        ' If a checkbox is not on the page, its string stays Nothing, so the later comparisons
        ' with "1" are false.
        If Not CBAutoBid Is Nothing Then strAutoBid = IIf(CBAutoBid.Checked = True, "1", "0")
        Dim CBAutoTempPay As CheckBox = FindControl("CBAutoTempPay")
        Dim strAutoTempPay As String
        If Not CBAutoTempPay Is Nothing Then strAutoTempPay = IIf(CBAutoTempPay.Checked = True, "1", "0")

        If DataGrid1.Items.Count > 0 Then
            ' VB compares the level string numerically here. An empty level or a level above 2
            ' goes through the row checks; level 1 or 2 skips them and gets Add, Edit and Delete
            ' enabled.
            If strDefUserLevel = "" OrElse strDefUserLevel > 2 Then
                ' The row checks use non-short-circuit And and Or, so every cell is read; this
                ' guard keeps all of them inside the item range.
                If (DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count) Then
                    ' A row with any positive amount in cells 10 to 12 and a zero in cell 15 is
                    ' editable only under an auto option. For example, cell 10 "3", cell 12 "0",
                    ' cell 15 "0" with CBAutoBid ticked passes on to CheckBtnFun2. The same row
                    ' with neither option ticked disables Edit, Delete and both pass flags.
                    If (Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(10).Text) > 0 _
                        Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 _
                        Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0) And _
                        Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(15).Text) = 0 Then
                        If (strAutoBid = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) = 0) _
                            Or strAutoTempPay = "1" _
                            Then
                            BtnDelete.Enabled = True
                            BtnEdit.Enabled = True
                            CheckBtnFun2()
                        Else
                            BtnDelete.Enabled = False
                            BtnEdit.Enabled = False
                            CBAccPassFlag.Enabled = False
                            CBAcmUnitPassFlag.Enabled = False
                        End If
                    Else
                        CheckBtnFun2()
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
        Else
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If

        ' Runs after every branch and receives both buttons, so anything CheckLockDate changes on
        ' them overrides the state set above.
        BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)
    End Sub

    ''' <summary>
    ''' Adjusts the buttons by strModFlag. Mode "2" always allows edit and delete and enables
    ''' CBAccPassFlag with postback. Mode "3" locks editing once either pass flag is ticked and
    ''' otherwise enables CBSecrearyFlag. Mode "5" also locks when the secretary flag is ticked and
    ''' otherwise enables CBAcmUnitPassFlag. Any other mode locks when any of the four flags is
    ''' ticked.
    ''' </summary>
    Private Sub CheckBtnFun2()
        Select Case strModFlag
            Case "2"
                Me.BtnEdit.Enabled = True
                Me.BtnDelete.Enabled = True
                Me.CBAccPassFlag.Enabled = True
                Me.CBAccPassFlag.AutoPostBack = True
                Me.CBAcmPassFlag.Enabled = False
            Case "3"
                If CBAccPassFlag.Checked OrElse CBAcmPassFlag.Checked Then
                    CBSecrearyFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBSecrearyFlag.Enabled = True
                    CBSecrearyFlag.AutoPostBack = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case "5"
                ' Reads as: lock if CBAccPassFlag, CBAcmPassFlag or CBSecrearyFlag is checked.
                If Not (CBAccPassFlag.Checked = False AndAlso CBAcmPassFlag.Checked = False) OrElse CBSecrearyFlag.Checked = True Then
                    CBAcmUnitPassFlag.Enabled = False
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    CBAcmUnitPassFlag.Enabled = True
                    CBAcmUnitPassFlag.AutoPostBack = True
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            Case Else
                If Not (CBAccPassFlag.Checked = False AndAlso CBAcmPassFlag.Checked = False _
                    AndAlso CBSecrearyFlag.Checked = False) OrElse CBAcmUnitPassFlag.Checked Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Fills the drop-down lists, skipping any not found on the page. The department lists use the
    ''' stop date for the default year and month. In add mode each department list preselects
    ''' strDefDepNo.
    ''' </summary>
    Private Sub LoadDDLData()
        Dim dt As DataTable
        Dim objDDList As DropDownList
        objDDList = FindControl("DDLAcmProdDepCode")
        If Not objDDList Is Nothing Then
            dt = codBaseItems.GetBaseItemsDT("01", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            SetItems(objDDList, dt, Nothing, Nothing, False, False)
        End If

        objDDList = FindControl("DDLAcmVisaKind")
        If Not objDDList Is Nothing Then
            dt = codVisaKind.GetVisaKindDT(Nothing, Nothing, "1", Nothing, Nothing, Nothing, Nothing)
            SetItems(objDDList, dt, Nothing, Nothing, False, False)
        End If

        objDDList = FindControl("DDLAcmProdMethod")
        If Not objDDList Is Nothing Then
            dt = codProdMethod.GetProdMethodDT(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            SetItems(objDDList, dt, Nothing, Nothing, False, False)
        End If

        Dim strBasicDataStopDate As String = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth)
        ' Modes "2" and "3" load the unfiltered department table into both lists with the same
        ' SetItems options.
        If strModFlag = "2" OrElse strModFlag = "3" Then
            objDDList = FindControl("DDLRequireDep")
            If Not objDDList Is Nothing Then
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBasicDataStopDate, 0, False, Nothing, Nothing)
                SetItems(objDDList, dt, Nothing, Nothing, False, True)
                If Me.ViewState("strWorkStatus") = "add" Then
                    objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefDepNo, False)
                End If
            End If

            objDDList = FindControl("DDLWorkDep")
            If Not objDDList Is Nothing Then
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBasicDataStopDate, 0, False, Nothing, Nothing)
                SetItems(objDDList, dt, Nothing, Nothing, False, True)
                If Me.ViewState("strWorkStatus") = "add" Then
                    objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefDepNo, False)
                End If
            End If
        Else
            objDDList = FindControl("DDLRequireDep")
            If Not objDDList Is Nothing Then
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBasicDataStopDate, 0, False, Nothing, Nothing)
                SetItems(objDDList, dt, Nothing, Nothing, False, True)
                If Me.ViewState("strWorkStatus") = "add" Then
                    objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefDepNo, False)
                End If
            End If

            ' With flag "0" the work-department query gets strDefDepNo as its second argument; any
            ' other value passes Nothing, as the requiring-department query does.
            If strLoadWorkDepFlag = "0" Then     '0表全部載入，1表空白
                objDDList = FindControl("DDLWorkDep")
                If Not objDDList Is Nothing Then
                    dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, strBasicDataStopDate, 0, False, Nothing, Nothing)
                    SetItems(objDDList, dt, Nothing, Nothing, True, True)
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefDepNo, False)
                    End If
                End If
            Else
                objDDList = FindControl("DDLWorkDep")
                If Not objDDList Is Nothing Then
                    dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBasicDataStopDate, 0, False, Nothing, Nothing)
                    SetItems(objDDList, dt, Nothing, Nothing, True, True)
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefDepNo, False)
                    End If
                End If
            End If
            ' Only outside modes "2" and "3" is DDLWorkDep's postback turned off.
            DDLWorkDep.AutoPostBack = False
        End If

        ' The staff list is filled last, after the department lists.
        LoadDDLStaffData()
    End Sub

    ''' <summary>
    ''' Fills DDLStaffName according to strModFlag and, in the cases below, fills TBTel with the
    ''' selected staff member's phone number.
    ''' </summary>
    Private Sub LoadDDLStaffData()
        Dim objDDList As DropDownList, dt As DataTable
        objDDList = FindControl("DDLStaffName")
        If Not objDDList Is Nothing Then
            Select Case strModFlag
                Case "2", "3"
                    ' In modes "2" and "3" objCtrl2 is used without a null check, so it must be
                    ' set before this method runs.
                    Dim sBgtDepNo As String = objCtrl2.GetBgtDep
                    dt = DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, sBgtDepNo)
                    SetItems(objDDList, dt, Nothing, Nothing, True, False)
                    Dim objTxtBox As TextBox
                    ' The default user is preselected and the phone filled only when adding;
                    ' otherwise the list is refilled and the phone left as is.
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefUserNo, False)
                        objTxtBox = Me.FindControl("TBTel")
                        If Not objTxtBox Is Nothing Then
                            objTxtBox.Text = GetWorkUserTel(objDDList.SelectedValue)
                        End If
                    End If
                Case "5"
                    dt = DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strDefDepNo)
                    SetItems(objDDList, dt, Nothing, Nothing, True, False)
                    Dim objTxtBox As TextBox
                    If Me.ViewState("strWorkStatus") = "add" Then
                        objDDList.SelectedIndex = FindIdx(objDDList.Items, strDefUserNo, False)
                        objTxtBox = Me.FindControl("TBTel")
                        If Not objTxtBox Is Nothing Then
                            objTxtBox.Text = GetWorkUserTel(objDDList.SelectedValue)
                        End If
                    End If
                ' Any other mode offers just the current user, shown as "number name", and fills
                ' the phone whatever the work status.
                Case Else
                    Dim objItem As New ListItem
                    objItem.Text = strDefUserNo & " " & strDefUserName
                    objItem.Value = strDefUserNo
                    Dim objTxtBox As TextBox
                    With objDDList
                        .Items.Clear()
                        .Items.Add(objItem)
                    End With
                    objTxtBox = Me.FindControl("TBTel")
                    If Not objTxtBox Is Nothing Then
                        objTxtBox.Text = GetWorkUserTel(objDDList.SelectedValue)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Looks up the main record for the default year and kind by number or word number, and shows
    ''' only the first row returned. No rows clears the fields through TxtClear(False). The table is
    ''' disposed once shown.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Int32 = -1, Optional ByVal parAcmWordNum As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As New DataTable
        dt = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", 0, 0, Nothing, Nothing, _
                                                    Nothing, -1, 0, 0, -1, Nothing, Nothing, Nothing, "0", Nothing, Nothing, Nothing, "1")

        With dt
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            Else
                TxtClear(False)
            End If
            .Dispose()
        End With
    End Sub

End Class
