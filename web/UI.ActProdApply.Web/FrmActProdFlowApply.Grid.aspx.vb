Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports ComponentArt.Web.UI
Imports System.Math
Imports System.Web.UI.WebControls

Imports ToolsFun

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    '2014/8/12 統一前置查詢(查流水號)
    '****************************************************************
    '尋找
    '****************************************************************
    '尋找按鈕
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' When TBFindSql holds a condition, department and month go back to their first items and
        ' the pass-flag list to its last item, which is the same item LoadGrid1Data picks when a
        ' word number is given.
        If TBFindSql.Value <> "" Then
            '有使用搜尋功能就解除月份 / 部門別選取索引 / 尚未完成勾稽 / 是否已通過
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If
        '設定為search模式
        ViewState("strWorkStatus") = "search"
        '清除GridIndex
        ClearGrid1Index()
    End Sub
    ''' <summary>
    ''' Copies the chosen category group into TBCateGrpFlag, the same box that TxtClear fills with
    ''' strCateGrpFlag or blanks.
    ''' </summary>
    Private Sub CBCateGrpFlag_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBCateGrpFlag.SelectedIndexChanged
        TBCateGrpFlag.Text = CBCateGrpFlag.SelectedValue
    End Sub
    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        '當部門有修改時改變Grid 1資料來源
        LoadSortData()
    End Sub
    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        '當月份有修改時改變Grid 1資料來源
        LoadSortData()
    End Sub
    ''' <summary>
    ''' A blank or all-space entry skips the lookup, but the placeholder text is still written back
    ''' at the end.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If Trim(TBSearchSql.Text) <> "" Then
            Dim pintWorkMonth, pintNo As Integer
            Dim pstrFindWorkUnit, pstrWorkStatus, pWordNum As String
            Dim pintPageNo, pintRecNo, pintTotPageCnt As Integer
            Dim strQryFieldName As String
            Dim strChkResult As String
            '----------------------------------------
            pWordNum = Trim(TBSearchSql.Text)
            ' The typed number is checked against the year, mode, department, kind and budget-kind
            ' settings, and the trailing arguments are then read as the record's work unit, month,
            ' row, page and status.
            strChkResult = DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM(intDefYear,
                                                                        TBSearchSql.Text, strModFlag, strDefDepNo, strDefKidNum,
                                                                        strDefBgtKind, "M", strLoadSortDepFlag, strShowNotUnitPass,
                                                                        pstrFindWorkUnit, pintWorkMonth, pintRecNo, pintPageNo, pstrWorkStatus)
            ' Any result other than "OK" is treated as message text and shown to the user
            ' unchanged.
            If strChkResult = "OK" Then
                ' The free-text condition is cleared so that an earlier TBFindSql filter cannot
                ' hide the located record.
                TBFindSql.Value = ""
                ' Appending "" turns a Nothing unit into an empty string before FindIdx searches
                ' the department list.
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, pstrFindWorkUnit & "", False)
                DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, pintWorkMonth, False)
                DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortPassFlag.Items, pstrWorkStatus, False)
                ' TBSearchSql.Text still holds the typed number here, because the placeholder is
                ' restored only after this jump to the returned page and row.
                MoveToCurrentData(0, TBSearchSql.Text, TBFindSql.Value, Nothing, pintPageNo, pintRecNo)
            Else
                '無符合條件的資料，顯示錯誤訊息
                WebMsgFun.Show(strChkResult)
            End If
        End If
        '初始化輸入欄
        TBSearchSql.Text = "尋找動支編號"
    End Sub
    '****************************************************************
    '資料載入
    '****************************************************************
    '資料繫結 
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing,
                              Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing,
                              Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' The where and order text passed on always come from the hidden fields TBFindSql and
        ' TBOrderTxt, so DataGrid1_SortCommand changes the order by writing TBOrderTxt before it
        ' calls this method.
        Dim dt As DataTable
        ' A value of 0 sends the department list as the work unit, and any other value sends it as
        ' the budget unit, with a non-empty parBgtUnitNo taking its place. A parEMonth of 0 falls
        ' back to the month list, so with month 5 selected, 5 is sent.
        If strLoadSortDepFlag = 0 Then
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), DDLSortDep.SelectedValue, , parField, TBFindSql.Value, TBOrderTxt.Value)
        Else
            '使用經辦單位搜尋
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, DDLSortMonth.SelectedValue), Nothing, IIf(parBgtUnitNo <> Nothing, parBgtUnitNo, DDLSortDep.SelectedValue), parField, TBFindSql.Value, TBOrderTxt.Value)
        End If
        ' Only the data source is set here. DataGrid1_PageIndexChanged calls DataBind itself right
        ' after this method.
        DataGrid1.DataSource = dt
        BindFlag = True
    End Sub
    '資料載入
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing,
                                   Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing,
                                   Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' A word number in strAcmWordNum overrides browsing. The month list is deselected and the
        ' pass-flag list is moved to its last item, so the status filter built below uses that
        ' item's value.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            '有輸入動支編號直接設 -1
            parSMonth = 0
            parEMonth = 0
            ' Only modes "2" and "3" also drop the department. Other modes keep it.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                DDLSortDep.SelectedIndex = -1
                '將部門設定為空人資屬不同時有人資的單子無法顯示動支編號
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
            End If
        End If
        ' sqlstr collects " And ..." fragments, and each embedded value has its single quotes
        ' doubled before it is joined in.
        Dim sqlstr As String = ""
        '=================================
        If intHisListFlag = 9 Then
            ' In VB a string compared with Nothing is unequal only when it is non-empty, so an
            ' empty employee number falls back to matching by worker name.
            If strDefUserNo <> Nothing Then
                sqlstr = sqlstr & " And M.acmEmpNo='" & Replace(strDefUserNo, "'", "''") & "'"
            Else
                sqlstr = sqlstr & " And M.acmWorkUserNo='" & Replace(strDefUserName, "'", "''") & "'"
            End If
        End If
        ' IsNull(...,'0') lets a record with no reserve flag match a setting of "0".
        If Trim(strDefAcmReserveFlag & "") <> "" Then
            sqlstr = sqlstr & " And IsNull(M.acmReserveFlag, '0') = '" & Replace(strDefAcmReserveFlag, "'", "''") & "'"
        End If
        ' This filter is always added. A record with a null kid number matches only when
        ' strDefKidNum is empty.
        sqlstr = sqlstr & " And IsNull(M.acmKidNum, '') ='" & Replace(strDefKidNum, "'", "''") & "'" & vbCrLf
        If intHisListFlag = 2 Then
            sqlstr = sqlstr & " And M.acmTeaCode='" & Replace(strDefTeamNo, "'", "''") & "'"
        End If
        ' strModFlag decides which approval column the pass-flag list filters. An empty list value
        ' adds no status condition in any branch.
        Select Case strModFlag
            Case "2" '納編通知單
                ' With strShowNotUnitPass set to "0", the record must also have unit approval '1',
                ' whatever the pass-flag list says.
                If strShowNotUnitPass = "0" Then '只顯示已完成勾稽的
                    sqlstr += " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
                If DDLSortPassFlag.SelectedValue <> "" Then
                    sqlstr = sqlstr & " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "3" '產品排程單
                If strShowNotUnitPass = "0" Then '只顯示已完成勾稽的
                    sqlstr += " And IsNull(M.acmUnitPassFlag,'0')='1' "
                End If
                ' The subquery takes the lowest product flag of the record, so product flags '1'
                ' and '0' give '0'. A record with no product rows also counts as '0' through the
                ' outer IsNull.
                If DDLSortPassFlag.SelectedValue <> "" Then
                    '因為資料有可能會只審核其中一筆可以能會未核表單,所以只要有其中一筆為審核中就算審核中
                    sqlstr = sqlstr & " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case "5" '動支查詢總表
                '2016/8/18 動支查詢總表改為以動支單審查狀態為主
                If DDLSortPassFlag.SelectedValue <> "" Then
                    sqlstr = sqlstr & " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                End If
            Case Else
                If DDLSortPassFlag.SelectedValue <> "" Then
                    ' Outside modes 2, 3 and 5, strSortPassStage picks the column. "2" uses the
                    ' pass flag, "3" the product minimum, and any other value the unit flag.
                    If strSortPassStage = "2" Then
                        sqlstr = sqlstr & " And IsNull(M.acmPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    ElseIf strSortPassStage = "3" Then
                        sqlstr = sqlstr & " And IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    Else
                        sqlstr = sqlstr & " And IsNull(M.acmUnitPassFlag,'0')='" & Replace(DDLSortPassFlag.SelectedValue, "'", "''") & "'"
                    End If
                End If
        End Select
        '=================================
        If strFormNameFlag = "1" Then
            ' The form-name and BPM conditions go straight onto parWhereTxt, ahead of the sqlstr
            ' fragments appended below.
            parWhereTxt += " And ISNULL(M.acmFormName,'') <> '' "
        End If
        If strFlowModFlag = "1" Then
            parWhereTxt += " And ISNULL(M.BPMFlag,'0') ='0' "
        End If
        If strDefBgtKind <> "" Then
            sqlstr = sqlstr & " And IsNull(M.acmBgtKind,'0')='" & Replace(strDefBgtKind, "'", "''") & "'" & vbCrLf
        End If
        ' The final order is the TBFindSql text, then the form-name and BPM conditions, then
        ' sqlstr, then the word-number condition.
        parWhereTxt += sqlstr
        If strAcmWordNum <> "" Then
            parWhereTxt = parWhereTxt & " And M.acmWordNum='" & Replace(strAcmWordNum, "'", "''") & "'"
        End If
        If strLoadAddMe <> "" Then
            ' The whole filter is wrapped in an OR. " And A And B" becomes " And (1=1 And A And B
            ' Or M.acmWordNum='X')", and because AND binds tighter than OR, record X stays listed
            ' even when A or B fails.
            parWhereTxt = " And (1=1" & parWhereTxt & " Or M.acmWordNum='" & Replace(strLoadAddMe, "'", "''") & "')" & vbCrLf
        End If

        Dim dt As DataTable
        dt = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, 0, parAcmNo, parAcmWordNum, "-1", parSMonth, parEMonth, Nothing, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, "0", Nothing, Nothing, Nothing, "1")
        ' The count is shown with digit grouping, for example 1234 rows as "1,234".
        LBRecordCnt.Text = Format(dt.Rows.Count, "#,0")
        Return dt
    End Function
    '設定Grid的分頁列之TD長度
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row's single cell spans nine columns, whatever the grid's actual column
            ' count.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub
    '資料於產生時動態修改欄位資料型態
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Header, footer and pager rows are skipped. Only data rows have cell index 3 converted
        ' with BaseBiz.WDateToCDate.
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub
    '選擇某一筆
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While adding, editing or searching, a click on another row is undone by restoring the
        ' row that GetCurrentIndex saved.
        If (ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit") OrElse ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub
    '換頁時
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        '不是Add/Edit/search才做換頁
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            ' DataBind runs before the clamp so that PageCount reflects the fresh data. A request
            ' for page index 5 when only 3 pages exist lands on index 2.
            BindGrid1Data()
            DataGrid1.DataBind()
            If (DataGrid1.PageCount - 1) >= e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            End If
        End If
    End Sub
    '排序
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim I As Integer
        Dim strSortTemp1, strSortTemp2 As String
        ' Clicking a column sorted "acmWordNum ASC" gives "acmWordNum DESC ▼", and clicking it
        ' again gives ASC, because "DESC" does not contain "ASC". A different column always starts
        ' at ASC.
        If TBOrderTxt.Value = "" Then
            strSortTemp1 = e.SortExpression & " " & "ASC"
            strSortTemp2 = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strSortTemp1 = e.SortExpression & " " & "DESC"
                    strSortTemp2 = "▼"
                Else
                    strSortTemp1 = e.SortExpression & " " & "ASC"
                    strSortTemp2 = "▲"
                End If
            Else
                strSortTemp1 = e.SortExpression & " " & "ASC"
                strSortTemp2 = "▲"
            End If
        End If
        '清除所有排序記號
        For I = 0 To DataGrid1.Columns.Count - 1
            ' Both arrows are stripped from every header first, so only the column whose
            ' SortExpression matches ends up marked.
            DataGrid1.Columns(I).HeaderText = Replace(DataGrid1.Columns(I).HeaderText, "▼", "")
            DataGrid1.Columns(I).HeaderText = Replace(DataGrid1.Columns(I).HeaderText, "▲", "")
            '都清除完後才加上記號
            If DataGrid1.Columns(I).SortExpression = e.SortExpression Then _
             DataGrid1.Columns(I).HeaderText += strSortTemp2
        Next
        ' The hidden field is what BindGrid1Data reads for the new order.
        TBOrderTxt.Value = strSortTemp1
        Me.ViewState("TBOrderTxt") = strSortTemp1
        '進行排序
        BindGrid1Data()
    End Sub
    '記錄目前的DataGrid索引
    Private Sub GetCurrentIndex()
        ' BtnAddStatus calls this last, and DataGrid1_SelectedIndexChanged reads intRecNo back
        ' while a record is open.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub
    '清除Grid索引
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    '棄用Grid可以按下標題排序的功能      
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        '----------------------------
        '設定為表單模式時：
        '1.使它不能再被點選排序
        '2.將背景突顯
        '----------------------------
        Try
            Dim I As Integer
            With DataGrid1
                ' In the row at index 1 of the grid's first child control, the leading LinkButton
                ' of each cell from parBColIndex on is disabled. BtnAddStatus passes 2, which
                ' leaves the first two cells clickable.
                With .Controls(0).Controls(1)
                    For I = parBColIndex To .Controls.Count - 1
                        Try
                            ' A cell whose first control is not a LinkButton makes CType throw and
                            ' is skipped by the empty Catch. The outer Catch covers a grid that
                            ' lacks those child controls.
                            CType(.Controls(I).Controls(0), LinkButton).Enabled = False
                        Catch ex As Exception
                        End Try
                    Next
                End With
            End With
        Catch ex As Exception
        End Try
    End Sub
    '棄用若不是Add/Edit 再打開LinkBtn 
    Private Sub DisableGrid1LinkBtn()
        '2013/8/29新增 凍結Link連結
        Dim I As Integer
        With DataGrid1
            For I = 0 To .Items.Count - 1
                ' Links are enabled only in browse mode. There is no Catch here, so every row's
                ' first cell must hold a LinkButton as its first control.
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(I).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(I).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

End Class
