' Moves values between the page's controls, the embedded objCtrl1 to objCtrl7 objects and
' ViewState, and decides which buttons and checkboxes the user may use. SetQuotFlag writes a flag
' with a user and time stamp into CBSecrearyFlag, and SetCBStatus reads them back, so that
' checkbox's tooltip carries the stamp between the two. CheckBtnFun clamps the grid selection and
' sets Add/Edit/Delete from the selected row's cells, the user level and the strModFlag rules in
' CheckBtnFun2. BaseBiz.CheckLockDate then has the last word. LoadDDLData fills the drop-down
' lists by mode and work status and ends with the staff list. GetCurrentData shows one record or
' clears the input area.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DB.BaseSql.DAT.BaseFun
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports DB.BaseSql.DAT

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    '建構人員編號、建構人員姓名、建構人員單位、登入人員姓名、登入人員編號...

#Region "所有宣告之變數-4"

    '申請資料輸入
    '申請單位資料輸入
    '產品資料輸入
    '主功能代碼、作業代碼

    '是否異動

#End Region

#Region "頁面控制項"
#End Region

#Region "所有的設定狀態的 Sub..."
    ''' <summary>
    ''' Shows a stored flag on CBSecrearyFlag. "1" ticks it and puts the user name in the tooltip,
    ''' plus "｜" and the time when a time is given. Any other value unticks it and empties the
    ''' tooltip. Example: "1", "U1", "T1" gives tooltip "U1｜T1". parPassMemo and parPassMoney are
    ''' not read here. It ends with CheckBtnFun because the ticked state feeds the mode "3" and "5"
    ''' button rules in CheckBtnFun2.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, _
                            ByRef parUserName As String, ByRef parDateTime As String, _
                            ByRef parPassMemo As String, ByRef parPassMoney As Double)
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.ToolTip = parUserName & ""
            If parDateTime <> "" Then
                CBSecrearyFlag.ToolTip &= "｜" & parDateTime
            Else
                CBSecrearyFlag.ToolTip &= parDateTime
            End If
        Else
            CBSecrearyFlag.Checked = False
            CBSecrearyFlag.ToolTip = ""
        End If
        Call CheckBtnFun()
    End Sub

    '2005.07.27
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        If CBSecrearyFlag.Checked = True Then
            ' Inside this branch the box is ticked, so the result is always "1".
            parQuot = IIf(CBSecrearyFlag.Checked = True, "1", "0")
            ' An empty tooltip means the box was ticked on this page rather than loaded, so the
            ' current login user and the current time become the stamp.
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                ' Assigning DateTime.Now to a String stores it in the current culture's date
                ' format.
                parDateTime = DateTime.Now
            Else
                ' Splits on the full-width bar that SetQuotFlag inserts. "U1｜T1" gives user "U1"
                ' and time "T1".
                If CBSecrearyFlag.ToolTip.IndexOf("｜") >= 0 Then
                    Dim str1 As String() = CBSecrearyFlag.ToolTip.Split("｜")
                    parUserName = str1(0)
                    parDateTime = str1(1)
                Else
                    ' No separator means SetQuotFlag had no time, so the whole tooltip is the user
                    ' name and the time stays empty.
                    parUserName = CBSecrearyFlag.ToolTip
                    parDateTime = ""
                End If
            End If
        Else
            ' An unticked box clears the flag and both stamp values.
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    '將畫面上的值取出放到變數內部
    Private Sub SetAcmMarkDateForObj(ByRef parAcmMarkDate As String)
        ' The date text is copied as typed, without any format check.
        parAcmMarkDate = TBAcmMarkDate.Text
    End Sub

    '將畫面上的總核定數量填入obj的總核定數量
    Private Sub SetAllAcmProdFac()
        If Not objCtrl3 Is Nothing Then '產品資料
            If Not objCtrl1 Is Nothing Then '申請總金額
                objCtrl3.strAcmProdFac1 = objCtrl1.GetAcmProdFac1 '廠商代號1
                objCtrl3.strAcmProdFac2 = objCtrl1.GetAcmProdFac2 '廠商代號2
                objCtrl3.strAcmProdFac3 = objCtrl1.GetAcmProdFac3 '廠商代號3
                objCtrl3.strAcmProdFac = objCtrl1.GetAcmProdFac '總核定廠商
                ' Appending "" turns Nothing into "", so Val gives 0 instead of failing. Val also
                ' keeps only a leading number, so "120abc" gives 120.
                objCtrl3.dblAcmProdMoney = Val(objCtrl1.GetAcmProdMoney & "") '總核定金額1
                objCtrl3.dblAcmProdMoney1 = Val(objCtrl1.GetAcmProdMoney1 & "") '總核定金額2
                objCtrl3.dblAcmProdMoney2 = Val(objCtrl1.GetAcmProdMoney2 & "") '總核定金額3
                objCtrl3.dblAcmProdMoney3 = Val(objCtrl1.GetAcmProdMoney3 & "") '總核定金額4
                ' The quantity is assigned without the Val conversion used for the amounts.
                objCtrl3.dblAcmProdQty = objCtrl1.GetMaxProdQty '取得數量
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the shared page state into each embedded control that exists, skipping any that is
    ''' Nothing. That state is the ViewState work status, the default year and month, and the record
    ''' number. The record number is kept in TBAcmWordNum's tooltip, and Val turns an empty tooltip
    ''' into 0.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        '申請資料輸入
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                ' ProdUC_SetFormName is a page method and is not a member of objCtrl1, even though
                ' it is called inside the With block.
                Call ProdUC_SetFormName()
            End With
        End If
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetWorkStatus = ViewState("strWorkStatus")
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
                ' Only objCtrl2 also receives the kind number, the budget department and both
                ' modify flags.
                .strCtrlAcmKidNum = strDefKidNum
                .strCtrlModFlag = strModFlag
                .strCtrlBgtDepNo = strDefDepNo
                .strCtrlCheckModFlag = strCheckModFlag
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
                ' The sub-number is fixed at 0 for this control, as it is for objCtrl5, objCtrl6
                ' and objCtrl7.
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
                '暫付款程式的設定
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = 1 '只有一筆暫付款
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                ' The temporary-payment control gets strAtkCodeForTmpPay, while objCtrl4 gets
                ' strAtkCode.
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If
    End Sub

#End Region

#Region "所有檢查資料有效性的 Sub..."

    ''' <summary>
    ''' Keeps SelectedIndex in the range 0 to Count-1. With 3 rows, index 5 becomes 2 and index -1
    ''' becomes 0. With an empty grid, an index of 0 or more becomes -1 and a negative one becomes
    ''' 0, so callers still test Items.Count.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub
    '取得所選資料列的資料，設定輸入區的資料
    Private Sub CheckBtnFun()
        CheckGrid1IndexValide() ' 1.檢查所選資料列是否超過目前的資料列數...
        '2.控制三個按鈕(新增、修改、刪除)的可用性(Enabled)...
        '3.控制界面的可用性(Enable)... 1. 當輸入模式時，則其他界面需Disable...
        '                               2. 若查無資料或是資料已經有覈定，是(經辦、承辦、主官的審定可以異動)...
        '                               3. 若查無資料或是資料在總務已審定，是(經辦、承辦的草擬可以異動，明細不能異動但主官可以看到金額資料!!!)...
        Dim sQuot As String = IIf(CBAutoBid.Checked = True, "1", "0")
        '查詢是否已經有產生暫付款
        Dim sQuot1 As String = IIf(CBAutoTempPay.Checked = True, "1", "0")
        If sQuot = "1" Or sQuot1 = "1" Then
        End If
        If DataGrid1.Items.Count > 0 Then
            ' strDefUserLevel is a string compared with 2, so VB converts it to a number. An empty
            ' level or a level above 2 goes through the row rules. Any other level enables Add,
            ' Edit and Delete outright.
            If strDefUserLevel = "" OrElse strDefUserLevel > 2 Then
                If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                    ' A row qualifies when any of cells 10, 11 or 12 holds a positive number and
                    ' cell 15 is 0. Example: cells 10=500, 11=0, 12=0, 15=0 qualifies. The same
                    ' row with cell 15=1 does not.
                    If (Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(10).Text) > 0 Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text) > 0 Or Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) > 0) And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(15).Text) = 0 Then
                        ' A qualifying row stays editable only if CBAutoBid is ticked and cell 12
                        ' is 0, or if CBAutoTempPay is ticked. CheckBtnFun2 may still disable the
                        ' buttons afterwards.
                        If (sQuot = "1" And Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text) = 0) Or (sQuot1 = "1") Then
                            BtnDelete.Enabled = True
                            BtnEdit.Enabled = True
                            Call CheckBtnFun2()
                        Else
                            ' Besides the buttons, both pass checkboxes are locked so the row's
                            ' flags cannot change either.
                            BtnDelete.Enabled = False
                            BtnEdit.Enabled = False
                            CBAccPassFlag.Enabled = False
                            CBAcmUnitPassFlag.Enabled = False
                        End If
                    Else
                        ' A row that does not qualify skips the auto-bid test and goes straight to
                        ' the mode rules.
                        Call CheckBtnFun2()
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
        ' Runs last, so the lock-date rule overrides every Enabled value set above. It gets the
        ' Edit and Delete buttons directly.
        Call BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)
    End Sub

    ''' <summary>
    ''' Sets the buttons and flag checkboxes by strModFlag. Each mode may tick only its own flag.
    ''' Editing closes once a later or higher flag is ticked.
    ''' </summary>
    Private Sub CheckBtnFun2()

        Select Case strModFlag
            Case "2"
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
                CBAccPassFlag.Enabled = True
                ' AutoPostBack makes ticking the flag post back at once, so the server can react
                ' to it.
                CBAccPassFlag.AutoPostBack = True
                CBAcmPassFlag.Enabled = False
            Case "3"
                ' In mode "3" the secretary flag and editing are locked once either pass flag is
                ' ticked.
                If CBAccPassFlag.Checked = True Or CBAcmPassFlag.Checked = True Then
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
                ' Not (A = False And B = False) is the same as A Or B. So mode "5" locks when
                ' either pass flag is ticked or the secretary flag is ticked.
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
                ' For any other mode, any one of the four flags being ticked locks Edit and
                ' Delete.
                If Not (CBAccPassFlag.Checked = False AndAlso CBAcmPassFlag.Checked = False AndAlso CBSecrearyFlag.Checked = False) OrElse CBAcmUnitPassFlag.Checked = True Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                Else
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
        End Select
    End Sub

#End Region

    ' 1. 載入下拉選單資料-載入項目資料
    ' 2. 載入下拉選單資料-載入計畫年度
    ' 3. 載入下拉選單資料-載入廠商名稱
    ' 4. 載入下拉選單資料-載入人員姓名，所有人員資料
    Private Sub LoadDDLData()
        ' Each list is looked up with FindControl. A list that is not on the page comes back as
        ' Nothing and is skipped.
        Dim tmpDDL As WebControls.DropDownList
        '產品單位
        tmpDDL = CType(FindControl("DDLAcmProdDepCode"), DropDownList)
        If Not tmpDDL Is Nothing Then
            Dim dtTable As DataTable = codBaseItems.GetBaseItemsDT("01")
            ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, False)
        End If
        '採購方式
        tmpDDL = CType(FindControl("DDLAcmVisaKind"), DropDownList)
        If Not tmpDDL Is Nothing Then
            Dim dtTable As DataTable = codVisaKind.GetVisaKindDT(, , "1")
            ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, False)
        End If
        '產品採購方式
        tmpDDL = CType(FindControl("DDLAcmProdMethod"), DropDownList)
        If Not tmpDDL Is Nothing Then
            Dim dtTable As DataTable = codProdMethod.GetProdMethodDT
            ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, False)
        End If
        '取得填寫月份的-1開始日期
        Dim strBasicDataMaxStopDate As String = GetBasicDataStopDate(intDefYear, intDefMonth)
        ' Modes "2" and "3" load the full department list into both department lists. Other modes
        ' can restrict the handling department by strLoadWorkDepFlag.
        If strModFlag = "2" Or strModFlag = "3" Then
            '覈定單位
            tmpDDL = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not tmpDDL Is Nothing Then
                Dim dtTable As DataTable = BasicDataDT.GetDepDT(, , , strBasicDataMaxStopDate)
                ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, True)
                ' The default department is preselected only when adding. In edit mode the
                ' selection is left to the code that shows the record.
                If ViewState("strWorkStatus") = "add" Then
                    tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefDepNo)
                End If
            End If
            tmpDDL = CType(FindControl("DDLWorkDep"), DropDownList)
            If Not tmpDDL Is Nothing Then
                Dim dtTable As DataTable = BasicDataDT.GetDepDT(, , , strBasicDataMaxStopDate)
                ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, True)
                If ViewState("strWorkStatus") = "add" Then
                    tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefDepNo)
                End If
            End If
        Else
            '單位
            tmpDDL = CType(FindControl("DDLRequireDep"), DropDownList)
            If Not tmpDDL Is Nothing Then
                Dim dtTable As DataTable = BasicDataDT.GetDepDT(, , , strBasicDataMaxStopDate)
                ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , False, True)
                If ViewState("strWorkStatus") = "add" Then
                    tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefDepNo)
                End If
            End If

            If strLoadWorkDepFlag = "0" Then
                '經辦單位
                tmpDDL = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not tmpDDL Is Nothing Then
                    ' Only this branch passes strDefDepNo as an extra argument to GetDepDT, so
                    ' this list is built differently from the full list used elsewhere.
                    Dim dtTable As DataTable = BasicDataDT.GetDepDT(, strDefDepNo, , strBasicDataMaxStopDate)
                    ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , True, True)
                    If ViewState("strWorkStatus") = "add" Then
                        tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefDepNo)
                    End If
                End If
            Else
                '經辦單位
                tmpDDL = CType(FindControl("DDLWorkDep"), DropDownList)
                If Not tmpDDL Is Nothing Then
                    Dim dtTable As DataTable = BasicDataDT.GetDepDT(, , , strBasicDataMaxStopDate)
                    ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , True, True)
                    If ViewState("strWorkStatus") = "add" Then
                        tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefDepNo)
                    End If
                End If
            End If
            ' Outside modes "2" and "3", changing the handling department does not post back.
            DDLWorkDep.AutoPostBack = False
        End If
        '請購單名稱
        tmpDDL = CType(FindControl("DDLAcmFormName"), DropDownList)
        If Not tmpDDL Is Nothing Then
            ' The three form names use the same text and value, so FindIdx can match the label
            ' text held in LBNowFormName.
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(New ListItem("請購單", "請購單"))
            tmpDDL.Items.Add(New ListItem("請修單", "請修單"))
            tmpDDL.Items.Add(New ListItem("費用申請單", "費用申請單"))
            Dim lbForm As Label = CType(FindControl("LBNowFormName"), Label)
            If ViewState("strWorkStatus") = "edit" Then
                If Not lbForm Is Nothing Then
                    tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, lbForm.Text)
                End If
            End If
        End If
        tmpDDL = CType(FindControl("DDLBPMAccount"), DropDownList)
        Dim objFlowWebService As New UI.FlowWebService.Web.FlowWebService
        Dim edtTable As DataTable = objFlowWebService.GetBPMUsersData(strLoginUserNo)
        If Not tmpDDL Is Nothing Then
            tmpDDL.Items.Clear()
            ' A leading entry with an empty value lets no account be chosen when nothing matches.
            tmpDDL.Items.Add(New ListItem("......", ""))
            For Each theRow As DataRow In edtTable.Rows
                ' Each row from GetBPMUsersData becomes an item showing DisplayName and keyed by
                ' Account.
                tmpDDL.Items.Add(New ListItem(theRow("DisplayName"), theRow("Account")))
            Next
            Dim lbAccount As Label = CType(FindControl("LBNowBPMAccount"), Label)
            If ViewState("strWorkStatus") = "edit" Then
                If Not lbAccount Is Nothing Then
                    ' In edit mode the account saved in LBNowBPMAccount is reselected.
                    tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, lbAccount.Text)
                End If
            End If
        End If
        ' The staff list is loaded last. In modes "2" and "3" it reads the budget department from
        ' objCtrl2.
        Call LoadDDLStaffData()
    End Sub

    ''' <summary>
    ''' Fills the staff list by strModFlag and puts the chosen person's phone into TBTel.
    ''' </summary>
    Private Sub LoadDDLStaffData()
        Dim tmpDDL As WebControls.DropDownList
        tmpDDL = CType(FindControl("DDLStaffName"), DropDownList)
        If Not tmpDDL Is Nothing Then
            Select Case strModFlag
                Case "2", "3"
                    ' objCtrl2 is used without a Nothing check here, so it must exist in these
                    ' modes.
                    Dim strBgtDepNo As String = objCtrl2.GetBgtDep
                    Dim dtTable As DataTable = BasicData.GetStaffDataForDDL(1, strBgtDepNo)
                    ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , True, False)

                    If ViewState("strWorkStatus") = "add" Then
                        tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefUserNo)
                        Dim tmpTextBox As TextBox = CType(FindControl("TBTel"), TextBox)
                        If Not tmpTextBox Is Nothing Then
                            ' The phone is looked up only when adding, from whichever staff member
                            ' FindIdx selected.
                            tmpTextBox.Text = GetWorkUserTel(tmpDDL.SelectedValue)
                        End If
                    End If
                Case "5"
                    ' Mode "5" lists the staff of the default department instead of the budget
                    ' department.
                    Dim dtTable As DataTable = BasicData.GetStaffDataForDDL(1, strDefDepNo)
                    ToolsFun.WebDDListFun.SetItems(tmpDDL, dtTable, , , True, False)

                    If ViewState("strWorkStatus") = "add" Then
                        tmpDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(tmpDDL.Items, strDefUserNo)
                        Dim tmpTextBox As TextBox = CType(FindControl("TBTel"), TextBox)
                        If Not tmpTextBox Is Nothing Then
                            tmpTextBox.Text = GetWorkUserTel(tmpDDL.SelectedValue)
                        End If
                    End If

                Case Else
                    ' Other modes offer only the current default user, and the phone is filled in
                    ' every time, not just when adding.
                    Dim tmpListItem As New ListItem
                    tmpListItem.Text = strDefUserNo & " " & strDefUserName
                    tmpListItem.Value = strDefUserNo
                    With tmpDDL
                        .Items.Clear()
                        .Items.Add(tmpListItem)
                    End With
                    Dim tmpTextBox As TextBox = CType(FindControl("TBTel"), TextBox)
                    If Not tmpTextBox Is Nothing Then
                        tmpTextBox.Text = GetWorkUserTel(tmpDDL.SelectedValue)
                    End If
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Reads the main records for the default year and kind, filtered by the optional number or
    ''' word number. The first row is shown with ShowGridSelectData, and an empty result clears the
    ''' inputs through TxtClear(False). parWhereTxt and parOrderTxt are not passed on.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, _
                                      Optional ByVal parAcmWordNum As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing)
        Dim dtTmp As New DataTable
        dtTmp = BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, , parAcmNo, parAcmWordNum)
        With dtTmp
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            Else
                TxtClear(False)
            End If
            ' The table is released once its first row has been copied to the screen.
            .Dispose()
        End With
    End Sub

End Class
