' Finds one record in the grid's data source and shows it in the entry form. MoveToCurrentData
' reloads the rows for a month range and department filter through LoadGrid1Data. It scans them
' for the requested record, pages DataGrid1 to that row and passes the row to ShowGridSelectData.
' ShowGridSelectData copies the row's columns into text boxes, one-item drop-down lists and check
' boxes. Controls that may not exist on the page are fetched with FindControl and skipped when
' absent. Both methods rely on page state: DataGrid1, objCtrl2, strModFlag, strLoadSortDepFlag and
' intDefYear.
Imports System.Web.UI.WebControls

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' When parAcmNo is above zero it decides the match and parAcmWordNum is ignored. Month
    ''' arguments left at zero fall back to the sort-month drop-down.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0)
        Dim Data1 As New System.Data.DataTable

        ' Both ends take the same selected month, so a call without months loads a single month.
        If parSMonth = 0 Then parSMonth = DDLSortMonth.SelectedValue
        If parEMonth = 0 Then parEMonth = DDLSortMonth.SelectedValue

        ' The department filter goes in the sixth argument when strModFlag is "5". Otherwise
        ' strLoadSortDepFlag chooses: 0 puts it in the fifth argument, anything else in the sixth.
        ' The sort order always comes from TBOrderTxt.Value.
        If strModFlag = "5" Then  'STBM 
            Data1 = LoadGrid1Data(-1, Nothing, parSMonth, parEMonth, Nothing, DDLSortDep.SelectedValue, Nothing, parWhereTxt, TBOrderTxt.Value)
        Else  'ST.BA 

            If strLoadSortDepFlag = 0 Then
                Data1 = LoadGrid1Data(-1, Nothing, parSMonth, parEMonth, DDLSortDep.SelectedValue, Nothing, Nothing, parWhereTxt, TBOrderTxt.Value)
            Else
                Data1 = LoadGrid1Data(-1, Nothing, parSMonth, parEMonth, Nothing, DDLSortDep.SelectedValue, Nothing, parWhereTxt, TBOrderTxt.Value)
            End If

        End If

        With Data1
            Dim i As Integer

            If .Rows.Count > 0 Then
                For i = 0 To .Rows.Count - 1
                    ' A number match also requires acmYear to equal intDefYear, so the same acmNo
                    ' from another year is not selected.
                    If parAcmNo > 0 Then
                        If .Rows(i).Item("acmYear") = intDefYear And _
                                .Rows(i).Item("acmNo") = parAcmNo Then
                            DataGrid1.DataSource = Data1
                            ' Page and row come from the table index. For example, with PageSize
                            ' 10, row 23 gives page 23 \ 10 = 2 and selected index 23 Mod 10 = 3.
                            ' Both are set before DataBind so the bound page shows the selected
                            ' row.
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            objCtrl2.SetDefAcmNo = Data1.Rows(i).Item("acmNo") 'acmNo 供收文用

                            Exit For
                        End If
                    ElseIf parAcmWordNum <> Nothing Then
                        If .Rows(i).Item("acmWordNum") = parAcmWordNum Then
                            DataGrid1.DataSource = Data1
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            objCtrl2.SetDefAcmNo = Data1.Rows(i).Item("acmNo") 'acmNo 供收文用

                            Exit For
                        End If
                    End If
                    ' A match exits the loop before this test, even on the last row. The message
                    ' therefore appears only when no row matched, or when neither search key was
                    ' given.
                    If i = .Rows.Count - 1 Then ToolsFun.WebMsgFun.Show("無法移動到該筆資料。")
                Next
            Else
                ' An empty result set gets the same message, and the grid is left as it was.
                ToolsFun.WebMsgFun.Show("無法移動到該筆資料。")
            End If

            ' The table is disposed only after the grid has been bound and the row copied into the
            ' form.
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Appending "" turns DBNull columns into empty strings. Each drop-down is rebuilt with a
    ''' single item taken from the row, so it shows only the stored value, not a full choice list.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As System.Data.DataRow)
        Dim dstr As String
        Dim DDL As DropDownList
        Dim TB As TextBox
        Dim CB As CheckBox
        Dim LI As ListItem

        TBAcmWordNum.Text = parRow("acmWordNum") & ""
        TBAcmWordNum.ToolTip = parRow("acmNo") & ""

        TB = Me.FindControl("TBWordSubNum")
        If Not TB Is Nothing Then TB.Text = parRow("acmWordNumSubNo") & ""

        TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmMarkDate") & "")
        ' The visible text is the source word number, while the ToolTip keeps acmTopWordNum for
        ' later use.
        TBAcmTopWordNum.Text = parRow("acmSourWordNum") & ""
        TBAcmTopWordNum.ToolTip = parRow("acmTopWordNum") & ""
        ' Val then "#,0" adds thousands separators, e.g. 1234567 becomes "1,234,567". An empty
        ' value shows as "0".
        TBAcmMoney.Text = Format(Val(parRow("acmMoney") & ""), "#,0")

        TB = Me.FindControl("TBAcmMemo")
        If Not TB Is Nothing Then TB.Text = parRow("acmMemo") & ""
        TB = Me.FindControl("TBAcmSubMemo")
        If Not TB Is Nothing Then TB.Text = parRow("acmSubMemo") & ""

        LI = New ListItem
        LI.Text = parRow("DepName") & ""
        LI.Value = parRow("acmWorkUnitNo") & ""
        DDLWorkDep.Items.Clear()
        DDLWorkDep.Items.Add(LI)

        DDL = Me.FindControl("DDLStaffName")
        If Not DDL Is Nothing Then
            LI = New ListItem

            LI.Text = parRow("acmEmpNo") & " " & _
                      parRow("acmWorkUserNo") & ""
            LI.Value = parRow("acmEmpNo") & ""
            DDL.Items.Clear()
            DDL.Items.Add(LI)
            DDL.ToolTip = parRow("acmEmpNo") & ""
        End If

        TB = Me.FindControl("TBTel")
        If Not TB Is Nothing Then
            If Not DDL Is Nothing Then
                ' The phone number is looked up from the staff list's only item, whose value is
                ' acmEmpNo. Without DDLStaffName, TBTel keeps its old text.
                TB.Text = GetWorkUserTel(DDL.SelectedValue)
            End If
        End If

        TBEmpName.Text = parRow("acmWorkUserNo") & ""

        DDL = Me.FindControl("DDLAcmProdDepCode")
        If Not DDL Is Nothing Then
            LI = New ListItem

            LI.Text = parRow("baiName") & ""
            ' The value joins the base-items kind code and the department code with a colon. The
            ' ToolTip keeps the department code alone.
            LI.Value = parRow("acmBaseItemsKindCode") & ":" & parRow("acmProdDepCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(LI)
            DDL.ToolTip = parRow("acmProdDepCode") & ""
        End If

        DDL = Me.FindControl("DDLAcmVisaKind")
        If Not DDL Is Nothing Then
            LI = New ListItem

            LI.Text = parRow("vskName") & ""
            LI.Value = parRow("acmVisaKindCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(LI)
            DDL.ToolTip = parRow("acmVisaKindCode") & ""
        End If

        DDL = Me.FindControl("DDLAcmProdMethod")
        If Not DDL Is Nothing Then
            LI = New ListItem

            LI.Text = parRow("pcmName") & ""
            LI.Value = parRow("acmProdMethodCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(LI)
            DDL.ToolTip = parRow("acmProdMethodCode") & ""
        End If

        ' Only the string "1" counts as passed. Both pass check boxes then get the same state and
        ' a "user｜date" ToolTip.
        If parRow("acmPassFlag") & "" = "1" Then
            CBAccPassFlag.Checked = True
            CBAccPassFlag.ToolTip = parRow("acmPassUser") & "｜" & _
                                    parRow("acmPassDate") & ""

            CBAcmPassFlag.Checked = True
            CBAcmPassFlag.ToolTip = parRow("acmPassUser") & "｜" & _
                                    parRow("acmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""

            CBAcmPassFlag.Checked = False
            CBAcmPassFlag.ToolTip = ""
        End If

        CB = Me.FindControl("CBAllowanceFlag")
        If Not CB Is Nothing Then
            ' The numeric column value is kept as the ToolTip text, and Checked is true for any
            ' nonzero value; for example 2 checks the box and 0 clears it. The later flag check
            ' boxes follow the same pattern.
            CB.ToolTip = Val(parRow("acmProdVisaKind") & "")   ' "0.核撥, 1.須補件」 
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        CB = Me.FindControl("CBDocFlag")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmProdLevelKind") & "")   '是否為直屬.5:一般件, 0:關件  
            CB.Checked = IIf(CB.ToolTip = 0, False, True)   '0:關件 
        End If

        CB = Me.FindControl("CBSeparateFlag")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmProdKind") & "")   ' "0.撥款, 1.結案, 2.決行set ,3.決行cancel,4:決行Fax
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        CB = Me.FindControl("CBAddVisa")
        If Not CB Is Nothing Then
            ' This reads TBAcmTopWordNum, which was filled earlier in this method, so it must stay
            ' after that assignment.
            If Trim(TBAcmTopWordNum.Text) <> "" Then
                CB.Checked = True
            Else
                CB.Checked = False
            End If

        End If

        ' acmActKind is converted to a Boolean and set on CBAcmActKind by control name, through
        ' the helper.
        MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBAcmActKind", MyExtensionsTools.ExtenBoolean.ToMyBoolean(parRow("acmActKind").ToString()))


        TB = Me.FindControl("TBAcmPassDate")
        If Not TB Is Nothing Then
            TB.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmPassDate") & "")
        End If
        TB = Me.FindControl("TBAcmPassMemo")
        If Not TB Is Nothing Then
            TB.Text = parRow("acmPassMemo") & ""
        End If

        TB = Me.FindControl("TBAcmPassMoney")
        If Not TB Is Nothing Then
            ' An empty pass amount leaves the box blank rather than showing "0", unlike
            ' TBAcmMoney.
            If parRow("acmPassMoney") & "" = "" Then
                TB.Text = ""
            Else
                TB.Text = Format(Val(parRow("acmPassMoney") & ""), "#,0")
            End If
        End If

        If parRow("acmUnitPassFlag") & "" = "1" Then
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = parRow("acmUnitPassUser") & "｜" & _
                                        parRow("acmUnitPassDate") & ""

        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If

        ' The label is filled from a database lookup keyed by this record's word number.
        LBShowAllAcmWord.Text = DB.BaseSql.DAT.BaseActDT.GetAllAcmWordNum(parRow("acmWordNum") & "")

        CB = Me.FindControl("CBEPayment")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmEtcPayment") & "")   '"0:不搭其它廠商, 1:搭其它廠商, 
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        CB = Me.FindControl("CBAutoBid")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmAutoBidFlag") & "")    '是否為待標案進入 
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        CB = Me.FindControl("CBAutoTempPay")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmAutoPrePayFlag") & "")    '是否自動暫付(依premash之設定) 
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        CB = Me.FindControl("CBSelfProdFlag")
        If Not CB Is Nothing Then
            CB.ToolTip = Val(parRow("acmSelfProdFlag") & "")    '是否為自辦
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        ' These lists were rebuilt above with one item, so FindIdx looks for the stored code among
        ' that item's values.
        DDL = Me.FindControl("DDLAcmProdDepCode")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDL.Items, parRow("acmProdDepCode") & "", False)
        End If

        DDL = Me.FindControl("DDLAcmVisaKind")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDL.Items, parRow("acmVisaKindCode") & "", False)
        End If

        DDL = Me.FindControl("DDLAcmProdMethod")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDL.Items, parRow("acmProdMethodCode") & "", False)
        End If

        TB = Me.FindControl("TBAcpPayHour")
        If Not TB Is Nothing Then
            ' Try/Catch guards the acp* columns. Indexing a DataRow by a column name the table
            ' lacks throws, and the catch blanks the box instead.
            Try
                TB.Text = parRow("acpPayHour") & ""
            Catch ex As Exception
                TB.Text = ""
            End Try
        End If

        Tb = Me.FindControl("TBAcpReturnDate")
        If Not TB Is Nothing Then
            Try
                TB.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acpReturnDate") & "")
            Catch ex As Exception
                TB.Text = ""
            End Try
        End If

        Tb = Me.FindControl("TBAcpPrePayDate")
        If Not TB Is Nothing Then
            Try
                TB.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acpPrePayDate") & "")
            Catch ex As Exception
                TB.Text = ""
            End Try
        End If

        ' The requiring department is shown as a single item from the row, like the other lookup
        ' lists.
        DDL = Me.FindControl("DDLRequireDep")
        If Not DDL Is Nothing Then
            LI = New ListItem
            LI.Text = parRow("acmRequireDepName") & ""
            LI.Value = parRow("acmRequireDepCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(LI)
        End If

        TB = Me.FindControl("TBRequireUserName")
        If Not TB Is Nothing Then
            TB.Text = parRow("acmRequireUserName") & ""
        End If

        TB = Me.FindControl("TBAcmRequireDate")
        If Not TB Is Nothing Then
            TB.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("acmRequireDate") & "")
        End If

        ' This raw value is overwritten below with a normalised "0" or "1".
        TB = Me.FindControl("TBCateGrpFlag")
        If Not TB Is Nothing Then
            TB.Text = parRow("acmCateGrpFlag") & ""
        End If

        'acmReserveFlag 
        CB = Me.FindControl("CBAcmReserveFlag")
        If Not CB Is Nothing Then
            ' Same flag pattern: a nonzero acmReserveFlag checks the box.
            CB.ToolTip = Val(parRow("acmReserveFlag") & "")  '申請保留
            CB.Checked = IIf(CB.ToolTip = 0, False, True)
        End If

        TB = Me.FindControl("TBAcmReserveWordNum")
        If Not TB Is Nothing Then
            TB.Text = parRow("acmReserveWordNum") & ""
        End If


        dstr = parRow("acmCateGrpFlag").ToString
        ' An empty value or "0" maps to text "0" and list index 0. Any other value, e.g. "2", maps
        ' to "1" and index 1. These controls are used directly, so they must exist on the page.
        If dstr.Length = 0 OrElse dstr = "0" Then
            TBCateGrpFlag.Text = "0"
            CBCateGrpFlag.SelectedIndex = 0
        Else
            TBCateGrpFlag.Text = "1"
            CBCateGrpFlag.SelectedIndex = 1
        End If

    End Sub


End Class
