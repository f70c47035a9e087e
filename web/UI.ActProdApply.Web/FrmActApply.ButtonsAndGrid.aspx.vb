Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports ToolsFun.WebDateFun

Imports BL.ActFun
Imports BL.ActFun.Biz

Imports DB.BaseSql.DAT
Imports DB.DbSum.DAT
Imports DB.ActComFun.DAT
Imports DB.Base.BIZ


Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set only after a successful add in BtnSave_Click: the year comes from intDefYear and the
    ''' number from TBAcmWordNum.ToolTip. Both are Integers despite the str prefix, so the ToolTip
    ''' text is converted on assignment.
    ''' </summary>
    Dim strAddAcmNo, strAddAcmYear As Integer
    ''' <summary>
    ''' Read only by LoadGrid1Data, and only when intHisListFlag is 2, to keep rows whose
    ''' M.acmTeaCode equals this value.
    ''' </summary>
    Dim strDefTeamNo As String

    ''' <summary>
    ''' These are typed As Object, so the EditData, CancelData and BtnAddStatus calls on them are
    ''' resolved at run time. Each one is tested for Nothing before use.
    ''' </summary>
    Dim objCtrl4, objCtrl5, objCtrl6, objCtrl7 As Object '2012/12/28 change to object

    ''' <summary>
    ''' When non-empty, LoadGrid1Data limits the grid to the single record with this acmWordNum and
    ''' clears the month and pass-status filters first.
    ''' </summary>
    Dim strAcmWordNum As String
    ''' <summary>
    ''' A value of "1" makes LoadGrid1Data keep only rows whose acmFormName is empty or null.
    ''' </summary>
    Dim strFormNameFlag As String
    ''' <summary>
    ''' A value of "1" turns on the funding-unit permission count check in both BtnEdit_Click and
    ''' BtnDelete_Click.
    ''' </summary>
    Dim strchkPowerFlag As String


#Region "Button"
    ''' <summary>
    ''' Grid links are set from the status left by the previous postback, because the status is not
    ''' yet "edit" here. The row is then validated, permission and other-unit approval are checked,
    ''' and only after all checks pass does the page enter edit mode.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        DisableGrid1LinkBtn()

        If DataGrid1.Items.Count > 0 Then
            ' A SelectedIndex of -1 (nothing picked) or one past the current page's item count
            ' both count as no selection. SelectedIndex is relative to the current page.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
            Else
                ' Cells(2) of the selected row holds the record number. Its text is converted to
                ' Integer implicitly, so non-numeric text would throw here.
                Dim intChkAcmNo As Integer = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text
                ' A result above zero is treated below as meaning the record uses another unit's
                ' budget and has already been approved.
                Dim intDepChk As Integer = DataChecker.CheckDepPassByOtherDep(intDefYear, intChkAcmNo, strDefDepNo, Nothing, Nothing)

                If strchkPowerFlag = "1" Then
                    ' The count is keyed on the word number shown in TBAcmWordNum and on the
                    ' current user. A power number of 0 is replaced by 1. Any count above zero
                    ' blocks the change.
                    Dim intNotPower As Integer = DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                    If intNotPower > 0 Then
                        WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                        Exit Sub
                    End If
                End If


                If strModFlag <> "2" AndAlso intDepChk > 0 Then '2012/1/31 若是結餘戶支用則允許修改(因帳戶付現為扣償還基金，故要使用其它經費)。
                    WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
                    Exit Sub
                End If

                ' The status is written only after every check has passed, so a rejected edit
                ' leaves the page in its previous mode.
                Me.ViewState("strWorkStatus") = "edit"

                BtnAddStatus()

                LoadDDLData()

                If Not objCtrl1 Is Nothing Then objCtrl1.EditData()
                If Not objCtrl2 Is Nothing Then objCtrl2.EditData()
                If Not objCtrl3 Is Nothing Then objCtrl3.EditData()
                '2012/12/28
                If Not objCtrl4 Is Nothing Then objCtrl4.EditData()
                If Not objCtrl5 Is Nothing Then objCtrl5.EditData()
                If Not objCtrl6 Is Nothing Then objCtrl6.EditData()
                If Not objCtrl7 Is Nothing Then objCtrl7.EditData()
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' The status is set to "cancel" before the links are refreshed. Because "cancel" is not add,
    ''' edit or search, the grid's edit links and paging become active again. The grid is then
    ''' rebuilt from the database and each child control present discards its pending input.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"

        DisableGrid1LinkBtn()

        BindGrid1Data()
        BtnSaveStatus()

        If Not objCtrl1 Is Nothing Then objCtrl1.CancelData()
        If Not objCtrl2 Is Nothing Then objCtrl2.CancelData()
        If Not objCtrl3 Is Nothing Then objCtrl3.CancelData()
        '2012/12/28
        If Not objCtrl4 Is Nothing Then objCtrl4.CancelData()
        If Not objCtrl5 Is Nothing Then objCtrl5.CancelData()
        If Not objCtrl6 Is Nothing Then objCtrl6.CancelData()
        If Not objCtrl7 Is Nothing Then objCtrl7.CancelData()

        ' In copy-add mode the search box is refilled with strDefAcmTopWordNum and the TextChanged
        ' handler is called directly. This moves the grid back to that record, and the handler
        ' then resets the box to its prompt.
        If strCopyAdd = "1" Then
            TBSearchSql.Text = strDefAcmTopWordNum
            TBSearchSql_TextChanged(TBSearchSql, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' CheckAllInputData must return exactly "OK". Any other string is shown to the user as the
    ''' message and nothing is saved. Which save runs depends on the status set earlier by the Edit
    ''' or Add buttons.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        DisableGrid1LinkBtn()

        Dim msg As String = CheckAllInputData()
        If msg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                Dim chkflag As String = UpdateEditData()
                ' "N" means the update did not go through. The child controls are put back into
                ' their input button state and the status stays "edit", so the user can correct
                ' the data and save again.
                If chkflag = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    '2012/12/28
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()
                    If Not objCtrl5 Is Nothing Then objCtrl5.BtnAddStatus()
                    If Not objCtrl6 Is Nothing Then objCtrl6.BtnAddStatus()
                    If Not objCtrl7 Is Nothing Then objCtrl7.BtnAddStatus()
                    Exit Sub
                End If
                ' Keeping the saved word number makes LoadGrid1Data OR it into the filter, so the
                ' saved record stays in the grid even if the current filters would exclude it.
                strLoadAddMe = TBAcmWordNum.Text
                ' objCtrl2 is used here without a Nothing check, so it must be set whenever a save
                ' reaches this point.
                objCtrl2.ClearVSOutlayDT(0)
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                Dim chkflag = UpdateAddData()
                If chkflag = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()
                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()
                    '2012/12/28
                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()
                    If Not objCtrl5 Is Nothing Then objCtrl5.BtnAddStatus()
                    If Not objCtrl6 Is Nothing Then objCtrl6.BtnAddStatus()
                    If Not objCtrl7 Is Nothing Then objCtrl7.BtnAddStatus()

                    Exit Sub
                End If
                ' The new record's year and number are kept, and the grid goes back to page 0 with
                ' no row selected.
                strAddAcmYear = intDefYear
                strAddAcmNo = TBAcmWordNum.ToolTip
                ClearGrid1Index()

                strLoadAddMe = TBAcmWordNum.Text '讀取剛儲存的，為了顯示接續流水號。

                Dim intSMonth, intEMonth As Integer
                ' intSMonth, as it stands after GetAccountDate works from the mark date, year and
                ' default month, is used below as a position in DDLSortMonth rather than looked up
                ' by value.
                DB.Base.BIZ.BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth, intSMonth, intEMonth)

                DDLSortMonth.SelectedIndex = intSMonth

                objCtrl2.ClearVSOutlayDT(0)
            End If

            ' "save" is none of add, edit or search, so the next link refresh re-enables row links
            ' and paging.
            Me.ViewState("strWorkStatus") = "save"

            BindGrid1Data()
            BtnSaveStatus()
        Else
            WebMsgFun.Show(msg)
        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order: lock date, row selection, permission, then other-unit approval.
    ''' The lock check uses the date in TBAcmMarkDate from the form, and it runs before the
    ''' selection check.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            ' CDate throws if either the converted mark date or strLockDate cannot be parsed as a
            ' date.
            Dim strBDMarkDate As String = StrToDate(TBAcmMarkDate.Text, 0)

            If CDate(strBDMarkDate) < CDate(strLockDate) Then '2008/5/26 鎖帳的判斷式要先做，若在鎖帳日之內則不可刪除
                WebMsgFun.Show("鎖帳日期為：" & strLockDate & "，本筆資料日期在鎖帳日期內，故無法刪除。")
                Exit Sub
            End If

            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If

            Dim intChkAcmNo As Integer = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text
            Dim intDepChk As Integer = DataChecker.CheckDepPassByOtherDep(intDefYear, intChkAcmNo, strDefDepNo, Nothing, Nothing)

            If strchkPowerFlag = "1" Then
                Dim intNotPower As Integer = DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If intNotPower > 0 Then
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If


            If strModFlag <> "2" AndAlso intDepChk > 0 Then '2012/1/31 若是結餘戶支用則允許修改(因帳戶付現為扣償還基金，故要使用其它經費)。
                WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
                Exit Sub
            End If

            ' The "Delete" status lasts only while UpdateDeleteData runs; it is cleared to an
            ' empty string after the grid is rebound.
            Me.ViewState("strWorkStatus") = "Delete"

            UpdateDeleteData()

            ' If the deleted row was the only one on a page other than the first, the grid steps
            ' back one page so it does not point past the end. For example, a single row on page
            ' index 2 leaves the grid on index 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub
#End Region


    ''' <summary>
    ''' A non-empty free-text condition resets the department and month dropdowns to their first
    ''' item and the pass-status dropdown to its last item. The "search" status then locks selection
    ''' and paging, and the grid returns to page 0.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        If TBFindSql.Value <> "" Then
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = Me.DDLSortPassFlag.Items.Count - 1
        End If
        Me.ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
    End Sub

    Private Sub CBCateGrpFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBCateGrpFlag.SelectedIndexChanged
        ' Mirrors the chosen value into the text box so the value can be read from there.
        TBCateGrpFlag.Text = CBCateGrpFlag.SelectedValue
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        ' Both the department and month filters reload the list through LoadSortData.
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub

    ''' <summary>
    ''' CoreFun.ChkSearchAcmWordNumM validates the typed word number against the year, mode, unit
    ''' and budget kind. On "OK", the values it leaves in strFindDep, intMonth, intPassNo, msgflag
    ''' and strPassFlag are used to set the filters and move to the record.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If Trim(TBSearchSql.Text) <> "" Then
            Dim strFindDep As String = ""
            Dim strChkFindStr As String = ""
            Dim intMonth, intPassNo, msgflag As Integer
            Dim strPassFlag As String

            '2011/12/08 修正科目
            Dim msg As String = CoreFun.ChkSearchAcmWordNumM(intDefYear, Trim(TBSearchSql.Text), strModFlag, _
                                                            strDefDepNo, strDefKidNum, strDefBgtKind, "M", _
                                                            strLoadSortDepFlag, strShowNotUnitPass, strFindDep, _
                                                            intMonth, msgflag, intPassNo, strPassFlag)

            If msg = "OK" Then
                ' Any earlier free-text condition is cleared so it cannot hide the record being
                ' located.
                TBFindSql.Value = ""

                '會產生 PostBack (非自動產生) 才會執行，修正會多執行 datagrid change & databind issue
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strFindDep)

                DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, intMonth)

                DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortPassFlag.Items, strPassFlag)

                MoveToCurrentData(0, Trim(TBSearchSql.Text), TBFindSql.Value, Nothing, intPassNo, msgflag)
            Else
                WebMsgFun.Show(msg)
            End If
        End If
        ' The box is put back to its prompt text after every change, whether or not the search
        ' succeeded.
        TBSearchSql.Text = "尋找動支編號"
    End Sub



    ''' <summary>
    ''' Only assigns DataSource and sets BindFlag; DataBind is left to the caller. If
    ''' strLoadSortDepFlag is 0, the department dropdown filters by work unit. Any other number
    ''' filters by budget unit, where a passed parBgtUnitNo takes precedence over the dropdown. CDbl
    ''' throws if the flag is not numeric.
    ''' </summary>
    Private Overloads Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, _
                               Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, _
                               Optional ByVal parWorkUnitNo As String = Nothing, _
                               Optional ByVal parBgtUnitNo As String = Nothing, _
                               Optional ByVal parField As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)

        Dim adt As DataTable
        If CDbl(strLoadSortDepFlag) = 0 Then
            ' Nothing for an Integer is 0, so an end month of 0 falls back to the month dropdown's
            ' value. IIf evaluates both branches before choosing.
            adt = LoadGrid1Data(parAcmNo, parAcmWordNum, _
parSMonth, IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue), _
DDLSortDep.SelectedValue, _
Nothing, parField, TBFindSql.Value, TBOrderTxt.Value)
        Else
            adt = LoadGrid1Data(parAcmNo, parAcmWordNum, _
                              parSMonth, IIf(parEMonth <> Nothing, parEMonth, DDLSortMonth.SelectedValue), _
                              Nothing, _
                              IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), _
                              parField, TBFindSql.Value, TBOrderTxt.Value)
        End If

        DataGrid1.DataSource = adt
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds an extra SQL condition from page state, appends it to parWhereTxt and passes
    ''' everything to BaseAct.GetAllActMainDT. It also writes the total row count to LBRecordCnt
    ''' with thousands separators; for example, 1234 rows show as 1,234.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, _
          Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, _
          Optional ByVal parWorkUnitNo As String = Nothing, _
Optional ByVal parBgtUnitNo As String = Nothing, _
          Optional ByVal parField As String = Nothing, _
          Optional ByVal parWhereTxt As String = Nothing, _
          Optional ByVal parOrderTxt As String = Nothing) As DataTable

        ' When looking up one word number, the month filter and month range are cleared and pass
        ' status is set to its last item. In modes 2 and 3 the unit filters are also cleared, so
        ' the record is found whatever unit it belongs to.
        If strAcmWordNum <> "" Then
            '此程式供修改上方下拉表用
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = Me.DDLSortPassFlag.Items.Count - 1
            parSMonth = Nothing
            parEMonth = Nothing
            If strModFlag = "2" Or strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If
        End If
        Dim sCondition = ""

        ' List flag 9 restricts rows to the current user: by employee number when strDefUserNo is
        ' set, otherwise by the work user name.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                sCondition &= " And M.acmEmpNo='" & strDefUserNo & "'"
            Else
                sCondition &= " And M.acmWorkUserNo='" & strDefUserName & "'"
            End If
        End If

        If Trim(strDefAcmReserveFlag & "") <> "" Then
            sCondition &= " And IsNull(M.acmReserveFlag, '0') = '" & strDefAcmReserveFlag & "'"
        End If

        ' The kid-number filter is always added, with a null acmKidNum compared as an empty
        ' string.
        sCondition &= " And IsNull(M.acmKidNum, '') ='" & strDefKidNum & "'" & vbCrLf

        If intHisListFlag = 2 Then
            sCondition &= " And M.acmTeaCode='" & strDefTeamNo & "'"
        End If

        '選擇型態
        Select Case strModFlag
            ' In modes 2 and 3, when strShowNotUnitPass is "0", records without unit approval are
            ' hidden. In every mode, an empty pass-status value adds no pass filter.
            Case "2" '審核
                If strShowNotUnitPass = "0" Then sCondition &= " And IsNull(M.acmUnitPassFlag,'0')='1' "
                If Me.DDLSortPassFlag.SelectedValue <> Nothing Then
                    sCondition &= " And IsNull(M.acmPassFlag,'0')='" & Me.DDLSortPassFlag.SelectedValue & "'"
                End If
            Case "3" '主計
                If strShowNotUnitPass = "0" Then sCondition &= " And IsNull(M.acmUnitPassFlag,'0')='1' "
                If DDLSortPassFlag.SelectedValue <> Nothing Then
                    ' The record's status is the smallest acmProdAssFlag among its actMainProd
                    ' rows. For example, product rows flagged '1' and '0' give '0', so the record
                    ' matches a '0' filter and not a '1' filter.
                    sCondition &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                End If
            Case "5" '經辦單位
                If Me.DDLSortPassFlag.SelectedValue <> Nothing Then
                    sCondition &= " And IsNull(M.acmUnitPassFlag,'0')='" & Me.DDLSortPassFlag.SelectedValue & "'"
                End If
            Case Else
                If DDLSortPassFlag.SelectedValue <> Nothing Then
                    ' Outside modes 2, 3 and 5, strSortPassStage picks the column: 2 uses
                    ' acmPassFlag, 3 uses the lowest product flag, and anything else uses
                    ' acmUnitPassFlag.
                    If strSortPassStage = "2" Then
                        sCondition &= " And IsNull(M.acmPassFlag,'0')='" & Me.DDLSortPassFlag.SelectedValue & "'"
                    ElseIf strSortPassStage = "3" Then
                        sCondition &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & DDLSortPassFlag.SelectedValue & "'"
                    Else
                        sCondition &= " And IsNull(M.acmUnitPassFlag,'0')='" & Me.DDLSortPassFlag.SelectedValue & "'"
                    End If
                End If
        End Select
        If strFormNameFlag = "1" Then '2008/3/3 分類3為內容輸入的表單類型不一樣(印在動支單上的欄位不一樣)
            ' This goes straight into parWhereTxt, so it stays outside the OR group built below
            ' and applies even to the just-saved record.
            parWhereTxt &= " And ISNULL(M.acmFormName,'') = '' "
        End If

        If strLoadAddMe <> "" Then
            ' Wraps everything gathered so far as (1=1 And ... Or acmWordNum = saved), so the
            ' saved record passes those filters. The budget-kind and single word number conditions
            ' are appended afterward, so they still apply to every row. Quotes are doubled to keep
            ' the value inside the SQL literal.
            sCondition = " And (1=1" & sCondition & " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "')" & vbCrLf
        End If

        If strDefBgtKind <> "" Then
            sCondition &= " And IsNull(M.acmBgtKind,'0')='" & strDefBgtKind & "'" & vbCrLf
        End If

        parWhereTxt &= sCondition

        If strAcmWordNum <> "" Then
            parWhereTxt &= " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        End If

        Dim adt As DataTable = BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", parSMonth, parEMonth, _
      Nothing, parWorkUnitNo, parBgtUnitNo, _
      -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, "0", Nothing, Nothing, Nothing, "1")

        ' The count is taken from the whole returned table, not from the page the grid shows.
        LBRecordCnt.Text = Format(adt.Rows.Count, "#,0")

        Return adt
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row's single cell is stretched across 9 columns, which matches the grid's
            ' column layout.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Converts the date text in Cells(3) with BaseBiz.WDateToCDate for data rows,
            ' including the selected one. Header, footer and pager rows are left alone.
            e.Item.Cells(3).Text = BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    '當選項改變時
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" _
            Or Me.ViewState("strWorkStatus") = "search" Then
            ' In add, edit or search mode, a row click is undone by restoring the index stored by
            ' GetCurrentIndex, so the record being worked on cannot change.
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    '點選換頁鈕時
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        '新增狀態下，點換頁無效
        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" _
            And Me.ViewState("strWorkStatus") <> "search" Then
            ' Data is rebound before the page index changes. If the requested page no longer
            ' exists, for example after rows shrank, the index is clamped to the last page.
            BindGrid1Data()
            DataGrid1.DataBind()
            If DataGrid1.PageCount - 1 >= e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicking the column already sorted flips ASC and DESC; any other column starts at ASC. For
    ''' example, a stored "acmNo ASC" followed by another click on acmNo gives "acmNo DESC" with ▼.
    ''' Arrows are stripped from every header and added only to the clicked column's header.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim strOrderTxt, strSign As String
        If TBOrderTxt.Value = "" Then
            strOrderTxt = e.SortExpression & " ASC"
            strSign = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                ' "ASC" never sits at position 0, because the sort expression comes before it.
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderTxt = e.SortExpression & " DESC"
                    strSign = "▼"
                Else
                    strOrderTxt = e.SortExpression & " ASC"
                    strSign = "▲"
                End If
            Else
                strOrderTxt = e.SortExpression & " ASC"
                strSign = "▲"
            End If
        End If

        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                DataGrid1.Columns(i).HeaderText &= strSign
            End If
        Next
        TBOrderTxt.Value = strOrderTxt
        ' The order is kept both in the hidden field, which BindGrid1Data passes on, and in
        ' ViewState.
        Me.ViewState("TBOrderTxt") = strOrderTxt

        BindGrid1Data()
    End Sub

    '儲存目前的PageIndex與RecIndex
    Private Sub GetCurrentIndex()
        ' The stored row index is what DataGrid1_SelectedIndexChanged restores while the page is
        ' in add, edit or search mode.
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '清除Grid的索引
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    '取消DataGrid標題的連結
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        ' Treats Controls(0).Controls(1) of the rendered grid as the header row, and disables the
        ' first LinkButton in each cell from parBColIndex onward. Cells without a link button, or
        ' a grid not yet rendered, are skipped silently.
        Try
            Dim i As Integer
            With DataGrid1
                With .Controls(0).Controls(1)
                    For i = parBColIndex To .Controls.Count - 1
                        Try
                            CType(.Controls(i).Controls(0), LinkButton).Enabled = False
                        Catch ex As Exception
                            'Nothing
                        End Try
                    Next
                End With
            End With
        Catch ex As Exception
            'Nothing
        End Try
    End Sub

    '取消datagrid的連結按鈕
    Private Sub DisableGrid1LinkBtn()
        ' Each row on the current page has a LinkButton as the first control of Cells(0). It is
        ' enabled unless the status at call time is add, edit or search, so callers must set the
        ' status first if they want the new mode reflected.
        Dim i As Integer
        With DataGrid1
            '新增、編輯狀態下，編輯、刪除失效。
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" _
                    And Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True

                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub
End Class
