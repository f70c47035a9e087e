' Assembles an application form page out of user controls and a record grid, then keeps them in
' step through each request. At InitComplete it loads the product, visa, main-product, group-item,
' inform-department and pay group-item controls into their placeholders. It also wires the visa
' and main-product controls' events to page methods that answer from page text boxes. Page_Load
' copies session defaults into page fields, rejects callers without a valid MenuID, and parses the
' menu's mode string into flags that decide which parts show. On first load it also fills the
' department list, adds button scripts and binds the grid. PreRender reads
' ViewState("strWorkStatus") to rebind or reselect the grid row and load its record, then pushes
' state into the visa control. Because page fields do not survive between requests, Page_Load must
' refill them before PreRender reads them.
#Region " Imports "

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports UI.ActProdApply

Imports DB.LSBAct.DAT
Imports DB.LSBAct.DAT.DBBasicDataDT
Imports ToolsFun.WebMsgFun
Imports ToolsFun.StrFunc

Imports System.Math
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports DB.AttItems.DAT

Imports Sys.BusinessLayer.Info
Imports AppCtrls
Imports UI.ActGrpItemData.Web

Imports DB.LSBAct.DAT.DBActModiAcmApplyDT
Imports TM.Controller
Imports ToolsFun.WebGridFun

#End Region

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page


#Region " Variable "



#End Region

#Region "InitComplete Region"
    ''' <summary>
    ''' Runs before view state is loaded, so controls added here are rebuilt on every request in
    ''' time to get back their posted values and events. Each load sits in its own Try: on failure
    ''' both references for that control become Nothing, and later Is Nothing checks skip it. A
    ''' missing placeholder leaves that control's fields untouched.
    ''' </summary>
    Private Sub FrmTravelApply_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        Dim objPlaceHolder As PlaceHolder
        objPlaceHolder = FindControl("PlaceHolder1")

        If Not objPlaceHolder Is Nothing Then

            Try
                objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                objCtrl1 = objTmpCtrl1
                If Not objCtrl1 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl1)
            Catch ex As Exception
                objTmpCtrl1 = Nothing
                objCtrl1 = Nothing
            End Try
        End If

        objPlaceHolder = FindControl("PlaceHolder2")
        If Not objPlaceHolder Is Nothing Then
            Try
                objTmpCtrl2 = LoadControl("AppCtrls\CtrlsAct\UCActVisa.ascx")
                objCtrl2 = objTmpCtrl2


                If Not objCtrl2 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl2)

                ' 記得，要設定事件
                If Not objCtrl2 Is Nothing Then AddHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
                ' GetSuppliemtAcmNo and GetTopWordNum take ByRef parameters, so the visa control
                ' reads whatever value the page writes into them when it raises the event.
                If Not objCtrl2 Is Nothing Then AddHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
                If Not objCtrl2 Is Nothing Then AddHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum

                ' When the visa control raises GetAcmWordNum, the page pushes TBAcmWordNum's
                ' current text into the control rather than handing back a value.
                If Not objCtrl2 Is Nothing Then AddHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
            Catch ex As Exception
                objTmpCtrl2 = Nothing
                objCtrl2 = Nothing
            End Try
        End If

        objPlaceHolder = FindControl("PlaceHolder3")
        If Not objPlaceHolder Is Nothing Then
            Try
                ' Besides being placed on the page, the main-product control routes its three
                ' events (GetAcmProdFac, GetCBStatus, SetQuotFlag) to page handlers.
                objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                objCtrl3 = objTmpCtrl3
                If Not objCtrl3 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl3)
                ' 記得，要設定事件
                If Not objCtrl3 Is Nothing Then AddHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
                If Not objCtrl3 Is Nothing Then AddHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus

                If Not objCtrl3 Is Nothing Then AddHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
            Catch ex As Exception

                objTmpCtrl3 = Nothing
                objCtrl3 = Nothing
            End Try

        End If

        objPlaceHolder = FindControl("PlaceHolder4")
        If Not objPlaceHolder Is Nothing Then
            Try

                ' Page_Load may drop the page's references to this control when no attribute code
                ' is found for the menu, but the control itself stays in PlaceHolder4.
                objTmpCtrl4 = LoadControl("..\AppCtrlGrpItem\CtrlGrpItemData.ascx")
                objCtrl4 = objTmpCtrl4
                If Not objCtrl4 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl4)
            Catch ex As Exception
                objTmpCtrl4 = Nothing
                objCtrl4 = Nothing
            End Try

        End If
        objPlaceHolder = FindControl("PlaceHolder5")
        If Not objPlaceHolder Is Nothing Then
            Try

                objTmpCtrl5 = LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                objCtrl5 = objTmpCtrl5
                If Not objCtrl5 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl5)
            Catch ex As Exception

                objTmpCtrl5 = Nothing
                objCtrl5 = Nothing
            End Try

        End If

        objPlaceHolder = FindControl("PlaceHolder7")
        If Not objPlaceHolder Is Nothing Then
            Try

                ' Treated like the PlaceHolder4 control: Page_Load clears these references when
                ' strAtkCodeForTmpPay stays empty.
                objTmpCtrl7 = LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If Not objCtrl7 Is Nothing Then objPlaceHolder.Controls.Add(objCtrl7)
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Only attached as a handler when objCtrl2 was loaded, so objCtrl2 is not Nothing whenever
    ''' this runs.
    ''' </summary>
    Private Sub SetCtrlAcmWordNum()
        objCtrl2.intCtrlAcmWordNum = TBAcmWordNum.Text
    End Sub

#End Region

#Region " Normal Work Function "


    ''' <summary>
    ''' The result comes from the TBAcmNoPrv box found by FindControl. If the box is missing or
    ''' empty, intDefAcmNoPrv is returned. Otherwise Val reads the leading number and the result is
    ''' converted to Integer, so "12ab" gives 12, "abc" gives 0 and "12.6" gives 13.
    ''' </summary>
    Private Sub GetSuppliemtAcmNo(ByRef parAcmNo As Integer)

        parAcmNo = Val(TBAcmNoPrv.Text)

        Dim obj As TextBox
        obj = FindControl("TBAcmNoPrv")
        If Not obj Is Nothing Then
            If obj.Text = "" Then
                parAcmNo = intDefAcmNoPrv
            Else
                parAcmNo = Val(obj.Text)
            End If

        Else
            parAcmNo = intDefAcmNoPrv

        End If

    End Sub

    ''' <summary>
    ''' Hands back the box's raw text with no trimming or number check.
    ''' </summary>
    Private Sub GetTopWordNum(ByRef parTopWordNum As String)
        parTopWordNum = TBAcmTopWordNum.Text

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objMenuList As SortedList
        ' The list's order is the one DataGrid1_SortCommand kept, not what the hidden field posts back.
        If IsPostBack Then TBOrderTxt.Value = Me.ViewState("TBOrderTxt") & ""

        ' Checked before any session value is read into fields.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' Session values are copied on every request because page fields start empty on each one.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        strDefUserLevel = Session("default_Level")
        ' A missing session level compares equal to "" in VB, so the level falls back to "9".
        If strDefUserLevel = "" Then strDefUserLevel = "9"

        strLockDate = Session("LockDate") & ""
        ' With no LockDate in session, "1911/01/01" is used as the lock date.
        If strLockDate = "" Then strLockDate = "1911/01/01"

        strMenuID = Request.QueryString("MenuID")
        ' Comparing with Nothing in VB treats it as "", so both a missing and an empty MenuID go
        ' to the rejection branch. Response.End there stops the request, which is why objMenuList
        ' is always set in the code below.
        If strMenuID <> Nothing Then
            objMenuList = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            ' An empty PK_MnuNo means the menu lookup found no entry the user may open.
            If objMenuList("PK_MnuNo") & "" = "" Then
                Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is a list of key=value pairs joined by "&", and keys are matched
                ' case-insensitively. For example, "mod=2&AcmKidNum=Prod1" sets strModFlag to "2"
                ' and strDefKidNum to "Prod1". Unknown keys are ignored, and a repeated key keeps
                ' its last value.
                Dim arrMode() As String = Split(objMenuList("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(arrMode)
                    If LCase(Split(arrMode(i), "=")(0)) = "mod" Then
                        strModFlag = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AllowAdd") Then
                        bolAllowAdd = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("ShowDDLOulYear") Then
                        strShowDDLOulYear = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("DefBgtKind") Then
                        strDefBgtKind = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AtkCode") Then
                        strAtkCode = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AtkCodeForTmpPay") Then
                        strAtkCodeForTmpPay = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("LoadWorkDepflag") Then
                        ' LoadWorkDepflag, EnableWorkUserName, EnableMarkDate and AutoPassByModify
                        ' fall back to "0" when given an empty value; the other keys keep whatever
                        ' follows the "=".
                        strLoadWorkDepFlag = IIf(Split(arrMode(i), "=")(1) & "" = "", "0", Split(arrMode(i), "=")(1))
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("CateGrpFlag") Then
                        strCateGrpFlag = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("EnableWorkUserName") Then
                        strEnableWorkUserName = IIf(Split(arrMode(i), "=")(1) & "" = "", "0", Split(arrMode(i), "=")(1))
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(arrMode(i), "=")(1) & "" = "", "0", Split(arrMode(i), "=")(1))
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AutoPassByModify") Then
                        strAutoPassByModify = IIf(Split(arrMode(i), "=")(1) & "" = "", "0", Split(arrMode(i), "=")(1))
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("SortPassStage") Then
                        strSortPassStage = Split(arrMode(i), "=")(1)
                    ElseIf LCase(Split(arrMode(i), "=")(0)) = LCase("AcmReserveFlag") Then
                        strDefAcmReserveFlag = Split(arrMode(i), "=")(1)
                    End If
                Next
            End If
        Else
            Show("您沒有權限進入此單元。")
            Response.End()
        End If

        strAcmWordNum = Request.QueryString("acmwordnum") & ""

        ' Done only on the first request, since the dropdowns and grid keep their state across
        ' postbacks.
        If Not IsPostBack Then
            ' The month number is used directly as the item index, so month 3 selects the fourth
            ' item.
            DDLSortMonth.SelectedIndex = intDefMonth

            ' Deleting needs two confirmations; cancelling either one returns false and stops the
            ' postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The click script runs DisableAfterSubmit and then posts back through the reference
            ' built for BtnSave, so the server still receives the BtnSave click.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")

            ' Modes "2" and "3" list departments with a "......" first item and preselect the
            ' default department. Other modes call GetDepDT with strDefDepNo as its second
            ' argument and add no first item.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                If strModFlag = "2" Then strShowFlag = "display:block"
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth), 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo, False)
            Else
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, BaseFun.GetBasicDataStopDate(intDefYear, intDefMonth), 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If

            Call BtnSaveStatus()
            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        ' When the mode string gives no AtkCode, the menu alias is looked up, falling back to the
        ' menu name when the alias is empty. If that still yields nothing, only the page's
        ' references to the PlaceHolder4 control are cleared.
        If strAtkCode & "" = "" Then
            Dim strMenuName As String = ""
            strMenuName = objMenuList("mnuAlias") & ""
            If strMenuName = "" Then strMenuName = objMenuList("mnuName") & ""
            strAtkCode = attGroupItem.GetAttItemForMenuVal(strMenuName & "")
            If strAtkCode & "" = "" Then
                objCtrl4 = Nothing
                objTmpCtrl4 = Nothing
            End If
        End If

        ' Same lookup as above, for the pay group-item control in PlaceHolder7.
        If strAtkCodeForTmpPay & "" = "" Then
            Dim strPayMenuName As String = ""
            strPayMenuName = objMenuList("mnuAlias") & ""
            If strPayMenuName = "" Then strPayMenuName = objMenuList("mnuName") & ""
            strAtkCodeForTmpPay = attGroupItem.GetAttItemForMenuVal(strPayMenuName & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If
        End If

        ' Only mode "2" shows the pass table and its label; other modes hide them.
        If strModFlag = "2" Then
            TablePass.Visible = True
            ltCateGrpText.Visible = True
            CBCateGrpFlag.Visible = True
            Label2.Visible = True
        Else
            TablePass.Visible = False
            Label2.Visible = False
        End If

        ' The document control can only be added after the mode string has been parsed, so it is
        ' loaded here and only when AcmKidNum is "Prod1", in any letter case.
        If LCase(strDefKidNum) = LCase("Prod1") Then
            Dim objDocPlaceHolder As PlaceHolder
            objDocPlaceHolder = FindControl("PlaceHolder6")
            If Not objDocPlaceHolder Is Nothing Then
                Try
                    objTmpCtrl6 = LoadControl("..\AppCtrlOfficial\UCActMainDoc.ascx")
                    objCtrl6 = objTmpCtrl6
                    If Not objCtrl6 Is Nothing Then objDocPlaceHolder.Controls.Add(objCtrl6)
                Catch ex As Exception
                    objTmpCtrl6 = Nothing
                    objCtrl6 = Nothing
                End Try
            End If
        End If

        ' Called again at the end of PreRender, after the grid has been bound and the current
        ' record loaded.
        Call SetAllCtrlVariable() '設定所有控制項

        ' This final assignment decides strShowFlag for the rendered page, whatever was set on the
        ' first load.
        If strModFlag = "2" Then
            strShowFlag = "display:block"
        Else
            strShowFlag = "display:none"
        End If

        ' Carries the mode flag into the rendered page.
        TBModFlag.Value = strModFlag
    End Sub

    ''' <summary>
    ''' Picks the grid row and record to show according to ViewState("strWorkStatus"). After
    ''' "search" the grid is rebound and the status cleared. With any other status except "add" or
    ''' "edit", the selected row, or the newly added record, is loaded and the status cleared.
    ''' During "add" or "edit" only the row marker is set.
    ''' </summary>
    Private Sub FrmProdApply_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' ===========================================
        ' 設定控制項內容
        ' ===========================================
        If BindFlag Then
            ' The grid is bound once here, and the flag is reset so it does not carry on to the
            ' next binding.
            DataGrid1.DataBind()
            BindFlag = False
        End If

        If Me.ViewState("strWorkStatus") = "search" Then
            Call BindGrid1Data(-1, Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.ViewState("strWorkStatus") = ""

            DataGrid1.DataBind()

            ' CheckGrid1IndexValide must run before Items(SelectedIndex) is read, because an
            ' out-of-range index would throw. The selected row's cell 0 then gets the "V" marker.
            If DataGrid1.Items.Count > 0 Then
                ' ===========================================
                ' 檢查資料指標的有效性
                ' ===========================================
                Call CheckGrid1IndexValide()

                ' ===========================================
                ' 重新設定被選擇的列視覺效果
                ' ===========================================
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                ' The text of cells 2 and 14 of the selected row identifies the record that
                ' GetCurrentData loads.
                Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
            Else
                ' ===========================================
                ' 清空文字方塊
                ' ===========================================
                Call TxtClear(False)
            End If

        Else
            ' A missing status counts as neither "add" nor "edit", so a plain postback takes this
            ' branch.
            If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
                If DataGrid1.Items.Count > 0 Then
                    ' ===========================================
                    ' 檢查資料指標的有效性
                    ' ===========================================
                    Call CheckGrid1IndexValide()

                    ' 2007/11/12抓前瞻所加入項目
                    If strAddAcmNo <> 0 Then
                        ' 2008/01/04 以此段取代下段GetCurrentData之工作
                        Call MoveToCurrentData(strAddAcmNo, Nothing, Nothing, Nothing, 0, 0)
                        ' Reset after MoveToCurrentData so later passes go back to loading the
                        ' selected row.
                        strAddAcmNo = 0
                    Else
                        ' 透過索引該表單的OID
                        Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(14).Text, Nothing, Nothing)
                    End If
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                    Call ShowProdNum()
                Else
                    ' ===========================================
                    ' 清空文字方塊
                    ' ===========================================
                    Call TxtClear(False)
                End If

                ' Cleared so the next request starts with no pending status.
                Me.ViewState("strWorkStatus") = ""
            Else
                ' During "add" or "edit", GetCurrentData is not called, so fields being entered
                ' are left as they are; only the row marker is restored.
                If DataGrid1.Items.Count > 0 Then
                    ' ===========================================
                    ' 重新設定被選擇的列視覺效果
                    ' ===========================================
                    ' 檢查資料指標的有效性
                    ' ===========================================
                    Call CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                End If
            End If
        End If

        ' Sends the status, which may just have been cleared above, to the visa control. Val of
        ' the ToolTip becomes the default number, so "105" gives 105 and an empty ToolTip gives 0.
        If Not objCtrl2 Is Nothing Then
            objCtrl2.SetWorkStatus = Me.ViewState("strWorkStatus")
            objCtrl2.SetDefAcmNo = Val(TBAcmWordNum.ToolTip)
        End If

        ' 2008/9/12增加，有些是Binding完成之後，才要同時改變的
        Call SetAllCtrlVariable() '設定所有控制項
    End Sub


#End Region

End Class
