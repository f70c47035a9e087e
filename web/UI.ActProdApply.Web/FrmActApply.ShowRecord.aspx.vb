' Fills the page's form from one selected grid row and then switches its controls into entry
' state. ShowGridSelectData copies each column of a DataRow into text boxes, check boxes and
' dropdowns, rebuilding each dropdown with only the stored item, so the page shows saved values
' rather than full option lists. BtnAddStatus then enables the data-entry controls, turns off the
' record buttons and search, and decides which approval check boxes can change from strModFlag and
' the user-level settings. Controls looked up through FindControl are optional and skipped when
' absent, while controls referenced directly must exist on the page.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports MyClassLibrary
Imports MyWebTools
Imports MyExtensionsTools
Imports DB.Base.BIZ.BaseBiz
Imports ToolsFun.WebDDListFun
Imports ToolsFun.LogFun
Imports DB.BaseSql.DAT.BaseActDT
Imports DB.BaseSql.DAT.BaseDT


Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copies one record into the form. Appending "" turns DBNull into an empty string, so null
    ''' columns show as blank text. Tooltips often keep the underlying code or number behind what
    ''' the control displays. A column missing from parRow throws, except inside the three Try
    ''' blocks further down.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)

        TBAcmWordNum.Text = parRow.Item("acmWordNum") & ""
        ' The ToolTip carries acmNo while Text shows the word number, so the record key stays with
        ' the displayed value.
        TBAcmWordNum.ToolTip = parRow.Item("acmNo") & ""
        ' FindControl returns Nothing when the control is not on this page, so every optional
        ' control is checked before use.
        Dim objText As TextBox = Me.FindControl("TBWordSubNum")
        If Not objText Is Nothing Then objText.Text = parRow.Item("acmWordNumSubNo") & ""
        TBAcmMarkDate.Text = WDateToCDate(parRow.Item("acmMarkDate") & "")
        TBAcmTopWordNum.Text = parRow.Item("acmSourWordNum") & ""
        TBAcmTopWordNum.ToolTip = parRow.Item("acmTopWordNum") & ""
        ' Val of an empty string is 0, so a null amount shows "0". For example, "12345.6" becomes
        ' 12345.6 and formats as "12,346".
        TBAcmMoney.Text = Format(Val(parRow.Item("acmMoney") & ""), "#,0")

        objText = Me.FindControl("TBAcmMemo")
        If Not objText Is Nothing Then objText.Text = parRow.Item("acmMemo") & ""
        objText = Me.FindControl("TBAcmSubMemo")
        If Not objText Is Nothing Then objText.Text = parRow.Item("acmSubMemo") & ""

        Dim obj As CheckBox
        Dim DDL As DropDownList
        Dim Lst As ListItem

        ' The list is cleared and given only the stored item, with the department name as Text and
        ' acmWorkUnitNo as Value.
        Lst = New ListItem
        Lst.Text = parRow.Item("DepName") & ""
        Lst.Value = parRow.Item("acmWorkUnitNo") & ""
        DDLWorkDep.Items.Clear()
        DDLWorkDep.Items.Add(Lst)

        ' DDL stays Nothing when DDLStaffName is absent, which also skips the phone lookup below.
        DDL = Me.FindControl("DDLStaffName")
        If Not DDL Is Nothing Then
            Lst = New ListItem
            ' Text joins acmEmpNo and acmWorkUserNo with a space, while Value holds acmEmpNo
            ' alone.
            Lst.Text = (parRow.Item("acmEmpNo") & " " & parRow.Item("acmWorkUserNo")) & ""
            Lst.Value = parRow.Item("acmEmpNo") & ""
            DDL.Items.Clear()
            DDL.Items.Add(Lst)
            DDL.ToolTip = parRow.Item("acmEmpNo") & ""

        End If

        Dim objTel As TextBox = FindControl("TBTel")
        If Not objTel Is Nothing Then

            If Not DDL Is Nothing Then
                ' SelectedValue is the single item just added, so the phone is looked up by
                ' acmEmpNo. This must run after the staff list is rebuilt.
                objTel.Text = GetWorkUserTel(DDL.SelectedValue)
            End If

        End If

        TBEmpName.Text = parRow.Item("acmWorkUserNo") & ""

        'DDLAcmProdDepCode
        DDL = Me.FindControl("DDLAcmProdDepCode")
        If Not DDL Is Nothing Then
            Lst = New ListItem
            Lst.Text = parRow.Item("baiName") & ""
            ' Value joins two codes with a colon, so kind "A" and department "12" give "A:12". The
            ' ToolTip keeps the department code alone.
            Lst.Value = parRow.Item("acmBaseItemsKindCode") & ":" & parRow.Item("acmProdDepCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(Lst)
            DDL.ToolTip = parRow.Item("acmProdDepCode") & ""

        End If

        'acmVisaKindCode
        DDL = Me.FindControl("DDLAcmVisaKind")
        If Not DDL Is Nothing Then
            Lst = New ListItem
            Lst.Text = parRow.Item("vskName") & ""
            Lst.Value = parRow.Item("acmVisaKindCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(Lst)
            DDL.ToolTip = parRow.Item("acmVisaKindCode") & ""

        End If
        'acmProdMethodCode
        DDL = Me.FindControl("DDLAcmProdMethod")
        If Not DDL Is Nothing Then
            Lst = New ListItem
            Lst.Text = parRow.Item("pcmName") & ""
            Lst.Value = parRow.Item("acmProdMethodCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(Lst)
            DDL.ToolTip = parRow.Item("acmProdMethodCode") & ""

        End If


        ' Only the exact string "1" counts as passed. Any other value, null included, clears both
        ' boxes and their tooltips, so the two boxes always show the same state.
        If (parRow.Item("acmPassFlag") & "" = "1") Then
            CBAccPassFlag.Checked = True
            ' The tooltip reads user, then a full-width bar "｜", then the pass date.
            CBAccPassFlag.ToolTip = (parRow.Item("acmPassUser") & "｜" & parRow.Item("acmPassDate")) & ""
            CBAcmPassFlag.Checked = True
            CBAcmPassFlag.ToolTip = (parRow.Item("acmPassUser") & "｜" & parRow.Item("acmPassDate")) & ""
        Else
            CBAccPassFlag.Checked = False
            CBAccPassFlag.ToolTip = ""
            CBAcmPassFlag.Checked = False
            CBAcmPassFlag.ToolTip = ""

        End If

        obj = Me.FindControl("CBAllowanceFlag")
        If Not obj Is Nothing Then
            ' The ToolTip stores the number as text, for example "3". Comparing it with 0 converts
            ' it back, so any nonzero value, negative too, checks the box, and null or non-numeric
            ' text leaves it unchecked. The same pattern repeats for the flag check boxes below.
            obj.ToolTip = Val(parRow.Item("acmProdVisaKind") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If
        obj = Me.FindControl("CBDocFlag")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmProdLevelKind") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If
        obj = Me.FindControl("CBSeparateFlag")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmProdKind") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If

        obj = Me.FindControl("CBAddVisa")
        If Not obj Is Nothing Then
            ' This depends on TBAcmTopWordNum having been filled above. A value of only spaces
            ' counts as empty and unchecks the box.
            If Trim(TBAcmTopWordNum.Text) <> "" Then
                obj.Checked = True
            Else
                obj.Checked = False
            End If
        End If

        ObjCtrlTool.SetCtrlVal(Me, "CBAcmActKind", ExtenBoolean.ToMyBoolean(parRow.Item("acmActKind").ToString))


        'TBAcmPassDate
        objText = Me.FindControl("TBAcmPassDate")
        If Not objText Is Nothing Then objText.Text = WDateToCDate(parRow.Item("acmPassDate") & "")
        objText = Me.FindControl("TBAcmPassMemo")
        If Not objText Is Nothing Then objText.Text = parRow.Item("acmPassMemo") & ""
        Dim objPassMoney As TextBox = Me.FindControl("TBAcmPassMoney")
        If Not objPassMoney Is Nothing Then
            ' Unlike acmMoney, an empty pass amount stays blank instead of becoming "0".
            If (parRow.Item("acmPassMoney") & "" = "") Then
                objPassMoney.Text = ""
            Else
                objPassMoney.Text = Format(Val(parRow.Item("acmPassMoney") & ""), "#,0")

            End If

        End If

        'END TBAcmPassDate
        If (parRow.Item("acmUnitPassFlag") & "" = "1") Then
            CBAcmUnitPassFlag.Checked = True
            CBAcmUnitPassFlag.ToolTip = (parRow.Item("acmUnitPassUser") & "｜" & parRow.Item("acmUnitPassDate")) & ""
        Else
            CBAcmUnitPassFlag.Checked = False
            CBAcmUnitPassFlag.ToolTip = ""
        End If

        ' The label is built from the record's word number, not from any control's current text.
        LBShowAllAcmWord.Text = GetAllAcmWordNum(parRow.Item("acmWordNum") & "")


        obj = Me.FindControl("CBEPayment")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmEtcPayment") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If
        obj = Me.FindControl("CBAutoBid")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmAutoBidFlag") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))

        End If
        obj = Me.FindControl("CBAutoTempPay")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmAutoPrePayFlag") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If

        obj = Me.FindControl("CBSelfProdFlag")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmSelfProdFlag") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If

        ' Selection is applied after all other fields are filled. Each of these lists holds only
        ' the one item added earlier in this method.
        DDL = Me.FindControl("DDLAcmProdDepCode")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = FindIdx(DDL.Items, parRow.Item("acmProdDepCode") & "", False)

        End If

        DDL = Me.FindControl("DDLAcmVisaKind")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = FindIdx(DDL.Items, parRow.Item("acmVisaKindCode") & "", False)

        End If


        DDL = Me.FindControl("DDLAcmProdMethod")
        If Not DDL Is Nothing Then
            DDL.SelectedIndex = FindIdx(DDL.Items, parRow.Item("acmProdMethodCode") & "", False)

        End If

        objText = Me.FindControl("TBAcpPayHour")
        If Not objText Is Nothing Then

            ' A column absent from the row makes Item throw, and so would a failed conversion.
            ' Either case blanks the box instead of aborting the whole fill; the other fields have
            ' no such guard.
            Try
                objText.Text = parRow.Item("acpPayHour") & ""


            Catch ex As Exception
                objText.Text = ""

            End Try

        End If

        objText = Me.FindControl("TBAcpReturnDate")
        If Not objText Is Nothing Then
            Try
                objText.Text = WDateToCDate(parRow.Item("acpReturnDate") & "")

            Catch ex As Exception
                objText.Text = ""


            End Try

        End If

        objText = Me.FindControl("TBAcpPrePayDate")
        If Not objText Is Nothing Then

            Try
                objText.Text = WDateToCDate(parRow.Item("acpPrePayDate") & "")

            Catch ex As Exception
                objText.Text = ""

            End Try

        End If

        'DDLRequireDep
        DDL = Me.FindControl("DDLRequireDep")
        If Not DDL Is Nothing Then
            Lst = New ListItem

            Lst.Text = parRow.Item("acmRequireDepName") & ""
            Lst.Value = parRow.Item("acmRequireDepCode") & ""
            DDL.Items.Clear()
            DDL.Items.Add(Lst)

        End If



        objText = Me.FindControl("TBRequireUserName")
        If Not objText Is Nothing Then
            objText.Text = parRow.Item("acmRequireUserName") & ""

        End If
        objText = Me.FindControl("TBAcmRequireDate")
        If Not objText Is Nothing Then

            objText.Text = WDateToCDate(parRow.Item("acmRequireDate") & "")

        End If

        objText = Me.FindControl("TBCateGrpFlag")
        If Not objText Is Nothing Then

            objText.Text = parRow.Item("acmCateGrpFlag") & ""

        End If

        obj = Me.FindControl("CBAcmReserveFlag")
        If Not obj Is Nothing Then
            obj.ToolTip = Val(parRow.Item("acmReserveFlag") & "")
            obj.Checked = CBool(IIf(obj.ToolTip = 0, False, True))
        End If


        objText = Me.FindControl("TBAcmReserveWordNum")
        If Not objText Is Nothing Then

            objText.Text = parRow.Item("acmReserveWordNum") & ""

        End If


        ' This overrides what was written into TBCateGrpFlag above. Empty or "0" gives "0" and the
        ' first option, and any other value, such as "2", gives "1" and the second option.
        ' DBNull.ToString returns an empty string, so null falls into the first branch.
        Dim sCate As String = parRow.Item("acmCateGrpFlag").ToString()
        If sCate.Length = 0 OrElse sCate = "0" Then
            TBCateGrpFlag.Text = "0"
            CBCateGrpFlag.SelectedIndex = 0
        Else
            TBCateGrpFlag.Text = "1"
            CBCateGrpFlag.SelectedIndex = 1
        End If

    End Sub


    ''' <summary>
    ''' Puts the form into entry mode: record buttons off, Save and Cancel on, and data fields
    ''' enabled according to mode flags and user level.
    ''' </summary>
    Private Sub BtnAddStatus()

        Dim obj As CheckBox
        Dim objText As TextBox
        Dim DDL As DropDownList

        ' While entering data, only Save and Cancel stay active among the record buttons.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False

        '保存  
        BtnSave.Enabled = True

        '返回
        BtnCancel.Enabled = True

        '查询 
        BtnSearch.Enabled = False

        '打印1 
        BtnPrint1.Disabled = True

        ' The approval boxes stop posting back on click, so toggling them during entry causes no
        ' round trip.
        CBAccPassFlag.AutoPostBack = False
        CBAcmPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcmUnitPassFlag.AutoPostBack = False


        ' strModFlag decides which approval box is editable. "2" allows both pass boxes, "3" only
        ' CBSecrearyFlag, "5" only the unit pass box, and any other value none.
        If strModFlag = "2" Then
            CBAccPassFlag.Enabled = True
            CBAcmPassFlag.Enabled = True
            ' When strAutoPassByModify is "1", both pass boxes are pre-checked, overriding
            ' whatever ShowGridSelectData loaded.
            If strAutoPassByModify = "1" Then
                CBAccPassFlag.Checked = True
                CBAcmPassFlag.Checked = True
            End If

            CBSecrearyFlag.Enabled = False
            CBAcmUnitPassFlag.Enabled = False

            CBCateGrpFlag.Visible = True
            CBCateGrpFlag.Enabled = True
            ' The category group resets to the first option only when the work status in ViewState
            ' is "add". Otherwise it keeps the loaded selection.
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


        '激活通行证
        obj = Me.FindControl("CBAllowanceFlag")
        If Not obj Is Nothing Then obj.Enabled = True

        '军字第1号
        obj = Me.FindControl("CBDocFlag")
        ' CBDocFlag stays read-only in entry mode while the neighbouring flags become editable.
        If Not obj Is Nothing Then obj.Enabled = False

        ObjCtrlTool.SetCtrlEnabled("CBAcmActKind", True)

        '军字第分文件
        obj = Me.FindControl("CBSeparateFlag")
        If Not obj Is Nothing Then obj.Enabled = True

        '加签字令
        obj = Me.FindControl("CBAddVisa")
        If Not obj Is Nothing Then obj.Enabled = True

        '办文发稿日期  
        objText = Me.FindControl("TBAcmMarkDate")
        If Not objText Is Nothing Then
            ' The mark date is editable when strEnableMarkDate is "1" or strDefUserLevel is 2 or
            ' lower. A level-3 user without the flag sees it read-only.
            If strEnableMarkDate = "1" OrElse strDefUserLevel <= 2 Then
                objText.Enabled = True
            Else
                objText.Enabled = False

            End If

        End If

        '签字令号  
        TBAcmTopWordNum.Enabled = True
        '乐写部门    
        DDLWorkDep.Enabled = True
        '登记人    
        objText = CType(Me.FindControl("TBPayName"), TextBox)
        If Not objText Is Nothing Then objText.Enabled = True
        DDL = Me.FindControl("DDLSubCat")
        If Not DDL Is Nothing Then DDL.Enabled = True
        ' The grid's sort dropdowns are locked during entry, and so is TBSearchSql further down.
        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False
        '激活摘要
        objText = Me.FindControl("TBAcmMemo")
        If Not objText Is Nothing Then objText.Enabled = True

        Dim objBTN As HtmlInputButton = Me.FindControl("BtnPhrase")
        If Not objBTN Is Nothing Then objBTN.Disabled = False

        ' 激活小标题
        objText = Me.FindControl("TBAcmSubMemo")
        If Not objText Is Nothing Then objText.Enabled = True

        objBTN = Me.FindControl("BtnSubPhrase")
        If Not objBTN Is Nothing Then objBTN.Disabled = False

        objBTN = Me.FindControl("BtnTel")
        If Not objBTN Is Nothing Then objBTN.Disabled = False

        objText = Me.FindControl("TBEmpName")
        If Not objText Is Nothing Then
            ' This follows the same rule as the mark date, but is governed by
            ' strEnableWorkUserName.
            If strEnableWorkUserName = "1" OrElse strDefUserLevel <= 2 Then
                objText.Enabled = True
            Else
                objText.Enabled = False

            End If

        End If

        DDL = Me.FindControl("DDLStaffName")
        If Not DDL Is Nothing Then DDL.Enabled = True

        '查询sql  
        TBSearchSql.Enabled = False


        obj = Me.FindControl("CBEPayment")
        If Not obj Is Nothing Then obj.Enabled = True
        obj = Me.FindControl("CBAutoBid")
        If Not obj Is Nothing Then obj.Enabled = True
        obj = Me.FindControl("CBAutoTempPay")
        If Not obj Is Nothing Then obj.Enabled = True
        obj = Me.FindControl("CBSelfProdFlag")
        If Not obj Is Nothing Then obj.Enabled = True

        DDL = Me.FindControl("DDLAcmProdDepCode")
        If Not DDL Is Nothing Then DDL.Enabled = True

        DDL = Me.FindControl("DDLAcmVisaKind")
        If Not DDL Is Nothing Then DDL.Enabled = True

        DDL = Me.FindControl("DDLAcmProdMethod")
        If Not DDL Is Nothing Then DDL.Enabled = True

        objText = Me.FindControl("TBAcpPayHour")
        If Not objText Is Nothing Then objText.Enabled = True

        objText = Me.FindControl("TBAcpReturnDate")
        If Not objText Is Nothing Then objText.Enabled = True

        objText = Me.FindControl("TBAcpPrePayDate")
        If Not objText Is Nothing Then objText.Enabled = True

        DDL = Me.FindControl("DDLRequireDep")
        If Not DDL Is Nothing Then DDL.Enabled = True

        objText = Me.FindControl("TBRequireUserName")
        If Not objText Is Nothing Then objText.Enabled = True

        objText = Me.FindControl("TBAcmRequireDate")
        If Not objText Is Nothing Then objText.Enabled = True

        obj = Me.FindControl("CBAcmReserveFlag")
        If Not obj Is Nothing Then obj.Enabled = True

        objText = Me.FindControl("TBAcmReserveWordNum")
        If Not objText Is Nothing Then objText.Enabled = True


        ' These run last, after every control state above has been set.
        DisableGrid1Caption(False, 2)
        GetCurrentIndex()
    End Sub


End Class
