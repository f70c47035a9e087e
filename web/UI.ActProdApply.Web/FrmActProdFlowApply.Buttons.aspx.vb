' Drives the add, copy-add, edit, cancel, save and delete buttons of the application page, keeping
' one main record and up to seven child form controls in step. Each button sets
' ViewState("strWorkStatus"), and BtnSave_Click reads it on a later postback to choose
' UpdateEditData or UpdateAddData, so Add or Edit must come before Save. A new record's number
' comes from GetDbTableYearInc and is kept in TBAcmWordNum.ToolTip. Each child control that exists
' receives that number and is told to add, edit, cancel or return to input state. Edit and delete
' share a signing-flag check, a check against other budget units and an optional management-power
' check.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Math
Imports AppCtrls
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports BL.Act.Ws
Imports BL.ActFun.Biz
Imports DB.BaseSql.DAT
Imports DB.BaseSql.DAT.BaseAct
Imports DB.Base.Biz
Imports DB.Base.BIZ.BaseBiz
Imports BL.ActBudgetCheck.Biz.BudgetChecker
Imports BL.ActBudgetCheck.Biz


Imports DB.ActComFun.DAT.ActComFunTool

Imports DB.LSBAct.DAT

Imports sys.Businesslayer.Info

Imports DB.sysMenu.DAT.sysMenu
Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region "global const"

    ''' <summary>
    ''' Working year: used for the new number, the record queries, the signing-flag lookup and the
    ''' year of every child control.
    ''' </summary>
    Dim intDefYear As Integer

    ''' <summary>
    ''' Working month, passed with the working year to GetAccountDate when an added record is saved.
    ''' </summary>
    Dim intDefMonth As Integer

    '抓kidnum前五碼
    Public strDefKidNum As String

    '項目，計畫(1)，資訊(2)，電腦採購(3)，軟體授權、著作(4)，圖書採購(5)
    Public strModFlag As String

    '有此參數，每次新增後不會從資料庫找值，會就目前寫入的值加一。
    Dim strAddAcmNo As Integer

    '有此參數，每次新增後不會從資料庫找值，會就目前寫入的值加一。
    Dim strAddAcmYear As Integer

    ''' <summary>
    ''' Unit passed to CheckDepPassByOtherDep when deciding whether edit or delete is allowed.
    ''' </summary>
    Dim strDefDepNo As String      '系統登入者單位

    ''' <summary>
    ''' Compared with the record's mark date in BtnDelete_Click; the string must be convertible by
    ''' CDate or the comparison throws.
    ''' </summary>
    Dim strLockDate As String      '鎖帳日期

    '(1)零用金核發單
    Dim objCtrl1 As UCProdApply

    '(2)自行填寫單
    Dim objCtrl2 As UCActVisa

    '(3)主檔
    Dim objCtrl3 As UCActMainProd

    '(4)三聯式收銀機統一發票兌領清冊
    Dim objCtrl4 As Object

    '(5)購票證明單
    Dim objCtrl5 As Object

    '(6)代收款項申請單
    Dim objCtrl6 As Object

    '(7)暫付款項申請單
    Dim objCtrl7 As Object

    ''' <summary>
    ''' When "1", edit and delete first look up the record's BPMFlag and refuse when it is "1".
    ''' </summary>
    Dim strFlowModFlag As String

    ''' <summary>
    ''' When "1", edit and delete also call CheckActNotPowerCnt and refuse on any positive count.
    ''' </summary>
    Dim strchkPowerFlag As String

    ''' <summary>
    ''' After an added record is saved, its SelectedIndex is set to the month that GetAccountDate
    ''' yields for the mark date.
    ''' </summary>
    Protected WithEvents DDLSortMonth As DropDownList '月序
#End Region
    ''' <summary>
    ''' Adds a new record prefilled from the one named by the acmNo and acmTopWordNum query string
    ''' values. It follows the same steps as BtnAdd_Click, and also shows the source row in the form
    ''' and binds the self-filled form control to the source record's visa rows.
    ''' </summary>
    Private Sub CopyAdd()
        ' BtnSave_Click routes on this value, so it must be "add" before Save is pressed.
        ViewState("strWorkStatus") = "add"
        TxtClear(True)
        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()

        '-------------------新增時自動編號----------------
        Dim field As String = "actMain"  'NO', 'MAXNO'
        Dim tField As String = "acmYear"
        Dim itemNo As String = "acmNo"
        Dim iLen As Integer = 1
        Dim iNoT As Boolean = False
        ' The new acmNo for the working year is kept in the ToolTip, not the Text. It is later
        ' converted with CInt for the child controls and read back by BtnSave_Click, and those
        ' conversions throw if it is not numeric.
        TBAcmWordNum.ToolTip = GetDbTableYearInc(field, tField, intDefYear, itemNo, iLen, iNoT, Nothing, Nothing)
        '-------------------
        '清除check 欄位            
        CBAccPassFlag.ToolTip = ""
        CBAcmPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        '項目
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
            CBAcmPassFlag.Checked = True
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then '資訊
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.AutoPostBack = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = False
        End If

        '讀取新增前案件資料
        Dim tmpAcmNo As Integer = Val(Request.QueryString("acmNo") & "")
        Dim tmpAcmTopWordNum As String = Request.QueryString("acmTopWordNum")
        Dim drw As DataTable
        ' Looks up the source record by working year, kid number prefix, acmNo and top word
        ' number; when no row comes back, the copy step is skipped.
        drw = GetAllActMainDT(intDefYear, strDefKidNum, 0, tmpAcmNo, tmpAcmTopWordNum, "-1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0, -1, Nothing, Nothing, Nothing, "0", Nothing, Nothing, Nothing, "1")
        '狀態代入
        LoadDDLData()
        If drw.Rows.Count > 0 Then
            ' The copied row takes the new number, the caller's top word number and today's date,
            ' and its word number is emptied, so the form shows a new record rather than the
            ' source one.
            drw.Rows(0).Item("acmNo") = TBAcmWordNum.ToolTip
            drw.Rows(0).Item("acmWordNum") = ""
            drw.Rows(0).Item("acmTopWordNum") = tmpAcmTopWordNum
            drw.Rows(0).Item("acmMarkDate") = Now.Date
            ShowGridSelectData(drw.Rows(0))
        End If
        '----------傳電話欄backup ----------
        Dim tmpCtrl_TBTel As TextBox
        ' The phone is filled only when both TBTel and DDLStaffName are found on the page; the
        ' staff list is emptied before its selected value is read.
        tmpCtrl_TBTel = CType(Me.FindControl("TBTel"), TextBox)
        If tmpCtrl_TBTel IsNot Nothing Then
            Dim tmpCtrl_DDLStaffName As DropDownList
            tmpCtrl_DDLStaffName = CType(Me.FindControl("DDLStaffName"), DropDownList)
            If tmpCtrl_DDLStaffName IsNot Nothing Then
                tmpCtrl_DDLStaffName.Items.Clear()
                tmpCtrl_TBTel.Text = GetWorkUserTel(tmpCtrl_DDLStaffName.SelectedValue)
            End If
        End If
        '先產生相關資料欄位
        '(1)零用金核發單
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .SetDefPayYear = intDefYear    '年度
                .SetDefPayNo = "1"    '月份
                .AddData()
            End With
        End If

        '(2)自行填寫單
        drw = GetActVisaDT(intDefYear, tmpAcmNo, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, "0", Nothing, Nothing, Nothing, Nothing, Nothing)
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .AddData()
                .DataSource = drw
                .BindGridData()
            End With
        End If


        '(3)主檔
        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .AddData()
            End With
        End If

        '(4)三聯式收銀機統一發票兌領清冊
        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCode
                .AddData()
            End With
        End If
        '(5)購票證明單
        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        '(6)代收款項申請單
        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .intCtrlAcmYear = intDefYear

                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If

        '(7)暫付款項申請單
        If Not objCtrl7 Is Nothing Then
            ' The temporary-payment form uses its own code, strAtkCodeForTmpPay, with pay number 1
            ' and sub-number 0 in the working year.
            With objCtrl7
                .intCtrlAcmYear = intDefYear

                .intCtrlAcmNo = TBAcmWordNum.ToolTip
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
    ''' Starts a blank new record with the same numbering, approval presets, phone fill and child
    ''' AddData calls as CopyAdd, but nothing is copied from an existing record.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ViewState("strWorkStatus") = "add"
        TxtClear(True)
        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()

        '-------------------新增時自動編號----------------
        Dim field As String = "actMain"  'NO', 'MAXNO'
        Dim tField As String = "acmYear"
        Dim itemNo As String = "acmNo"
        Dim iLen As Integer = 1
        Dim iNoT As Boolean = False
        TBAcmWordNum.ToolTip = GetDbTableYearInc(field, tField, intDefYear, itemNo, iLen, iNoT, Nothing, Nothing)
        '-------------------
        '清除check 欄位            
        CBAccPassFlag.ToolTip = ""
        CBAcmPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcmUnitPassFlag.ToolTip = ""

        '項目
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
            CBAcmPassFlag.Checked = True
            CBSecrearyFlag.Checked = True
            CBAcmUnitPassFlag.Checked = True
            CBAccPassFlag.AutoPostBack = False
        ElseIf strModFlag = "3" Then '資訊
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.AutoPostBack = False
        ElseIf strModFlag = "5" Then
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
            CBAcmPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcmUnitPassFlag.Checked = False
        End If

        LoadDDLData()
        '----------傳電話欄backup ----------
        Dim tmpCtrl_TBTel As TextBox
        tmpCtrl_TBTel = CType(Me.FindControl("TBTel"), TextBox)
        If tmpCtrl_TBTel IsNot Nothing Then
            Dim tmpCtrl_DDLStaffName As DropDownList
            tmpCtrl_DDLStaffName = CType(Me.FindControl("DDLStaffName"), DropDownList)
            If tmpCtrl_DDLStaffName IsNot Nothing Then
                tmpCtrl_DDLStaffName.Items.Clear()
                tmpCtrl_TBTel.Text = GetWorkUserTel(tmpCtrl_DDLStaffName.SelectedValue)
            End If
        End If
        '先產生相關資料欄位
        '(1)零用金核發單
        If Not objCtrl1 Is Nothing Then
            With objCtrl1
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .SetDefPayYear = intDefYear    '年度
                .SetDefPayNo = "1"    '月份
                .AddData()
            End With
        End If
        '(2)自行填寫單
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .AddData()
            End With
        End If


        '(3)主檔
        If Not objCtrl3 Is Nothing Then
            With objCtrl3
                .SetDefAcmNo = CInt(TBAcmWordNum.ToolTip)
                .AddData()
            End With
        End If

        '(4)三聯式收銀機統一發票兌領清冊
        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .strCtrlAtkCode = strAtkCode
                .AddData()
            End With
        End If
        '(5)購票證明單
        If Not objCtrl5 Is Nothing Then
            With objCtrl5
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .intCtrlAcmNo2 = 0
                .AddData()
            End With
        End If

        '(6)代收款項申請單
        If Not objCtrl6 Is Nothing Then
            With objCtrl6
                .intCtrlAcmYear = intDefYear

                .intCtrlAcmNo = TBAcmWordNum.ToolTip
                .intCtrlAcmNo1 = 0
                .AddData()
            End With
        End If

        '(7)暫付款項申請單
        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .intCtrlAcmYear = intDefYear

                .intCtrlAcmNo = TBAcmWordNum.ToolTip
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
    ''' Switches the selected record to edit mode behind the same gates BtnDelete_Click uses, apart
    ''' from the lock-date check.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        '20170407增加判斷是否為UAT系統如果是以使用者帳號登入，禁止修改
        If strFlowModFlag = "1" Then
            Dim SQL As String
            SQL = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain where acmyear=" & intDefYear & " and acmwordnum='" & TBAcmWordNum.Text.Replace("'", "''") & "'"
            Dim BPMFlag As String = ToolsFun.MsDbFun.GetDbVal(SQL, Nothing, Nothing, Nothing, -1)
            If BPMFlag = "1" Then
                WebMsgFun.Show("此筆資料已寫入簽核系統,禁止修改。")
                Exit Sub
            Else
            End If
        End If
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            ' Needs a selected row on the current grid page; an index of -1 or one past the last
            ' item is refused.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            '判斷其他單位是否有被此主檔使用，有則此主檔無法異動(主檔內別的單位不能增減欄)
            Dim i_acmNo As Integer = DataGrid1.Items(DataGrid1.SelectedIndex).Cells.Item(2).Text
            Dim chkOtherCnt As Integer = DataChecker.CheckDepPassByOtherDep(intDefYear, i_acmNo, strDefDepNo, Nothing, Nothing)

            '檢查有管理權限的資料內涵
            'pmdiv = 0 單位不判斷，可看所有單位資料。pmdiv = 1 單位只看自己的。 pmdiv = 2 主管，自已單位和下層單位的
            If strchkPowerFlag = "1" Then
                ' A power number of 0 is passed as 1.
                Dim chkPowerCnt As Integer = DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If chkPowerCnt > 0 Then
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            ' AndAlso binds tighter than OrElse, so this reads (strModFlag is "2") OrElse
            ' chkOtherCnt <= 0. For example, type "1" with a count of 2 is refused, and type "2"
            ' with a count of 2 is allowed.
            If strModFlag IsNot Nothing AndAlso strModFlag = "2" OrElse chkOtherCnt <= 0 Then
                ' BtnSave_Click reads this status to take the UpdateEditData path.
                ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
                LoadDDLData()

                '先產生相關資料欄位
                '(1)
                If Not objCtrl1 Is Nothing Then
                    objCtrl1.EditData()
                End If

                '(2)自行填寫單
                If Not objCtrl2 Is Nothing Then
                    objCtrl2.EditData()
                End If

                '(3)主檔
                If Not objCtrl3 Is Nothing Then
                    objCtrl3.EditData()
                End If

                '(4)三聯式收銀機統一發票兌領清冊
                If Not objCtrl4 Is Nothing Then
                    objCtrl4.EditData()
                End If

                '(5)購票證明單
                If Not objCtrl5 Is Nothing Then
                    objCtrl5.EditData()
                End If

                '(6)代收款項申請單
                If Not objCtrl6 Is Nothing Then
                    objCtrl6.EditData()
                End If

                '(7)暫付款項申請單
                If Not objCtrl7 Is Nothing Then
                    objCtrl7.EditData()
                End If
            Else
                WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Abandons add or edit: the grid is queried again, the buttons return to saved state and
    ''' CancelData is called on each child control that exists.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ViewState("strWorkStatus") = "cancel"
        DisableGrid1LinkBtn()
        '重查DataGrid1 資料
        BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
        BtnSaveStatus()

        '先取消相關資料欄位
        '(1)零用金核發單
        If Not objCtrl1 Is Nothing Then
            objCtrl1.CancelData()
        End If

        '(2)自行填寫單
        If Not objCtrl2 Is Nothing Then
            objCtrl2.CancelData()
        End If

        '(3)主檔
        If Not objCtrl3 Is Nothing Then
            objCtrl3.CancelData()
        End If

        '(4)三聯式收銀機統一發票兌領清冊
        If Not objCtrl4 Is Nothing Then
            objCtrl4.CancelData()
        End If

        '(5)購票證明單
        If Not objCtrl5 Is Nothing Then
            objCtrl5.CancelData()
        End If

        '(6)代收款項申請單
        If Not objCtrl6 Is Nothing Then
            objCtrl6.CancelData()
        End If

        '(7)暫付款項申請單
        If Not objCtrl7 Is Nothing Then
            objCtrl7.CancelData()
        End If


        ' When the page was opened for a copy, the search box is reset to strDefAcmTopWordNum and
        ' its TextChanged handler is called directly, with Nothing as event arguments, to run that
        ' search again.
        If strCopyAdd = "1" Then
            TBSearchSql.Text = strDefAcmTopWordNum
            TBSearchSql_TextChanged(TBSearchSql, Nothing)
        End If
    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        DisableGrid1LinkBtn()
        ' CheckAllInputData must return exactly "OK"; any other string is shown as the message and
        ' nothing is written.
        Dim chk As String = CheckAllInputData()
        If chk = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                ' On "N", each child control gets BtnAddStatus and the method exits early. The
                ' status stays "edit", the grid is not rebound, and Save can be pressed again.
                If UpdateEditData() = "N" Then
                    '先送出相關資料欄位
                    '(1)零用金核發單
                    If Not objCtrl1 Is Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If

                    '(2)自行填寫單
                    If Not objCtrl2 Is Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If


                    '(3)主檔
                    If Not objCtrl3 Is Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If

                    '(4)三聯式收銀機統一發票兌領清冊
                    If Not objCtrl4 Is Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If

                    '(5)購票證明單
                    If Not objCtrl5 Is Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If


                    '(6)代收款項申請單
                    If Not objCtrl6 Is Nothing Then
                        objCtrl6.BtnAddStatus()
                    End If

                    '(7)暫付款項申請單
                    If Not objCtrl7 Is Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If
                    Exit Sub
                Else
                    ' strLoadAddMe gets the saved word number before the grid is rebound below.
                    strLoadAddMe = TBAcmWordNum.Text
                    '清除 自行填寫單 VSOutlayDT ViewState，確保編輯時不會再上次的data VSOutlayDT ViewState ，導致問題
                    If Not objCtrl2 Is Nothing Then objCtrl2.ClearVSOutlayDT(0)
                End If
            ElseIf ViewState("strWorkStatus") = "add" Then

                ' Same early exit on "N" as the edit branch, which leaves the status at "add".
                If UpdateAddData() = "N" Then
                    '先送出相關資料欄位
                    '(1)零用金核發單
                    If Not objCtrl1 Is Nothing Then
                        objCtrl1.BtnAddStatus()
                    End If

                    '(2)自行填寫單
                    If Not objCtrl2 Is Nothing Then
                        objCtrl2.BtnAddStatus()
                    End If


                    '(3)主檔
                    If Not objCtrl3 Is Nothing Then
                        objCtrl3.BtnAddStatus()
                    End If

                    '(4)三聯式收銀機統一發票兌領清冊
                    If Not objCtrl4 Is Nothing Then
                        objCtrl4.BtnAddStatus()
                    End If

                    '(5)購票證明單
                    If Not objCtrl5 Is Nothing Then
                        objCtrl5.BtnAddStatus()
                    End If


                    '(6)代收款項申請單
                    If Not objCtrl6 Is Nothing Then
                        objCtrl6.BtnAddStatus()
                    End If

                    '(7)暫付款項申請單
                    If Not objCtrl7 Is Nothing Then
                        objCtrl7.BtnAddStatus()
                    End If
                    Exit Sub
                Else

                    ' Keeps the year and number just written, converting the ToolTip to Integer,
                    ' and clears the grid selection.
                    strAddAcmYear = intDefYear
                    strAddAcmNo = TBAcmWordNum.ToolTip
                    ClearGrid1Index()
                    strLoadAddMe = TBAcmWordNum.Text

                    Dim iCurrentAcmYear As Integer
                    Dim iCurrentAcmMonth As Integer
                    Dim iCurrentAcmDay As Integer

                    ' Year, month and day come back through the last three arguments. The month is
                    ' used directly as the dropdown's SelectedIndex, so the dropdown's item order
                    ' is taken to match the month value.
                    Call GetAccountDate(TBAcmMarkDate.Text, intDefYear, intDefMonth,
                        iCurrentAcmMonth, iCurrentAcmDay, iCurrentAcmYear)

                    DDLSortMonth.SelectedIndex = iCurrentAcmMonth

                    '清除 自行填寫單 VSOutlayDT ViewState，確保報帳金額不是抓到上次的相關資料
                    If Not objCtrl2 Is Nothing Then objCtrl2.ClearVSOutlayDT(0)
                End If

            End If
            ' Reached after any successful save. It is also reached when the status is neither
            ' "edit" nor "add"; in that case nothing is written, but the grid is still rebound.
            ViewState("strWorkStatus") = "save"
            BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            BtnSaveStatus()
        Else
            WebMsgFun.Show(chk)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected record behind the same gates as BtnEdit_Click, plus a lock-date check.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        '20170410增加檢查帳號如果為UAT登入，禁止刪除
        If strFlowModFlag = "1" Then
            Dim SQL As String
            SQL = " select ISNULL(BPMFlag,'0') AS BPMFlag from actmain where acmyear=" & intDefYear & " and acmwordnum='" & TBAcmWordNum.Text.Replace("'", "''") & "'"
            Dim BPMFlag As String = ToolsFun.MsDbFun.GetDbVal(SQL, Nothing, Nothing, Nothing, -1)
            If BPMFlag = "1" Then
                WebMsgFun.Show("此筆資料已寫入簽核系統,禁止刪除。")
                Exit Sub
            Else
            End If
        End If
        If DataGrid1.Items.Count > 0 Then
            '核銷日期小於結帳日期時無法更新!
            Dim strCurrentDate As String = StrToDate(TBAcmMarkDate.Text, 0)
            If CDate(strCurrentDate) < CDate(strLockDate) Then
                WebMsgFun.Show("鎖帳日期為：" & strLockDate & "，本筆資料日期在鎖帳日期內，故無法刪除。")
                Exit Sub
            End If
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            '判斷其他單位是否有被此主檔使用，有則此主檔無法異動(主檔內別的單位不能增減欄)
            Dim i_acmNo As Integer = DataGrid1.Items(DataGrid1.SelectedIndex).Cells.Item(2).Text
            Dim chkOtherCnt As Integer = DataChecker.CheckDepPassByOtherDep(intDefYear, i_acmNo, strDefDepNo, Nothing, Nothing)

            '檢查有管理權限的資料內涵
            'pmdiv = 0 單位不判斷，可看所有單位資料。pmdiv = 1 單位只看自己的。 pmdiv = 2 主管，自已單位和下層單位的
            If strchkPowerFlag = "1" Then
                Dim chkPowerCnt As Integer = DataChecker.CheckActNotPowerCnt(intDefYear, TBAcmWordNum.Text.Trim, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If chkPowerCnt > 0 Then
                    WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            ' Same precedence as in BtnEdit_Click: type "2" is allowed even when other units use
            ' the record.
            If strModFlag IsNot Nothing AndAlso strModFlag = "2" OrElse chkOtherCnt <= 0 Then
                ViewState("strWorkStatus") = "Delete"
                UpdateDeleteData()

                '頁數大於1，但只有1筆 則頁數減1
                If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                    DataGrid1.CurrentPageIndex -= 1
                End If

                BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' The status is cleared after a delete, so a following Save neither edits nor
                ' adds.
                ViewState("strWorkStatus") = ""
            Else
                WebMsgFun.Show("本筆資料使用其他經費單位的預算而且以經被審核，故無法異動。")
            End If
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub


End Class
