' Fills the page's detail-entry controls from one saved application DataRow so that an existing
' record can be shown again. ShowGridSelectData reads the row's columns and writes them into text
' boxes, check boxes and drop-down lists. Each drop-down is rebuilt to hold a single item made
' from the row. Controls that a page layout may leave out are looked up with FindControl and
' skipped when Nothing; controls referenced directly must exist. Numeric flags are kept as text in
' a check box ToolTip, and Checked is derived from that value.
Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports ToolsFun.GridViewFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.ValueCheckFun
Imports DB.BaseSql
Imports DB.BaseSql.DAT
Imports DB.Base
Imports DB.Base.BIZ
Imports DB.SystemData
Imports DB.BasicData
Imports TM.Controller
Imports Sys.FileUploadManager.ServerControl
Imports System.Data
Imports BL.ActFun
Imports BL.ActFun.Biz
Imports BL.Act

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    '將資料帶入明細輸入畫面
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        Dim tmpCheckBox As CheckBox
        Dim tmpTextBox As TextBox
        Dim tmpDDL As DropDownList
        Dim tmpLI As ListItem
        Dim tmpFileUpload As FileUploadManagerX
        Dim tmpFileUploadedList As FileUploadedList
        Dim tmpLB As Label
        Dim tmpstr As String
        ' Appending "" to a column value turns DBNull into an empty string, so missing data shows
        ' as blank instead of throwing; the same idiom is used for nearly every column below. The
        ' Text holds the visible word number while the ToolTip keeps acmNo.
        TBAcmWordNum.Text = parRow.Item("acmWordNum") & ""                                      '行政申請單號 
        TBAcmWordNum.ToolTip = parRow.Item("acmNo") & ""                                        '行政申請編號
        ' FindControl returns Nothing when this layout has no control with that ID, and the field
        ' is then skipped.
        tmpTextBox = FindControl("TBWordSubNum")                                                '行政申請單號副號
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmWordNumSubNo") & ""
        End If
        TBAcmMarkDate.Text = WDateToCDate(parRow.Item("acmMarkDate") & "")                      '申請日
        TBAcmTopWordNum.Text = parRow.Item("acmSourWordNum") & ""                               '原申請單號 acmSourWordNum
        TBAcmTopWordNum.ToolTip = parRow.Item("acmTopWordNum") & ""                              '原申請編號 acmTopWordNum 
        ' Val returns 0 for empty or non-numeric text, and "#,0" adds thousands separators with no
        ' decimals, so "1234567.6" shows as "1,234,568" and an empty column shows as "0".
        TBAcmMoney.Text = Format(Val(parRow.Item("acmMoney") & ""), "#,0")                      '金額
        tmpTextBox = FindControl("TBAcmMemo")                                                   '備註
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmMemo") & ""
        End If
        tmpTextBox = FindControl("TBAcmSubMemo")                                                 '措施/產品(服務)
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmSubMemo") & ""
        End If
        '申請人員工號
        tmpLI = New ListItem
        tmpLI.Text = parRow.Item("DepName") & ""
        tmpLI.Value = parRow.Item("acmWorkUnitNo") & ""
        ' The list is cleared and given only the saved department, so it shows the stored value
        ' rather than every available choice.
        DDLWorkDep.Items.Clear()
        DDLWorkDep.Items.Add(tmpLI)

        tmpDDL = FindControl("DDLStaffName")
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            ' The shown text joins the two columns with a space, e.g. acmEmpNo "E01" and
            ' acmWorkUserNo "W9" give "E01 W9", while the value keeps only acmEmpNo.
            tmpLI.Text = parRow.Item("acmEmpNo") & " " & parRow.Item("acmWorkUserNo") & ""
            tmpLI.Value = parRow.Item("acmEmpNo") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            tmpDDL.ToolTip = parRow.Item("acmEmpNo") & ""
        End If

        tmpTextBox = FindControl("TBTel")                                               '串計價聯絡電話
        If Not tmpTextBox Is Nothing Then
            ' tmpDDL still refers to DDLStaffName here, so this block must stay after the staff
            ' block. Because that list holds one item, SelectedValue is acmEmpNo. If DDLStaffName
            ' is absent, the phone box is left unchanged.
            If Not tmpDDL Is Nothing Then
                tmpTextBox.Text = GetWorkUserTel(tmpDDL.SelectedValue)
            End If
        End If

        TBEmpName.Text = parRow.Item("acmWorkUserNo") & ""

        '作業科別
        tmpDDL = FindControl("DDLAcmProdDepCode")
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            tmpLI.Text = parRow.Item("baiName") & ""
            ' The value packs two codes with a colon, e.g. kind "K1" and department "D05" give
            ' "K1:D05", while the ToolTip keeps only the department code.
            tmpLI.Value = parRow.Item("acmBaseItemsKindCode") & ":" & parRow.Item("acmProdDepCode") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            tmpDDL.ToolTip = parRow.Item("acmProdDepCode") & ""
        End If

        '簽文種類
        tmpDDL = FindControl("DDLAcmVisaKind")
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            tmpLI.Text = parRow.Item("vskName") & ""
            tmpLI.Value = parRow.Item("acmVisaKindCode") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            tmpDDL.ToolTip = parRow.Item("acmVisaKindCode") & ""
        End If

        '結果遞送方式
        tmpDDL = FindControl("DDLAcmProdMethod")
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            tmpLI.Text = parRow.Item("pcmName") & ""
            tmpLI.Value = parRow.Item("acmProdMethodCode") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            tmpDDL.ToolTip = parRow.Item("acmProdMethodCode") & ""
        End If

        '會計部審查
        If (parRow.Item("acmPassFlag") & "") = "1" Then
            CBAccPassFlag.Checked = True
            CBAccPassFlag.ToolTip = parRow.Item("acmPassUser") & "｜" & parRow.Item("acmPassDate") & ""
            CBAcmPassFlag.Checked = True
            CBAcmPassFlag.ToolTip = parRow.Item("acmPassUser") & "｜" & parRow.Item("acmPassDate") & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
            CBAcmPassFlag.Checked = False
            CBAcmPassFlag.ToolTip = ""
        End If

        '業注費
        tmpCheckBox = FindControl("CBAllowanceFlag")
        If Not tmpCheckBox Is Nothing Then
            ' The flag goes into the ToolTip as text and is then compared with 0 through
            ' late-bound conversion, e.g. "2" gives Checked True, while an empty column gives Val
            ' 0 and leaves the box unchecked.
            tmpCheckBox.ToolTip = Val(parRow.Item("acmProdVisaKind") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '文號
        tmpCheckBox = FindControl("CBDocFlag")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmProdLevelKind") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '分件
        tmpCheckBox = FindControl("CBSeparateFlag")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmProdKind") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '加會簽
        tmpCheckBox = FindControl("CBAddVisa")
        If Not tmpCheckBox Is Nothing Then
            ' This box is not read from a column; it depends on the original application number
            ' already written into TBAcmTopWordNum above, so that assignment must run first.
            If Trim(TBAcmTopWordNum.Text) <> "" Then
                tmpCheckBox.Checked = True
            Else
                tmpCheckBox.Checked = False
            End If
        End If

        '傳送分會辦
        MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBAcmActKind", MyExtensionsTools.ExtenBoolean.ToMyBoolean(parRow.Item("acmActKind").ToString()))

        '第一次副署日期
        tmpTextBox = FindControl("TBAcmPassDate")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = WDateToCDate(parRow.Item("acmPassDate") & "")
        End If


        '副署備註
        tmpTextBox = FindControl("TBAcmPassMemo")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmPassMemo") & ""
        End If

        '副署金額
        tmpTextBox = FindControl("TBAcmPassMoney")
        If Not tmpTextBox Is Nothing Then
            ' An empty pass amount stays blank instead of showing "0", unlike the acmMoney fields,
            ' which show 0 when empty.
            If (parRow.Item("acmPassMoney") & "") = "" Then
                tmpTextBox.Text = ""

            Else
                tmpTextBox.Text = Format(Val(parRow.Item("acmPassMoney") & ""), "#,0")
            End If
        End If

        '第二次副署
        If (parRow.Item("acmUnitPassFlag") & "") = "1" Then
            ' Same rule as the first review: only "1" checks the box, and the ToolTip then records
            ' the user and date.
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = parRow.Item("acmUnitPassUser") & "｜" & parRow.Item("acmUnitPassDate") & ""
        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If


        '顯示所有收文字號
        Me.LBShowAllAcmWord.Text = DB.BaseSql.DAT.BaseActDT.GetAllAcmWordNum(parRow.Item("acmWordNum") & "")

        tmpCheckBox = FindControl("CBEPayment")
        If Not tmpCheckBox Is Nothing Then
            ' The next three flags follow the same ToolTip pattern, where any nonzero value checks
            ' the box.
            tmpCheckBox.ToolTip = Val(parRow.Item("acmEtcPayment") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If
        tmpCheckBox = FindControl("CBAutoBid")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmAutoBidFlag") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If
        tmpCheckBox = FindControl("CBAutoTempPay")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmAutoPrePayFlag") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '自辦案件
        tmpCheckBox = FindControl("CBSelfProdFlag")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmSelfProdFlag") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        ' These selections run after the lists were reduced to one item, setting SelectedIndex
        ' from FindIdx on the stored code.
        tmpDDL = FindControl("DDLAcmProdDepCode")
        If Not tmpDDL Is Nothing Then
            tmpDDL.SelectedIndex = FindIdx(tmpDDL.Items, parRow.Item("acmProdDepCode") & "", False)
        End If

        tmpDDL = FindControl("DDLAcmVisaKind")
        If Not tmpDDL Is Nothing Then
            tmpDDL.SelectedIndex = FindIdx(tmpDDL.Items, parRow.Item("acmVisaKindCode") & "", False)
        End If

        tmpDDL = FindControl("DDLAcmProdMethod")
        If Not tmpDDL Is Nothing Then
            tmpDDL.SelectedIndex = FindIdx(tmpDDL.Items, parRow.Item("acmProdMethodCode") & "", False)
        End If

        '串計價工作小時
        tmpTextBox = FindControl("TBAcpPayHour")
        If Not tmpTextBox Is Nothing Then
            ' The acp columns are wrapped in Try because DataRow.Item throws when the row's table
            ' lacks that column; the box is then blanked instead of the whole page failing.
            Try
                tmpTextBox.Text = parRow.Item("acpPayHour") & ""
            Catch ex As Exception
                tmpTextBox.Text = ""
            End Try
        End If

        '還款日
        tmpTextBox = FindControl("TBAcpReturnDate")
        If Not tmpTextBox Is Nothing Then
            Try
                ' A failure here, whether from a missing column or from the date conversion, is
                ' handled the same way and leaves the box empty.
                tmpTextBox.Text = WDateToCDate(parRow.Item("acpReturnDate") & "")
            Catch ex As Exception
                tmpTextBox.Text = ""
            End Try
        End If

        '預計支付日期
        tmpTextBox = FindControl("TBAcpPrePayDate")
        If Not tmpTextBox Is Nothing Then
            Try
                tmpTextBox.Text = WDateToCDate(parRow.Item("acpPrePayDate") & "")
            Catch ex As Exception
                tmpTextBox.Text = ""
            End Try
        End If

        '業務單位
        tmpDDL = FindControl("DDLRequireDep")
        ' Unlike the earlier lists, this one gets no ToolTip, only a single item built from the
        ' name and code columns.
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            tmpLI.Text = parRow.Item("acmRequireDepName") & ""
            tmpLI.Value = parRow.Item("acmRequireDepCode") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
        End If

        '業務單位聯絡人
        tmpTextBox = FindControl("TBRequireUserName")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmRequireUserName") & ""
        End If

        '交辦日期
        tmpTextBox = FindControl("TBAcmRequireDate")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = WDateToCDate(parRow.Item("acmRequireDate") & "")
        End If

        '郵寄分類
        tmpTextBox = FindControl("TBCateGrpFlag")
        If Not tmpTextBox Is Nothing Then
            ' This text is overwritten at the end of the method by the normalized 0/1 value.
            tmpTextBox.Text = parRow.Item("acmCateGrpFlag") & ""
        End If

        '保留
        tmpCheckBox = FindControl("CBAcmReserveFlag")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmReserveFlag") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '申請文號
        tmpTextBox = FindControl("TBAcmReserveWordNum")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmReserveWordNum") & ""
        End If

        'acmExt
        tmpTextBox = FindControl("txtacmExt")
        If Not tmpTextBox Is Nothing Then
            tmpTextBox.Text = parRow.Item("acmExt") & ""
        End If

        '附件資料
        tmpFileUpload = FindControl("FileUploadManagerX1")
        If Not tmpFileUpload Is Nothing Then
            ' With no attachment key, the uploader is cast to FileUploadManager and Start is
            ' called; otherwise LoadKey is given the stored key.
            If parRow.Item("acmFimPK") & "" = "" Then
                CType(tmpFileUpload, Sys.FileUploadManager.ServerControl.FileUploadManager).Start()

            Else
                tmpFileUpload.LoadKey(parRow.Item("acmFimPK") & "")
            End If
        End If

        '附件資料
        tmpFileUploadedList = FindControl("FileUploadedList1")
        If Not tmpFileUploadedList Is Nothing Then
            ' The read-only file list gets the same key, which is empty when the record has no
            ' attachments.
            tmpFileUploadedList.Key = parRow.Item("acmFimPK") & ""
        End If

        '表單簽核名稱
        tmpDDL = FindControl("DDLAcmFormName")
        tmpLB = FindControl("LBNowFormName")
        ' LBNowFormName is only updated when DDLAcmFormName exists, even if the label is on the
        ' page.
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            tmpLI.Text = parRow.Item("acmFormName") & ""
            tmpLI.Value = parRow.Item("acmFormName") & ""
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            If Not tmpLB Is Nothing Then
                tmpLB.Text = parRow.Item("acmFormName") & ""
            End If
        End If

        tmpTextBox = FindControl("TBAcmMoney1")                      '金額
        If Not tmpTextBox Is Nothing Then
            ' The same formatting as TBAcmMoney is used, so both amount boxes agree.
            tmpTextBox.Text = Format(Val(parRow.Item("acmMoney") & ""), "#,0")
        End If

        '加入行政系統
        tmpCheckBox = FindControl("CBAcmAddInMisFlag")
        If Not tmpCheckBox Is Nothing Then
            tmpCheckBox.ToolTip = Val(parRow.Item("acmAddInMisFlag") & "")
            tmpCheckBox.Checked = IIf(tmpCheckBox.ToolTip = 0, False, True)
        End If

        '表單承辦人 
        tmpDDL = FindControl("DDLBPMAccount")
        tmpLB = FindControl("LBNowBPMAccount")
        If Not tmpDDL Is Nothing Then
            tmpLI = New ListItem
            ' With no account stored, the single item shows "......" with an empty value, and the
            ' label below becomes blank.
            If (parRow.Item("BPMAccount") & "") = "" Then
                tmpLI.Text = "......"
                tmpLI.Value = parRow.Item("BPMAccount") & ""
            Else
                tmpLI.Text = parRow.Item("BPMDisplayName") & ""
                tmpLI.Value = parRow.Item("BPMAccount") & ""
            End If
            tmpDDL.Items.Clear()
            tmpDDL.Items.Add(tmpLI)
            If Not tmpLB Is Nothing Then
                tmpLB.Text = parRow.Item("BPMAccount") & ""
            End If
        End If

        ' ToString turns DBNull into "", so null, empty and "0" all map to 0, and any other value
        ' maps to 1, e.g. "2" becomes "1". TBCateGrpFlag and CBCateGrpFlag are referenced
        ' directly, so both must exist, and CBCateGrpFlag needs at least two items for index 1.
        tmpstr = parRow.Item("acmCateGrpFlag").ToString()
        If tmpstr.Length = 0 OrElse tmpstr = "0" Then
            TBCateGrpFlag.Text = "0"
            CBCateGrpFlag.SelectedIndex = 0
        Else
            TBCateGrpFlag.Text = "1"
            CBCateGrpFlag.SelectedIndex = 1
        End If
    End Sub
End Class
