Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyClassLibrary
Imports AppCtrls
Imports UI.FlowWebService.Web
Imports Sys.FileUploadManager
Imports ToolsFun
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports DB.ActComFun.DAT
Imports DB.BasicData.DAT
Imports DB.DbSum.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports BL.ActBudgetCheck.Biz
Imports BL.ActFun.Biz
Imports BL.Act.WS

Partial Class FrmCysalinApply
    Inherits System.Web.UI.Page

#Region " Main Function"
    ''' <summary>
    ''' Handles the buttons, search box and record grid of the page, and drives them through
    ''' ViewState("strWorkStatus"), which holds add, edit, search, save, cancel or Delete. Cancel,
    ''' save and delete change that status, rebind the grid through BindGrid1Data and LoadGrid1Data,
    ''' and pass the outcome on to up to seven user controls, skipping any that are Nothing.
    ''' LoadGrid1Data turns page settings and the department, month and pass-flag dropdowns into an
    ''' SQL condition for GetAllActMainDT. While the status is add, edit or search, the row links
    ''' are disabled, the row selection is pinned and paging is ignored, so the grid stays on the
    ''' record being worked on.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ViewState("strWorkStatus") = "cancel"

        ' This runs after the status becomes "cancel", so each row's select link is turned back
        ' on.
        DisableGrid1LinkBtn()

        BindGrid1Data()

        BtnSaveStatus()

        If Not objCtrl1 Is Nothing Then objCtrl1.CancelData()

        If Not objCtrl2 Is Nothing Then objCtrl2.CancelData()

        If Not objCtrl3 Is Nothing Then objCtrl3.CancelData()

        If Not objCtrl4 Is Nothing Then
            objCtrl4.CancelData()
        End If
        If Not objCtrl5 Is Nothing Then
            objCtrl5.CancelData()
        End If
        If Not objCtrl6 Is Nothing Then
            objCtrl6.CancelData()
        End If
        If Not objCtrl7 Is Nothing Then
            objCtrl7.CancelData()
        End If
    End Sub

    ''' <summary>
    ''' CheckAllInputData returns "OK" or a message to show. The write then goes through
    ''' UpdateEditData or UpdateAddData, chosen by the status. A return of "N" means the write
    ''' failed: the user controls go back to entry mode through BtnAddStatus, and the page stays in
    ''' add or edit.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strMsg, strAccountDate As String
        Dim intSelAcmMonth, intSelAcmDay As Integer

        ' This is called before the status changes, so the select links stay disabled while the
        ' page is still in add or edit, including when validation fails below.
        DisableGrid1LinkBtn()

        strMsg = CheckAllInputData()

        If strMsg = "OK" Then
            '存檔
            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()

                    If Not objCtrl2 Is Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()

                    If Not objCtrl4 Is Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If
                    If Not objCtrl5 Is Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If
                    If Not objCtrl6 Is Nothing Then
                        objCtrl6.BtnAddStatus()
                    End If
                    If Not objCtrl7 Is Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If

                    Exit Sub
                Else
                    ' LoadGrid1Data ORs strLoadAddMe into its filter, so the saved record stays
                    ' listed even where the dropdowns would hide it.
                    strLoadAddMe = TBAcmWordNum.Text

                    objCtrl2.ClearVSOutlayDT(0)
                End If

            ElseIf ViewState("strWorkStatus") = "add" Then


                If UpdateAddData() = "N" Then
                    If Not objCtrl1 Is Nothing Then objCtrl1.BtnAddStatus()

                    If Not objCtrl2 Is Nothing Then objCtrl2.BtnAddStatus()
                    If Not objCtrl3 Is Nothing Then objCtrl3.BtnAddStatus()

                    If Not objCtrl4 Is Nothing Then objCtrl4.BtnAddStatus()
                    If Not objCtrl5 Is Nothing Then objCtrl5.BtnAddStatus()
                    If Not objCtrl6 Is Nothing Then objCtrl6.BtnAddStatus()
                    If Not objCtrl7 Is Nothing Then objCtrl7.BtnAddStatus()

                    Exit Sub
                Else
                    'UserControl有用到必須在刷新前設定好
                    strAddAcmYear = intDefYear
                    ' The ToolTip of TBAcmWordNum carries the value kept as strAddAcmNo, while its
                    ' Text is the word number handed to strLoadAddMe.
                    strAddAcmNo = TBAcmWordNum.ToolTip

                    ClearGrid1Index()

                    '給UC讀取資料用
                    strLoadAddMe = TBAcmWordNum.Text

                    '執行儲存動支傳票資料
                    strAccountDate = TBAcmMarkDate.Text
                    ' GetAccountDate splits the marked date into intSelAcmMonth and intSelAcmDay.
                    ' The month is used directly as an index into DDLSortMonth, so month 3 selects
                    ' the fourth entry.
                    GetAccountDate(strAccountDate, intDefYear, intDefMonth, intSelAcmMonth, intSelAcmDay, Nothing)
                    DDLSortMonth.SelectedIndex = intSelAcmMonth

                    objCtrl2.ClearVSOutlayDT(0)
                End If

            End If

            ' This is reached only after a successful write, and it returns the page to a
            ' non-editing state for the rebinding below.
            ViewState("strWorkStatus") = "save"

            BindGrid1Data()

            BtnSaveStatus()

        Else
            WebMsgFun.Show(strMsg)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The selected row is deleted only after two checks. Its date must not fall before
    ''' strLockDate. Unless strModFlag is "2", CheckDepPassByOtherDep must not report a count above
    ''' 0.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim strLockDateChg As String
        Dim intAcmNo, intAcmDepPassFlag As Integer

        If DataGrid1.Items.Count > 0 AndAlso DataGrid1.SelectedIndex >= 0 Then
            strLockDateChg = StrToDate(TBAcmMarkDate.Text, 0)
            If CDate(strLockDateChg) < CDate(strLockDate) Then
                WebMsgFun.Show("鎖帳日期為：" + strLockDate + "，本筆資料日期在鎖帳日期內，故無法刪除。")
                Exit Sub
            End If

            ' Cell 2 holds the record number. The implicit conversion to Integer throws if the
            ' cell text is not numeric.
            intAcmNo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text
            intAcmDepPassFlag = DataChecker.CheckDepPassByOtherDep(intDefYear, intAcmNo, strDefDepNo, Nothing, Nothing)
            If strModFlag <> "2" Then
                If intAcmDepPassFlag > 0 Then
                    WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
                    Exit Sub
                End If
            End If

            ViewState("strWorkStatus") = "Delete"

            UpdateDeleteData()

            ' If the deleted row was the only one on a later page, that page would be empty after
            ' rebinding. For example, deleting the sole row at page index 2 shows index 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            BindGrid1Data()

            ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' This switches to search mode and resets the grid to page 0 with nothing selected, without
    ''' rebinding. When TBFindSql holds a condition, the department and month dropdowns move to
    ''' their first entry and the pass flag to its last.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click

        If TBFindSql.Value <> "" Then
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If

        ViewState("strWorkStatus") = "search"

        ClearGrid1Index()

    End Sub

    Private Sub CBCateGrpFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBCateGrpFlag.SelectedIndexChanged
        TBCateGrpFlag.Text = CBCateGrpFlag.SelectedValue
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub

    ''' <summary>
    ''' ChkSearchAcmWordNumM looks up a typed word number and returns its department, month, pass
    ''' flag, page size and total count in the variables passed. On "OK", the three dropdowns are
    ''' set to match the record and MoveToCurrentData moves the grid to it.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        Dim strMsg, strSortDep, strSortPass As String
        Dim intSortMonth, intPageSize, intSelPageIdx, intTotalRec As Integer

        If Trim(TBSearchSql.Text) <> "" Then
            strSortDep = "" : strSortPass = ""
            intSortMonth = 0
            intPageSize = 0 : intTotalRec = 0 : intSelPageIdx = 0
            If strModFlag = "5" Then
                ' For mode "5" the department flag is sent as "1" instead of strLoadSortDepFlag.
                ' This matches BindGrid1Data, which in that mode always passes the department as
                ' the budget unit.
                strMsg = ChkSearchAcmWordNumM(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, "M", "1", strShowNotUnitPass, strSortDep, intSortMonth, intTotalRec, intPageSize, strSortPass)
            Else
                strMsg = ChkSearchAcmWordNumM(intDefYear, Trim(TBSearchSql.Text), strModFlag, strDefDepNo, strDefKidNum, strDefBgtKind, "M", strLoadSortDepFlag, strShowNotUnitPass, strSortDep, intSortMonth, intTotalRec, intPageSize, strSortPass)
            End If
            If strMsg = "OK" Then
                TBFindSql.Value = ""

                DDLSortDep.SelectedIndex = FindIdx(DDLSortDep.Items, strSortDep, False)

                DDLSortMonth.SelectedIndex = FindIdx(DDLSortMonth.Items, intSortMonth, False)

                DDLSortPassFlag.SelectedIndex = FindIdx(DDLSortPassFlag.Items, strSortPass, False)

                MoveToCurrentData(0, Trim(TBSearchSql.Text), TBFindSql.Value, Nothing, intPageSize, intTotalRec)
            Else
                WebMsgFun.Show(strMsg)
            End If
        End If

        ' This runs whether or not the lookup succeeded and puts the prompt text back. A blank
        ' entry is skipped above.
        TBSearchSql.Text = "尋找動支編號"
    End Sub

#End Region

#Region " DataGrid"
    ''' <summary>
    ''' This loads the table and assigns it as DataSource, setting BindFlag, but it does not call
    ''' DataBind itself. DataGrid1_PageIndexChanged therefore calls DataBind after it. The
    ''' department dropdown is passed as the work unit only when the mode is not "5" and
    ''' strLoadSortDepFlag is 0; otherwise it is passed as the budget unit.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim tmpDT As DataTable

        If strModFlag = "5" Then
            ' The String comparison treats Nothing as "", so an empty parBgtUnitNo also falls back
            ' to DDLSortDep. A parEMonth of 0 falls back to the month dropdown.
            tmpDT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), Nothing, IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), parField, TBFindSql.Value, TBOrderTxt.Value)
        Else
            If strLoadSortDepFlag = 0 Then
                tmpDT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), DDLSortDep.SelectedValue, Nothing, parField, TBFindSql.Value, TBOrderTxt.Value)
            Else
                tmpDT = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), Nothing, IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), parField, TBFindSql.Value, TBOrderTxt.Value)
            End If
        End If

        DataGrid1.DataSource = tmpDT

        BindFlag = True
    End Sub

    ''' <summary>
    ''' This builds strQryCon, appends it to parWhereTxt and fetches the rows for intDefYear. Each
    ''' value placed in the SQL text has its single quotes doubled so that it stays inside its
    ''' literal; for example, ab'c becomes ab''c.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim tmpDT As DataTable, strQryCon As String

        ' A fixed strAcmWordNum clears the month range and month dropdown and selects the last
        ' pass-flag entry. In modes "2" and "3" it also clears the department, leaving the
        ' word-number condition added below to narrow the list.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = 0
            parEMonth = 0
            If strModFlag = "2" OrElse strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                parWorkUnitNo = Nothing : parBgtUnitNo = Nothing
            End If
        End If

        strQryCon = ""
        ' A flag of 9 lists only the current user's records. It matches by employee number when
        ' strDefUserNo is set, and otherwise by work user name.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                strQryCon &= " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                strQryCon &= " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If
        End If
        If Trim(strDefAcmReserveFlag) <> "" Then strQryCon &= " And IsNull(M.acmReserveFlag, '0') = '" & Replace(strDefAcmReserveFlag, "'", "''") & "'"
        strQryCon &= " And IsNull(M.acmKidNum, '') ='" & Replace(strDefKidNum, "'", "''") & "'" & vbCrLf
        If intHisListFlag = 2 Then
            strQryCon &= " And M.acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If
        ' The pass-flag dropdown filters a different column in each mode: acmPassFlag for "2", the
        ' product rows for "3", acmUnitPassFlag for "5", and the column chosen by strSortPassStage
        ' otherwise. In modes "2" and "3", a strShowNotUnitPass of "0" also requires a unit flag
        ' of '1'. A blank dropdown value adds no filter.
        Select Case strModFlag
            Case "2"
                If strShowNotUnitPass = "0" Then
                    strQryCon &= " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If

                If DDLSortPassFlag.SelectedValue <> "" Then
                    strQryCon &= " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "3"
                If strShowNotUnitPass = "0" Then
                    strQryCon &= " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If

                If DDLSortPassFlag.SelectedValue <> "" Then
                    ' A record takes the lowest acmProdAssFlag among its actMainProd rows, and one
                    ' without rows counts as '0'. For example, rows '1' and '0' give '0', so the
                    ' record matches '1' only once every row is '1'.
                    strQryCon &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "5"
                If DDLSortPassFlag.SelectedValue <> "" Then
                    strQryCon &= " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case Else
                If DDLSortPassFlag.SelectedValue <> "" Then
                    If strSortPassStage = "2" Then
                        strQryCon &= " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    ElseIf strSortPassStage = "3" Then
                        strQryCon &= " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    Else
                        strQryCon &= " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    End If
                End If
        End Select
        If strLoadAddMe <> "" Then
            ' The statement becomes (1=1 And A And B Or M.acmWordNum='x'). Because SQL applies And
            ' before Or, the just-saved record is listed even when A or B would reject it. The
            ' strDefBgtKind and strAcmWordNum conditions added after the bracket still apply to
            ' it.
            strQryCon = " And (1=1" & strQryCon & " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "')" & vbCrLf
        End If
        If strDefBgtKind <> "" Then strQryCon &= " And IsNull(M.acmBgtKind,'0')='" & Replace(strDefBgtKind, "'", "''") & "'" & vbCrLf
        parWhereTxt &= strQryCon
        If strAcmWordNum <> "" Then parWhereTxt &= " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        ' parWhereTxt, which BindGrid1Data fills from TBFindSql, comes first, followed by
        ' strQryCon and the optional word-number condition.
        tmpDT = GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", parSMonth, parEMonth, Nothing, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, "0", Nothing, Nothing, Nothing, "1")

        ' The format adds group separators, so 1234 rows show as 1,234.
        LBRecordCnt.Text = Format(tmpDT.Rows.Count, "#,0")

        Return tmpDT

    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager cell spans a fixed 9 columns; this number does not follow changes to
            ' DataGrid1.Columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' Only data rows pass cell 3 through WDateToCDate; the header, footer and pager rows
            ' are left as they are.
            e.Item.Cells(3).Text = WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" OrElse ViewState("strWorkStatus") = "search" Then
            ' A click during add, edit or search is undone by restoring the row GetCurrentIndex
            ' saved.
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If

    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            BindGrid1Data()

            DataGrid1.DataBind()

            ' The requested page is clamped to the last one; for example, with 3 pages a request
            ' for index 5 shows index 2.
            If (DataGrid1.PageCount - 1) < e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            Else
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            End If
        End If
    End Sub

#Region " Sort"
    ''' <summary>
    ''' A new column sorts ascending, and clicking the column already stored in TBOrderTxt flips it
    ''' between ASC and DESC. The stored text has the form "expression ASC", so IndexOf("ASC") &gt;
    ''' 0 finds the suffix; for example, "acmNo ASC" becomes "acmNo DESC" with ▼.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim intCol As Integer
        Dim strOrder, strMark As String

        If TBOrderTxt.Value = "" Then
            strOrder = e.SortExpression & " ASC"
            strMark = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrder = e.SortExpression & " DESC"
                    strMark = "▼"
                Else
                    strOrder = e.SortExpression & " ASC"
                    strMark = "▲"
                End If
            Else
                strOrder = e.SortExpression & " ASC"
                strMark = "▲"
            End If
        End If

        ' Arrows are stripped from every header before one is added, so only the sorted column
        ' carries a mark.
        For intCol = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(intCol).HeaderText = Replace(DataGrid1.Columns(intCol).HeaderText, "▼", "")
            DataGrid1.Columns(intCol).HeaderText = Replace(DataGrid1.Columns(intCol).HeaderText, "▲", "")
            If DataGrid1.Columns(intCol).SortExpression = e.SortExpression Then
                DataGrid1.Columns(intCol).HeaderText += strMark
            End If
        Next

        TBOrderTxt.Value = strOrder
        ' BindGrid1Data reads the order from the hidden field; ViewState keeps a second copy.
        Me.ViewState("TBOrderTxt") = strOrder

        BindGrid1Data()
    End Sub
#End Region

    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' This is called before a new list is loaded, so the old page and selection do not carry over.
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' From column parBColIndex onward, this disables the link button in each cell of the second
    ''' row of the grid's child table. A cell whose first control is not a LinkButton makes CType
    ''' throw, and the empty Catch skips that cell.
    ''' </summary>
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intCnt As Integer

        With DataGrid1
            With .Controls(0).Controls(1)
                For intCnt = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(intCnt).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception

                    End Try
                Next
            End With
        End With
    End Sub

    ''' <summary>
    ''' This reads the current status, so callers set ViewState("strWorkStatus") first when the new
    ''' state should apply. It changes only rows already in DataGrid1.Items.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intCnt As Integer

        With DataGrid1
            For intCnt = 0 To .Items.Count - 1
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intCnt).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intCnt).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

#End Region
End Class
