Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports DB.Base.BIZ.BaseBiz
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.BasicData.DAT.codBaseItems
Imports DB.BasicData.DAT.codVisaKind
Imports DB.BasicData.DAT.codProdMethod
Imports DB.BasicData.DAT.BasicDataDT
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDDListFun
Imports DB.BaseSql.DAT.BaseAct
Imports DB.BaseSql.DAT.BaseActVal
Imports DB.BaseSql.DAT.BaseFun
Imports Sys.BusinessLayer
Imports Sys.BusinessLayer.Info
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Web.UI
Imports ComponentArt.Web.UI
Imports Sys.FileUploadManager
Imports Sys.FileUploadManager.ServerControl

Partial Class UCActMain1
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Year and parent record number; every query and write in this control is keyed on this pair
    ''' together with the selected DDLAcmNo1 value.
    ''' </summary>
    Public intCtrlDefYear As Integer
    Public intCtrlDefMonth As Integer
    Public strWorkStatus As String
    Public intCtrlAcmNoPrv As Integer
    Public intCtrlAcmNo1 As Integer 'target的acmNo1
    ''' <summary>
    ''' When True, LoadDDLAcmNo1Data keeps the items already in DDLAcmNo1 instead of reloading them
    ''' from the database.
    ''' </summary>
    Public bolDDLAcmNo1Flag As Boolean = False
    Public strSetAcmMemo As String
    Public strSetWorkUserNo As String
    Public strSetWorkUserName As String

    ''' <summary>
    ''' The values "2" and "3" load the work-department list from GetM1AssDepDT and skip the
    ''' department filters in GetExitAcmNo1DT; the value "2" also switches strShowFlag to a visible
    ''' style.
    ''' </summary>
    Public strCtrlModFlag As String
    ''' <summary>
    ''' Compared case-insensitively with "Prod": it shows the require-date area, chooses the
    ''' visa-kind list, and filters the follow-up number query.
    ''' </summary>
    Public strCtrlAcmKidNum As String
    Public strCtrlBaseAcmKidNum As String
    Public strCtrlStageFlag As String
    Public strCtrlDefWorkDepNo As String
    Public strCtrlBgtDepNo As String
    Public strCtrlDefUserNo As String
    Public strCtrlDefUserName As String
    Public strCtrlDefRankNo As String
    Public strCtrlTeamNo As String
    Public strCtrlLoginDepNo As String
    Public strCtrlLoginUserName As String
    Public strCtrlLoginUserNo As String

    ''' <summary>
    ''' These flags are "0"/"1" strings that are passed unchanged into InsertActMain1Data and
    ''' EditActMain1Data; in edit, strAccPassFlag "1" also makes a pass date required, defaulting to
    ''' today.
    ''' </summary>
    Public strAccPassFlag As String = "0"
    Public strDocFlag As String = "0"
    Public strAllowanceFlag As String = "0"
    Public strSeparateFlag As String = "0"
    ''' <summary>
    ''' Inline CSS style strings, presumably read by the markup; Page_Load and PreRender reset them
    ''' on every request.
    ''' </summary>
    Public strShowFlag As String = "display:none"
    Public strAutoBidFlag As String = "0"
    Public strAutoPrePayFlag As String = "0"
    Public strCtrlAcmEtcPayment As String = "0"
    Public strCtrlEnableWorkUserName As String
    Public strCtrlEnableMarkDate As String
    Public strLockDate As String
    ''' <summary>
    ''' Numeric user level kept as text; a value of 2 or lower unlocks the mark date and employee
    ''' name and changes the button flags. CDbl and Val are applied to it, so it must hold a number.
    ''' </summary>
    Public strDefUserLevel As String = "99"
    Public strCtrlCateGrpFlag As String = ""
    Public strShowRequreDateFlag As String = "display:none"

    ''' <summary>
    ''' Empty means no filter; when set, GetExitAcmNo1DT restricts results by work unit and by
    ''' budget department.
    ''' </summary>
    Public strCtrlDefSortWorkDepCode As String = ""
    Public strCtrlDefSortBgtDepCode As String = ""
    ''' <summary>
    ''' Form name set through SetFormName and written with every insert and edit.
    ''' </summary>
    Dim strFormName As String
    ''' <summary>
    ''' When this is "9", saves take the amount from TBAcmMoney2 instead of TBAcmMoney1.
    ''' </summary>
    Public strCtrlCheckModFlag As String
    ''' <summary>
    ''' "0" lists only follow-ups without a form name; any other value, including Nothing, lists
    ''' only those that have one.
    ''' </summary>
    Public strCtrlFilterFormNameMod As String

#Region "Event Set All UC Propertiy "

    ''' <summary>
    ''' Read and written by the host; SaveData, CancelData and DeleteData also change it, which
    ''' moves PreRender between the view path and the edit path.
    ''' </summary>
    Public Property SetWorkStatus() As String
        Get
            Return strWorkStatus
        End Get
        Set(ByVal value As String)
            strWorkStatus = value
        End Set
    End Property

    Public WriteOnly Property SetDefYear() As Integer
        Set(ByVal value As Integer)
            intCtrlDefYear = value
        End Set
    End Property

    Public WriteOnly Property SetDefMonth() As Integer
        Set(ByVal value As Integer)
            intCtrlDefMonth = value
        End Set
    End Property

    Public WriteOnly Property SetDefAcmNoPrv() As Integer
        Set(ByVal value As Integer)
            intCtrlAcmNoPrv = value
        End Set
    End Property

    Private ReadOnly Property GetWorkDepNo() As String
        Get
            Return DDLWorkDep.SelectedValue
        End Get
    End Property

    ''' <summary>
    ''' Val turns the empty placeholder value into 0, so 0 means no follow-up is selected.
    ''' </summary>
    Public ReadOnly Property GetAcmNo1Val() As Integer
        Get
            Return Val(DDLAcmNo1.SelectedValue)
        End Get
    End Property

    ''' <summary>
    ''' Thousands separators are removed before Val, so "1,234" gives 1234; Val stops at the first
    ''' non-numeric character, so "12a" gives 12 and text that does not start with a number gives 0.
    ''' </summary>
    Public ReadOnly Property GetAcmMoney() As Double
        Get
            Return Val(Replace(TBAcmMoney1.Text, ",", ""))
        End Get
    End Property

    Public ReadOnly Property GetAcmMoney2() As Double
        Get
            Return Val(Replace(TBAcmMoney2.Text, ",", ""))
        End Get
    End Property

    ''' <summary>
    ''' Shows the amount rounded and grouped, for example 1234.6 becomes "1,235"; a non-numeric
    ''' value is shown as "0".
    ''' </summary>
    Public WriteOnly Property setAcmMoney() As Object
        Set(ByVal Value As Object)
            TBAcmMoney1.Text = Format(Val(Value), "#,0")
        End Set
    End Property

    Public WriteOnly Property setAcmMoney2() As Object
        Set(ByVal Value As Object)
            TBAcmMoney2.Text = Format(Val(Value), "#,0")
        End Set
    End Property

    Public ReadOnly Property GetAcmMarkDate() As String
        Get
            Return TBAcmMarkDate1.Text
        End Get
    End Property

    ''' <summary>
    ''' CType to Integer needs numeric text; an empty or date-formatted box makes this getter throw.
    ''' </summary>
    Public ReadOnly Property GetAcmPassDate() As Integer
        Get
            Return CType(Trim(TBAcmPassDate.Text), Integer)
        End Get
    End Property

    Public ReadOnly Property GetAcmWorkUnitNo() As String
        Get
            Return DDLWorkDep.SelectedValue
        End Get
    End Property

    ''' <summary>
    ''' The setter maps "1" to index 1 and anything else to index 0, so the list must hold at least
    ''' two items in that order.
    ''' </summary>
    Public Property acmCateGrpFlag() As String
        Get
            Return DDLAcmCateGrpFlag.SelectedValue
        End Get
        Set(ByVal Value As String)
            If Value = "1" Then
                DDLAcmCateGrpFlag.SelectedIndex = 1
            Else
                DDLAcmCateGrpFlag.SelectedIndex = 0
            End If
        End Set
    End Property
    Public Property SetFormName() As String
        Get
            Return strFormName
        End Get
        Set(ByVal value As String)
            strFormName = value
        End Set
    End Property
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If strWorkStatus = "add" Or strWorkStatus = "edit" Then
        End If

        ' The client-side phrase dialog handlers are attached only on the first request, each
        ' bound to the ClientID of the box it fills.
        If IsPostBack <> True Then
            BtnPhrase.Attributes.Add("onclick", "fnCallPhraseDialog('" & TBAcmMemo.ClientID & "');")
            BtnSubPhrase.Attributes.Add("onclick", "fnCallPhraseDialog('" & TBAcmSubMemo.ClientID & "');")
            TBPayName.Attributes.Add("ondblclick", "fnCallPhraseDialog('" & TBPayName.ClientID & "');")
        End If


        ' Builds the calendar popup's target by replacing the "_ID" suffix of the ClientID with
        ' "$ID", for example "ctl00_UC_TBAcmMarkDate1" becomes "ctl00_UC$TBAcmMarkDate1"; this
        ' runs on every request.
        UCM1Date.PopUpExpandControlId = Replace(TBAcmMarkDate1.ClientID, "_" & TBAcmMarkDate1.ID, "$" & TBAcmMarkDate1.ID)
        UCRequireDate.PopUpExpandControlId = Replace(TBAcmRequireDate.ClientID, "_" & TBAcmRequireDate.ID, "$" & TBAcmRequireDate.ID)
        UCReturnDate.PopUpExpandControlId = Replace(TBAcpReturnDate.ClientID, "_" & TBAcpReturnDate.ID, "$" & TBAcpReturnDate.ID)
        ' Only mode "2" switches the style string away from hidden.
        If strCtrlModFlag = "2" Then
            strShowFlag = "display:black"
        Else
            strShowFlag = "display:none"
        End If

    End Sub


    ''' <summary>
    ''' Shared events fire to every subscribed handler no matter which control instance raises them.
    ''' The three flags are passed in add, edit, delete order.
    ''' </summary>
    Public Shared Event SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean)

    ''' <summary>
    ''' The six flags follow the parameter order; ShowGridSelectData derives each one from a nonzero
    ''' record column, and the no-record path sends all False.
    ''' </summary>
    Public Shared Event SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean, ByVal parEtcPayment As Boolean, ByVal parAutoBidFlag As Boolean, ByVal parAutoTmpPay As Boolean)

    ''' <summary>
    ''' Instance-level events that carry approval status, user, date, memo and amount for the
    ''' current record to the host.
    ''' </summary>
    Public Event SetAccPassVal(ByVal parAccPassFlag As String, ByVal parPassUserName As String, ByVal parPassDate As String, ByVal parPassMemo As String, ByVal parPassMoney As Double)

    Public Event SetAcmUnitPassVal(ByVal parAcmUnitPassFlag As String, ByVal parAcmUnitPassName As String, ByVal parAcmUnitPassDate As String, ByVal parAcmUnitPassMemo As String, ByVal parAcmUnitPassMoney As Double)

    Public Event SetSecPassVal(ByVal parAcmSecPassFlag As String, ByVal parAcmSecPassName As String, ByVal parAcmSecPassDate As String, ByVal parAcmSecPassMemo As String, ByVal parAcmSecPassMoney As Double)

    ''' <summary>
    ''' Runs after postback event handlers, so the status and selection the host set during this
    ''' request decide what is shown.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If LCase(strCtrlAcmKidNum) = LCase("Prod") Then
            strShowRequreDateFlag = "display:block"
        Else
            strShowRequreDateFlag = "display:none"
        End If

        ' View mode only; the add and edit paths fill the controls through AddData and EditData
        ' instead.
        If strWorkStatus <> "add" And strWorkStatus <> "edit" Then
            ' The list has to be reloaded first, because GetThisAcmNo1Data reads
            ' DDLAcmNo1.SelectedValue.
            LoadDDLAcmNo1Data()
            Dim dt As DataTable = GetThisAcmNo1Data()
            ' Only the first returned row is displayed.
            If dt.Rows.Count > 0 Then
                ShowGridSelectData(dt.Rows(0))
            Else
                ' With no matching record, the inputs are cleared and the host receives add=False,
                ' edit=True, delete=True along with all-False visa flags.
                TxtClear()
                RaiseEvent SetBtnStatusByVisaMoneyLeft(False, True, True)
                RaiseEvent SetVisaTypeVal(False, False, False, False, False, False)
            End If

            ' FindControl on the page looks only in its top naming container, so the sub-apply box
            ' is found only when it sits at that level.
            Dim currentPage As Page = Me.Parent.Page
            Dim txtFormNameForSubApply As TextBox = DirectCast(currentPage.FindControl("txtFormNameForSubApply"), TextBox)
            If txtFormNameForSubApply IsNot Nothing Then
                If UCLBNowFormName IsNot Nothing Then
                    ' 主表有Name時填入子表
                    txtFormNameForSubApply.Text = UCLBNowFormName.Text
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Copies one record into the controls. Each dropdown gets a single item holding the saved
    ''' value, so the stored choice shows without loading lookup lists; LoadDDLData replaces these
    ''' items when editing begins.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' Appending "" turns DBNull into an empty string, so Val yields 0 instead of failing;
        ' every column read in this method uses the same pattern.
        TBAcmMoney1.Text = Format(Val(parRow("acmMoney") & ""), "#,0")

        TBAcmMarkDate1.Text = WDateToCDate(parRow("acmMarkDate") & "")

        Dim dpListItem As New System.Web.UI.WebControls.ListItem
        dpListItem.Text = parRow("DepName") & ""
        dpListItem.Value = parRow("acmWorkUnitNo") & ""
        DDLWorkDep.Items.Clear()
        DDLWorkDep.Items.Add(dpListItem)
        ' The work unit number is kept in CssClass so that LoadDDLData can reselect it after
        ' refilling the list in modes 2 and 3.
        DDLWorkDep.CssClass = parRow("acmWorkUnitNo") & ""

        ' FindControl returns Nothing when a control is absent from the markup, so each optional
        ' control is guarded and skipped rather than failing.
        Dim dpl = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dpl IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            ' The visible text shows acmWorkUserNo while the value carries acmEmpNo; the save
            ' methods read the text as the work user name and the value as the employee number.
            dpListItem.Text = parRow("acmWorkUserNo") & ""
            dpListItem.Value = parRow("acmEmpNo") & ""
            dpl.Items.Clear()
            dpl.Items.Add(dpListItem)
            dpl.CssClass = parRow("acmEmpNo") & ""
        End If

        Dim tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmWorkUserNo") & ""
        End If

        tb = DirectCast(Me.FindControl("TBPayName"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmPayName") & ""
        End If

        tb = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmMemo") & ""
        End If

        tb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmSubMemo") & ""
        End If

        tb = DirectCast(Me.FindControl("TBAcmCateGrpFlag"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmCateGrpFlag") & ""
        End If


        ' Each flag is True when its column is nonzero, for example "0" or DBNull gives False and
        ' "2" gives True.
        RaiseEvent SetVisaTypeVal( _
                            IIf(Val(parRow("acmProdLevelKind") & "") = 0, _
                                False, _
                                True), _
                            IIf(Val(parRow("acmProdKind") & "") = 0, _
                                False, _
                                True), _
                            IIf(Val(parRow("acmProdVisaKind") & "") = 0, _
                                False, _
                                True), _
                                IIf(Val(parRow("acmEtcPayment") & "") = 0, _
                                False, _
                                True), _
                            IIf(Val(parRow("acmAutoBidFlag") & "") = 0, _
                                False, _
                                True), _
                            IIf(Val(parRow("acmAutoPrePayFlag") & "") = 0, _
                                False, _
                                True) _
                            )

        RaiseEvent SetAcmUnitPassVal(parRow("acmUnitPassFlag") & "", parRow("acmUnitPassUser") & "", parRow("acmUnitPassDate") & "", parRow("acmUnitPassMemo") & "", Val(parRow("acmUnitPassMoney") & ""))
        RaiseEvent SetAccPassVal(parRow("acmPassFlag") & "", parRow("acmPassUser") & "", parRow("acmPassDate") & "", parRow("acmPassMemo") & "", Val(parRow("acmPassMoney") & ""))
        ' The secretary stage has no memo or amount columns here, so an empty memo and 0 are sent.
        RaiseEvent SetSecPassVal(parRow("acmSecrearyFlag") & "", parRow("acmSecrearyUser") & "", parRow("acmSecrearyDate") & "", "", 0)

        TBAcmPassDate.Text = WDateToCDate(parRow("acmPassDate") & "")
        ' "#,#" formats zero as empty text, whereas the other amounts use "#,0" and show "0".
        TBAcmPassMoney.Text = Format(Val(parRow("acmPassMoney") & ""), "#,#")
        TBAcmPassMemo.Text = parRow("acmPassMemo") & ""

        dpl = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
        If dpl IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            dpListItem.Text = parRow("baiName") & ""
            ' The value combines kind code and department code as "kind:dept"; the save methods
            ' split it on the colon again.
            dpListItem.Value = parRow("acmBaseItemsKindCode") & ":" & parRow("acmProdDepCode") & ""
            dpl.Items.Clear()
            dpl.Items.Add(dpListItem)
            dpl.ToolTip = parRow("acmProdDepCode") & ""
        End If

        dpl = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
        If dpl IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            dpListItem.Text = parRow("vskName") & ""
            dpListItem.Value = parRow("acmVisaKindCode") & ""
            dpl.Items.Clear()
            dpl.Items.Add(dpListItem)
            dpl.ToolTip = parRow("acmVisaKindCode") & ""
        End If

        dpl = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If dpl IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            dpListItem.Text = parRow("pcmName") & ""
            dpListItem.Value = parRow("acmProdMethodCode") & ""
            dpl.Items.Clear()
            dpl.Items.Add(dpListItem)
            dpl.ToolTip = parRow("acmProdMethodCode") & ""
        End If

        dpl = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
        If dpl IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            dpListItem.Text = parRow("acmRequireDepName") & ""
            dpListItem.Value = parRow("acmRequireDepCode") & ""
            dpl.Items.Clear()
            dpl.Items.Add(dpListItem)
        End If

        tb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmRequireUserName") & ""
        End If

        tb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = WDateToCDate(parRow("acmRequireDate") & "")
        End If

        ' If the row has no such column or conversion fails, the box is blanked instead of the
        ' whole display aborting.
        tb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
        If tb IsNot Nothing Then
            Try
                tb.Text = parRow("acpPayHour") & ""
            Catch ex As Exception
                tb.Text = ""
            End Try
        End If

        tb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
        If tb IsNot Nothing Then
            Try
                tb.Text = WDateToCDate(parRow("acpReturnDate") & "")
            Catch ex As Exception
                tb.Text = ""
            End Try
        End If

        tb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
        If tb IsNot Nothing Then
            Try
                tb.Text = WDateToCDate(parRow("acpPrePayDate") & "")
            Catch ex As Exception
                tb.Text = ""
            End Try
        End If
        tb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = parRow("acmExt") & ""
        End If

        ' An empty attachment key starts a new upload set; otherwise the existing set is loaded by
        ' its key.
        Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If fum IsNot Nothing Then
            If (parRow("acmFimPK") & "") = "" Then
                fum.Start()
            Else
                fum.LoadKey(parRow("acmFimPK") & "")
            End If
        End If

        Dim ful As FileUploadedList = CType(Me.FindControl("FileUploadedList1"), FileUploadedList)
        If ful IsNot Nothing Then
            ful.Key = parRow("acmFimPK") & ""
        End If

        Dim lb = CType(Me.FindControl("UCLBNowFormName"), Label)
        If lb IsNot Nothing Then
            lb.Text = parRow("acmFormName") & ""
        End If

        Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
        If cb IsNot Nothing Then
            ' The numeric flag is kept as tooltip text, and the box is checked when it is nonzero,
            ' for example "1" gives checked and "0" or empty gives unchecked.
            cb.ToolTip = Val(parRow("acmAddInMisFlag") & "")
            cb.Checked = IIf(cb.ToolTip = 0, False, True)
        End If

        tb = CType(Me.FindControl("TBAcmMoney2"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = Format((Val(parRow("acmMoney") & "")), "#,0")
        End If

        Dim dd = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
        Dim flb As Label = CType(Me.FindControl("LBNowBPMAccount"), Label)
        If dd IsNot Nothing Then
            dpListItem = New System.Web.UI.WebControls.ListItem
            ' A record without a BPM account shows the "......" placeholder with an empty value,
            ' which matches the first item LoadDDLData adds.
            If (parRow("BPMAccount") & "") = "" Then
                dpListItem.Text = "......"
                dpListItem.Value = parRow("BPMAccount") & ""
            Else
                dpListItem.Text = parRow("BPMDisplayName") & ""
                dpListItem.Value = parRow("BPMAccount") & ""
            End If
            dd.Items.Clear()
            dd.Items.Add(dpListItem)
            If flb IsNot Nothing Then
                flb.Text = parRow("BPMAccount") & ""
            End If
        End If
        ' Once either counter is positive, the add flag goes False; users at level 2 or lower get
        ' edit=False, delete=True, and others get edit=True, delete=True.
        If (Val(parRow("M2Counter") & "") > 0 OrElse Val(parRow("PCounter") & "") > 0) Then
            If Val(strDefUserLevel) <= 2 Then
                RaiseEvent SetBtnStatusByVisaMoneyLeft(False, False, True)
            Else
                RaiseEvent SetBtnStatusByVisaMoneyLeft(False, True, True)
            End If
        End If
        Dim strAcmCateGrpFlag As String = parRow("acmCateGrpFlag").ToString()
        ' Selects the category group by value through FindIdx, overriding the text copied into
        ' TBAcmCateGrpFlag earlier.
        DDLAcmCateGrpFlag.SelectedIndex = FindIdx(DDLAcmCateGrpFlag.Items, strAcmCateGrpFlag, False)

    End Sub

    ''' <summary>
    ''' Fetches the selected follow-up through GetAllVisaDT, filtered by year, parent number,
    ''' selected number (the placeholder gives 0), kind and the two sort codes, with the kind base
    ''' passed last.
    ''' </summary>
    Private Function GetThisAcmNo1Data() As DataTable

        Dim mydt As DataTable = _
            GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, _
                        Val(DDLAcmNo1.SelectedValue), -1, -1, -1, -1, _
                        strCtrlAcmKidNum, 0, Nothing, -1, 0, 0, Nothing, strCtrlDefSortWorkDepCode, _
                        strCtrlDefSortBgtDepCode, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, _
                        2, strCtrlBaseAcmKidNum)
        '2 為成功簽呈
        Return mydt

    End Function

    ''' <summary>
    ''' ByRef lets a handler write back the follow-up number that LoadDDLAcmNo1Data should
    ''' preselect.
    ''' </summary>
    Public Shared Event SetAcmNo1Data(ByRef parAcmNo1 As Integer)

    ''' <summary>
    ''' Each number is inserted at index 0 after the placeholder, so rows 1, 2, 3 produce "第 3 次",
    ''' "第 2 次", "第 1 次", then the placeholder last. That is why TxtClear and AddData select the
    ''' final item to get "no follow-up".
    ''' </summary>
    Private Sub LoadDDLAcmNo1Data(Optional ByVal parDT As DataTable = Nothing)
        If strWorkStatus <> "add" And strWorkStatus <> "edit" Then
            If bolDDLAcmNo1Flag = False Then
                Dim mydt As DataTable
                ' Callers may pass a prepared table; otherwise the existing numbers are queried
                ' for the current parent.
                If parDT Is Nothing Then
                    mydt = GetExitAcmNo1DT(intCtrlDefYear, intCtrlAcmNoPrv)
                Else
                    mydt = parDT
                End If
                DDLAcmNo1.Items.Clear()
                Dim dptListItem As New System.Web.UI.WebControls.ListItem
                dptListItem.Text = "未再簽"
                dptListItem.Value = ""
                DDLAcmNo1.Items.Insert(0, dptListItem)

                With mydt
                    If .Rows.Count > 0 Then


                        For i As Integer = 0 To .Rows.Count - 1
                            dptListItem = New System.Web.UI.WebControls.ListItem
                            dptListItem.Text = "第 " & .Rows(i).Item(0) & " 次"
                            dptListItem.Value = .Rows(i).Item(0)
                            DDLAcmNo1.Items.Insert(0, dptListItem)
                        Next

                    End If
                End With
            End If


            'Add Data 時 設定base找到最後一筆acmNo1給DDLAcmNo1.selectedindex 
            Dim maxAcmNo1 As Integer = 0


            ' maxAcmNo1 starts at 0, so the selection changes only when a handler returns a
            ' positive number that FindIdx then locates.
            RaiseEvent SetAcmNo1Data(maxAcmNo1)

            If maxAcmNo1 > 0 Then
                DDLAcmNo1.SelectedIndex = FindIdx(DDLAcmNo1.Items, maxAcmNo1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refills the lookup lists used while adding or editing; parDepNo, when given, chooses the
    ''' department list root instead of strCtrlDefWorkDepNo.
    ''' </summary>
    Private Sub LoadDDLData(Optional ByVal parDepNo As String = Nothing)

        Dim dpl As DropDownList = _
            CType(Me.FindControl("DDLAcmProdDepCode"), DropDownList)

        If dpl IsNot Nothing Then
            ' The production-department list is built from base items of kind "01"; its values
            ' carry the "kind:dept" form that the save methods split.
            WebDDListFun.SetItems(dpl, GetBaseItemsDT("01"))
            '新增計畫時，該計畫項下主辦/協辦可以選自己部門所有計畫 by 特助要求
        End If


        Select Case LCase(strCtrlAcmKidNum)
            ' The "Prod" kind passes "1" as GetVisaKindDT's third argument; every other kind uses
            ' the unfiltered call.
            Case LCase("Prod")
                dpl = CType(Me.FindControl("DDLAcmVisaKind"), DropDownList)
                If dpl IsNot Nothing Then
                    WebDDListFun.SetItems(dpl, _
                                          GetVisaKindDT(, , "1"))
                End If
            Case Else
                dpl = CType(Me.FindControl("DDLAcmVisaKind"), DropDownList)
                If dpl IsNot Nothing Then
                    WebDDListFun.SetItems(dpl, _
                                           GetVisaKindDT())
                End If
        End Select

        dpl = CType(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If dpl IsNot Nothing Then
            WebDDListFun.SetItems(dpl, GetProdMethodDT())
        End If

        ' The stop date for the control's year and month limits the department list in the default
        ' branch.
        Dim strStopDate As String = GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        If strCtrlModFlag = "2" Or strCtrlModFlag = "3" Then
            WebDDListFun.SetItems(DDLWorkDep, GetM1AssDepDT(intCtrlDefYear, intCtrlAcmNoPrv), , , True, True)
            ' Reselects the work unit saved in CssClass by ShowGridSelectData, or the default
            ' department when CssClass is empty, for example after TxtClear.
            DDLWorkDep.SelectedIndex = FindIdx(DDLWorkDep.Items, IIf(DDLWorkDep.CssClass = "", strCtrlDefWorkDepNo & "", DDLWorkDep.CssClass), True)
        Else
            ' In VB, Nothing compares equal to "", so omitting parDepNo falls back to
            ' strCtrlDefWorkDepNo.
            WebDDListFun.SetItems(DDLWorkDep, _
                                  GetDepDT(, IIf(parDepNo = "", strCtrlDefWorkDepNo, parDepNo), , strStopDate), , , True, True)
        End If

        Dim bpmAc As DropDownList = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
        Dim dsWS As New UI.FlowWebService.Web.FlowWebService
        ' BPM accounts are fetched from the flow web service for the logged-in user on every call.
        Dim myA = dsWS.GetBPMUsersData(strCtrlLoginUserNo)
        If bpmAc IsNot Nothing Then
            bpmAc.Items.Clear()
            ' The leading placeholder has an empty value, which the save methods treat as no BPM
            ' account.
            bpmAc.Items.Add(New ListItem("......", ""))
            For Each dr As DataRow In myA.Rows
                bpmAc.Items.Add(New ListItem(dr("DisplayName"), dr("Account")))
            Next
            Dim flb As Label = CType(Me.FindControl("LBNowBPMAccount"), Label)
            If flb IsNot Nothing Then
                ' The saved account, held in LBNowBPMAccount, is reselected only when a real
                ' follow-up number is selected rather than the placeholder.
                If DDLAcmNo1.SelectedItem.Value <> "" Then
                    bpmAc.SelectedIndex = FindIdx(bpmAc.Items, flb.Text)
                End If

            End If

        End If


    End Sub
    ''' <summary>
    ''' Returns the distinct follow-up numbers of the parent, sorted ascending. Each actMain1 row
    ''' must have an actVisa1 row whose acmNoPrv (or, when that is null, acmNo) equals the parent
    ''' number. The actVisa/actMain pair is left-joined only to supply a fallback budget department.
    ''' </summary>
    Private Function GetExitAcmNo1DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parPayKind As String = "0", Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim strSql As String
        strSql = " Select Distinct M1.acmNo1 From actMain1 M1   " & vbCrLf & _
        "                   Join actVisa1 V1 On M1.acmYear=" & parAcmYear & " And M1.acmNo=" & parAcmNo & " And M1.acmYear=V1.acmYear And M1.acmNo= IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 " & vbCrLf & _
        "                   Left Join (actVisa V Join actMain M On M.acmYear=" & parAcmYear & " And IsNull(V.acmNoPrv, V.acmNo)=" & parAcmNo & " And M.acmYear=V.acmYear And M.acmNo=V.acmNo) " & vbCrLf & _
        "                       On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " & vbCrLf & _
        "                  Where M1.acmYear=" & parAcmYear & " And M1.acmNo=" & parAcmNo

        ' Comparing a string with Nothing in VB treats Nothing as "", so an empty kind also skips
        ' this filter; single quotes are doubled so the value stays inside the SQL literal.
        If strCtrlAcmKidNum <> Nothing Then
            strSql &=
            " And M1.acmKidNum='" & Replace(strCtrlAcmKidNum, "'", "''") & "'"
        End If

        ' Modes 2 and 3 list follow-ups from every department, so both sort filters apply only in
        ' other modes.
        If strCtrlModFlag <> "2" And strCtrlModFlag <> "3" Then
            If strCtrlDefSortWorkDepCode <> "" Then
                strSql &=
                " And M1.acmWorkUnitNo='" & Replace(strCtrlDefSortWorkDepCode, "'", "''") & "'"
            End If

            If strCtrlDefSortBgtDepCode <> "" Then
                ' The budget department is taken as the first non-null of V1.acvBgtDepCode,
                ' V.acvBgtDepCode, M1.acmBgtUnitNo and M1.acmWorkUnitNo.
                strSql &= " And IsNull(IsNull(V1.acvBgtDepCode, V.acvBgtDepCode), IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo))='" & Replace(strCtrlDefSortBgtDepCode, "'", "''") & "'"
            End If
        End If

        If strCtrlFilterFormNameMod = "0" Then
            strSql &= " And ISNULL(M1.acmFormName,'') ='' "
        Else
            strSql &= " And ISNULL(M1.acmFormName,'')<>'' "
        End If

        ' Ascending order combined with the insert-at-top in LoadDDLAcmNo1Data puts the newest
        ' number first in the list.
        strSql &=
        "                   Order By M1.acmNo1 Asc  "
        GetExitAcmNo1DT = GetDbTable(strSql)

    End Function

    Private Sub CheckBtnFun()

    End Sub

    ''' <summary>
    ''' Reads memo, sub memo, pay name and work user from the parent actMain row to prefill a new
    ''' follow-up. The left join can return one row per existing follow-up, and AddData uses only
    ''' the first; IsNull keeps the three text columns from being DBNull.
    ''' </summary>
    Private Function GetAddDefData() As DataTable

        Dim strSql As String
        strSql = " Select " & vbCrLf & _
        "       IsNull(M.acmMemo ,'') As acmMemo " & vbCrLf & _
        "       , IsNull(M.acmSubMemo,'') As acmSubMemo " & vbCrLf & _
        "       , IsNull(M.acmPayName,'') As acmPayName " & vbCrLf & _
        "     , M.acmWorkUserNo" & vbCrLf & _
        "               From actMain M Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf & _
        "       Where M.acmYear = " & intCtrlDefYear & " And M.acmNo =" & intCtrlAcmNoPrv

        GetAddDefData = GetDbTable(strSql)

    End Function

    ''' <summary>
    ''' Unlocks the inputs for add or edit; BtnSaveStatus reverses each setting.
    ''' </summary>
    Public Sub BtnAddStatus()

        Dim dp1 = DirectCast(Me.FindControl("DDLWorkDep"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        dp1 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        Dim tb = DirectCast(Me.FindControl("TBAcmMarkDate1"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmMarkDate1"), TextBox)
        If tb IsNot Nothing Then
            ' The mark date is editable when strCtrlEnableMarkDate is "1" or the user level is 2
            ' or lower; this decision overrides the plain enable just above.
            If strCtrlEnableMarkDate = "1" OrElse CDbl(strDefUserLevel) <= 2 Then
                tb.Enabled = True
            Else
                tb.Enabled = False
            End If
        End If

        ' The follow-up selector is locked during add and edit, so the record being written cannot
        ' change under the form.
        dp1 = DirectCast(Me.FindControl("DDLAcmNo1"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        tb = DirectCast(Me.FindControl("TBPayName"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        dp1 = DirectCast(Me.FindControl("DDLSubCat"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        Dim b = DirectCast(Me.FindControl("BtnPhrase"), System.Web.UI.HtmlControls.HtmlInputButton)
        If b IsNot Nothing Then b.Disabled = False
        b = DirectCast(Me.FindControl("BtnSubPhrase"), System.Web.UI.HtmlControls.HtmlInputButton)
        If b IsNot Nothing Then b.Disabled = False

        tb = DirectCast(Me.FindControl("TBAcmPassDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmPassMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmPassMoney"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
        If tb IsNot Nothing Then
            ' The employee name box follows the same rule as the mark date, using
            ' strCtrlEnableWorkUserName.
            If strCtrlEnableWorkUserName = "1" OrElse CDbl(strDefUserLevel) <= 2 Then
                tb.Enabled = True
            Else
                tb.Enabled = False
            End If
        End If

        dp1 = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        dp1 = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        dp1 = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        dp1 = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        tb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        tb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True
        tb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = True

        ' The upload manager is hidden outside add and edit, so attachments can be changed only
        ' while editing.
        Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If fum IsNot Nothing Then
            fum.Visible = True
        End If


        Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
        If cb IsNot Nothing Then
            cb.Enabled = True
        End If

        tb = CType(Me.FindControl("TBAcmMoney2"), TextBox)
        If tb IsNot Nothing Then
            tb.Enabled = True
        End If
        Dim dd = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
        If dd IsNot Nothing Then
            dd.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Locks every input that BtnAddStatus opened and re-enables the follow-up selector for
    ''' browsing.
    ''' </summary>
    Public Sub BtnSaveStatus()
        Dim dp1 = DirectCast(Me.FindControl("DDLWorkDep"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        Dim tb = DirectCast(Me.FindControl("TBAcmMarkDate1"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLAcmNo1"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = True

        tb = DirectCast(Me.FindControl("TBPayName"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLSubCat"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        Dim b = DirectCast(Me.FindControl("BtnPhrase"), System.Web.UI.HtmlControls.HtmlInputButton)
        If b IsNot Nothing Then b.Disabled = True
        b = DirectCast(Me.FindControl("BtnSubPhrase"), System.Web.UI.HtmlControls.HtmlInputButton)
        If b IsNot Nothing Then b.Disabled = True

        tb = DirectCast(Me.FindControl("TBAcmPassDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcmPassMemo"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcmPassMoney"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        dp1 = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
        If dp1 IsNot Nothing Then dp1.Enabled = False

        tb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        tb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
        If tb IsNot Nothing Then tb.Enabled = False

        Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If fum IsNot Nothing Then
            fum.Visible = False
        End If
        Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
        If cb IsNot Nothing Then
            cb.Enabled = False
        End If

        tb = CType(Me.FindControl("TBAcmMoney2"), TextBox)
        If tb IsNot Nothing Then
            tb.Enabled = False
        End If
        Dim dd = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
        If dd IsNot Nothing Then
            dd.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Resets the inputs to empty. Selecting the last item picks the placeholder, because
    ''' LoadDDLAcmNo1Data inserts the real numbers above it.
    ''' </summary>
    Public Sub TxtClear()

        DDLAcmNo1.SelectedIndex = DDLAcmNo1.Items.Count - 1
        TBAcmSubMemo.Text = ""

        ' The integer 0 converts to the text "0".
        TBAcmMoney1.Text = 0

        Dim dp2 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dp2 IsNot Nothing Then dp2.Items.Clear()

        Dim tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        dp2 = DirectCast(Me.FindControl("DDLWorkDep"), DropDownList)
        If dp2 IsNot Nothing Then
            With dp2
                .Items.Clear()
                .CssClass = ""
            End With
        End If

        dp2 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dp2 IsNot Nothing Then
            With dp2
                .Items.Clear()
                .CssClass = ""
            End With
        End If

        tb = DirectCast(Me.FindControl("TBAcmMarkDate1"), TextBox)
        If tb IsNot Nothing Then
            With tb
                .Text = ""
            End With
        End If


        dp2 = DirectCast(Me.FindControl("DDLAcmNo1"), DropDownList)
        If dp2 IsNot Nothing Then
            With dp2
                .SelectedIndex = dp2.Items.Count - 1
            End With
        End If

        tb = DirectCast(Me.FindControl("TBPayName"), TextBox)
        If tb IsNot Nothing Then
            With tb
                .Text = ""
            End With
        End If

        dp2 = DirectCast(Me.FindControl("DDLSubCat"), DropDownList)
        If dp2 IsNot Nothing Then
            With dp2
                ' SelectedIndex -1 clears the selection without removing the list items.
                .SelectedIndex = -1
            End With
        End If

        tb = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
        If tb IsNot Nothing Then
            With tb
                .Text = ""
            End With
        End If

        tb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
        If tb IsNot Nothing Then
            With tb
                .Text = ""
            End With
        End If

        tb = DirectCast(Me.FindControl("TBAcmPassDate"), TextBox)
        If tb IsNot Nothing Then : tb.Text = "" : End If

        tb = DirectCast(Me.FindControl("TBAcmPassMemo"), TextBox)
        If tb IsNot Nothing Then : tb.Text = "" : End If

        tb = DirectCast(Me.FindControl("TBAcmPassMoney"), TextBox)
        If tb IsNot Nothing Then : tb.Text = "" : End If

        tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
        If tb IsNot Nothing Then : tb.Text = "" : End If

        dp2 = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
        If dp2 IsNot Nothing Then : dp2.SelectedIndex = -1 : End If

        dp2 = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
        If dp2 IsNot Nothing Then : dp2.SelectedIndex = -1 : End If

        dp2 = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
        If dp2 IsNot Nothing Then : dp2.SelectedIndex = -1 : End If

        tb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        tb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        tb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        dp2 = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
        If dp2 IsNot Nothing Then : dp2.SelectedIndex = -1 : End If

        tb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        tb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
        If tb IsNot Nothing Then tb.Text = ""

        tb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
        If tb IsNot Nothing Then
            With tb
                .Text = ""
            End With
        End If

        Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
        If fum IsNot Nothing Then
            ' Starting the upload manager begins a new empty attachment set for the next record.
            fum.Start()
        End If

        Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
        If cb IsNot Nothing Then
            cb.Checked = False
            cb.ToolTip = ""
        End If

        tb = CType(Me.FindControl("TBAcmMoney2"), TextBox)
        If tb IsNot Nothing Then
            tb.Text = 0
        End If

    End Sub

    ''' <summary>
    ''' Order matters here: clear, load lookup lists, unlock, then prefill. TxtClear empties lists
    ''' that LoadDDLData refills, and the parent defaults are written after the boxes are cleared.
    ''' </summary>
    Public Sub AddData()
        TxtClear()

        LoadDDLData()

        BtnAddStatus()

        ' The mark date defaults to today, converted by WDateToCDate.
        TBAcmMarkDate1.Text = WDateToCDate(Date.Today.Date)

        DDLAcmNo1.SelectedIndex = DDLAcmNo1.Items.Count - 1

        ' Memo, sub memo, pay name and employee name are copied from the parent record when it
        ' exists.
        Dim dt As DataTable = GetAddDefData()
        If dt.Rows.Count > 0 Then
            Dim tb As TextBox
            tb = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
            If tb IsNot Nothing Then
                tb.Text = dt.Rows(0).Item("acmMemo")
            End If

            tb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
            If tb IsNot Nothing Then
                tb.Text = dt.Rows(0).Item("acmSubMemo")
            End If

            tb = DirectCast(Me.FindControl("TBPayName"), TextBox)
            If tb IsNot Nothing Then
                tb.Text = dt.Rows(0).Item("acmPayName")
            End If

            tb = DirectCast(Me.FindControl("TBEmpName"), TextBox)
            If tb IsNot Nothing Then
                tb.Text = dt.Rows(0).Item("acmWorkUserNo") & ""
            End If

        End If

        Dim dp As DropDownList
        ' TxtClear emptied the staff list and LoadDDLData does not fill it, so this single item
        ' (login user number as value, strSetWorkUserName as text) becomes the selection the save
        ' methods read.
        dp = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
        If dp IsNot Nothing Then
            Dim lst As New ListItem
            lst.Value = strCtrlLoginUserNo
            lst.Text = strSetWorkUserName
            dp.Items.Add(lst)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the values ShowGridSelectData loaded, refills the lookup lists and unlocks the inputs.
    ''' </summary>
    Public Sub EditData()

        LoadDDLData()

        BtnAddStatus()

    End Sub

    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)

        ' The result of UpdateDeleteData is not checked; the status becomes empty, which PreRender
        ' treats as view mode.
        UpdateDeleteData(parTrans)
        strWorkStatus = ""

    End Sub

    ''' <summary>
    ''' Validation failures are thrown as one exception holding the numbered messages. After a
    ''' successful write the form is locked and the status becomes "save"; a returned "N" leaves it
    ''' in add or edit, so the user can retry.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim strMsg As String = CheckAllInputData()

        If strMsg = "OK" Then
            If strWorkStatus = "add" Then
                ' UpdateAddData returns "Y" or "N" only when it owns the transaction; with
                ' parTrans, errors propagate as exceptions.
                If UpdateAddData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            ElseIf strWorkStatus = "edit" Then
                If UpdateEditData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            End If

        Else
            Throw New Exception(strMsg)

        End If

    End Sub

    ''' <summary>
    ''' Discards nothing in the database; it only locks the inputs and marks the status "cancel" so
    ''' PreRender goes back to displaying the stored record.
    ''' </summary>
    Public Sub CancelData()
        BtnSaveStatus()
        strWorkStatus = "cancel"
    End Sub

    ''' <summary>
    ''' Raised at the start of each write so the host can refresh this control's public fields
    ''' before they are read.
    ''' </summary>
    Public Shared Event GetAllSessionData_Even()

    ''' <summary>
    ''' Builds a numbered message per problem, joined by line breaks. For example, a lock-date error
    ''' plus an empty sub memo gives "1.&lt;lock message&gt;" and "2.事由(名稱)。". It returns "OK" when
    ''' nothing was found.
    ''' </summary>
    Private Function CheckAllInputData() As Object
        Dim strErrMsg As String = ""
        Dim intErrCount As Integer = 0

        ' A non-empty result from CheckLockDate means the mark date fails the lock rule for this
        ' user level.
        Dim strD As String = CheckLockDate(strDefUserLevel, TBAcmMarkDate1.Text, strLockDate)
        If strD <> "" Then
            If strErrMsg <> "" Then
                strErrMsg &= vbCrLf
            End If
            intErrCount += 1
            strErrMsg &= intErrCount & "." & strD
        End If
        Dim acmMemo2Df As String = ""

        Dim mytb As TextBox = CType(Me.FindControl("TBAcmSubMemo"), TextBox)
        If mytb IsNot Nothing Then
            If mytb.Text = "" Then
                If strErrMsg <> "" Then
                    strErrMsg &= vbCrLf
                End If
                intErrCount += 1
                strErrMsg &= intErrCount & ".事由(名稱)。"
            Else
                acmMemo2Df = Trim(mytb.Text)
            End If
        End If
        mytb = CType(Me.FindControl("TBAcmMemo"), TextBox)

        If mytb IsNot Nothing Then
            If Trim(mytb.Text) = "" Then

                ' An empty main memo is filled from the trimmed sub memo; the error is raised only
                ' when both are empty.
                If acmMemo2Df <> "" Then
                    mytb.Text = acmMemo2Df
                Else
                    If strErrMsg <> "" Then
                        strErrMsg &= vbCrLf
                    End If
                    intErrCount += 1
                    strErrMsg &= intErrCount & ".請輸入事由。"
                End If
            End If
        End If

        If (strErrMsg & "") = "" Then strErrMsg = "OK"
        Return strErrMsg

    End Function

    ''' <summary>
    ''' Inserts a new follow-up. Without parTrans, it opens its own connection and transaction,
    ''' commits or rolls back, and closes them; with parTrans, it uses the caller's connection,
    ''' leaves commit to the caller, and rethrows errors.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

        Dim cn As SqlConnection
        Dim trans As SqlTransaction
        If parTrans Is Nothing Then
            cn = NewConn()
            cn.Open()
            trans = cn.BeginTransaction
        Else
            trans = parTrans
            cn = parTrans.Connection
        End If

        Dim cm As SqlCommand = cn.CreateCommand
        cm.CommandType = CommandType.Text
        cm.Connection = cn
        cm.Transaction = trans

        Try
            Dim myAcmNo1Item As New ListItem
            Dim strSubCat As String

            ' The new number goes into an item inserted at the top and selected, so
            ' DDLAcmNo1.SelectedValue carries it into InsertActMain1Data and it stays selected
            ' after the save. The label counts the existing items, so with the placeholder plus
            ' two numbers the text is "第 3 次".
            Dim myacmNo1 As String = GetMaxAcmNo1Val(intCtrlDefYear, intCtrlAcmNoPrv)
            myAcmNo1Item.Value = myacmNo1
            myAcmNo1Item.Text = "第 " & DDLAcmNo1.Items.Count & " 次"

            DDLAcmNo1.Items.Insert(0, myAcmNo1Item)

            DDLAcmNo1.SelectedIndex = 0

            RaiseEvent GetAllSessionData_Even()

            Dim dp1 As DropDownList = DirectCast(Me.FindControl("DDLSubCat"), DropDownList)
            If dp1 IsNot Nothing Then
                strSubCat = dp1.SelectedValue
            End If

            Dim acmMemo21 As String = ""
            Dim acmMemo As String = ""
            Dim mytb As TextBox = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
            If mytb IsNot Nothing Then
                acmMemo = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
            If mytb IsNot Nothing Then
                acmMemo21 = mytb.Text
            End If

            Dim strWorkUserNo As String
            mytb = DirectCast(Me.FindControl("TBPayName"), TextBox)
            If mytb IsNot Nothing Then
                strWorkUserNo = mytb.Text
            End If

            Dim pdinum As Integer = 0
            Dim acpReturnDate As String = ""
            Dim acpPrePayDate As String = Nothing
            mytb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
            If mytb IsNot Nothing Then
                pdinum = Val(mytb.Text)
            End If
            mytb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
            If mytb IsNot Nothing Then
                acpReturnDate = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
            If mytb IsNot Nothing Then
                acpPrePayDate = mytb.Text
            End If

            Dim strReqDepVal As String = ""
            Dim strReqUserName As String = ""
            Dim acmRequireDate As String = ""
            dp1 = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
            If dp1 IsNot Nothing Then
                strReqDepVal = dp1.SelectedValue
            End If
            mytb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
            If mytb IsNot Nothing Then
                strReqUserName = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
            If mytb IsNot Nothing Then
                acmRequireDate = mytb.Text
            End If

            Dim strWorkUserName As String = ""
            Dim strEmpNo As String = ""
            dp1 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
            If dp1 IsNot Nothing Then
                With dp1
                    strEmpNo = .SelectedValue
                    strWorkUserName = .SelectedItem.Text
                End With
            End If

            mytb = DirectCast(Me.FindControl("TBEmpName"), TextBox)


            Dim strProdDepCode As String = ""
            Dim strVisaKindCode As String = ""
            Dim strProdMethodCode As String = ""
            Dim acmBaseItemsKindCode As String = ""
            dp1 = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
            If dp1 IsNot Nothing Then
                ' A value like "A:123" splits into kind "A" and department "123"; because the
                ' check is IndexOf > 0, a value that starts with a colon is kept whole as the
                ' department code.
                If dp1.SelectedValue.IndexOf(":") > 0 Then
                    acmBaseItemsKindCode = dp1.SelectedValue.Split(":")(0)
                    strProdDepCode = dp1.SelectedValue.Split(":")(1)
                Else
                    strProdDepCode = dp1.SelectedValue
                End If
            End If

            dp1 = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
            If dp1 IsNot Nothing Then
                strVisaKindCode = dp1.SelectedValue
            End If

            dp1 = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
            If dp1 IsNot Nothing Then
                strProdMethodCode = dp1.SelectedValue
            End If
            Dim acmExt As String = ""
            mytb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
            If mytb IsNot Nothing Then
                acmExt = mytb.Text
            End If

            Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
            Dim strAcmFimPK As String
            If fum IsNot Nothing Then
                strAcmFimPK = fum.Key
            End If
            Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
            Dim strAcmAddInMisFlag As String
            If cb IsNot Nothing Then
                strAcmAddInMisFlag = IIf(cb.Checked, "1", "0")
            End If

            Dim strAcmMoney As String

            ' Mode "9" saves the second amount box instead of the first; commas are removed before
            ' Val in the insert call.
            If strCtrlCheckModFlag = "9" Then
                strAcmMoney = TBAcmMoney2.Text
            Else
                strAcmMoney = TBAcmMoney1.Text
            End If

            Dim dd = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
            Dim strBPMAccount As String
            Dim strBPMDisplayName As String
            If dd IsNot Nothing Then
                strBPMAccount = dd.SelectedItem.Value
            End If
            If dd IsNot Nothing Then
                strBPMDisplayName = dd.SelectedItem.Text
            End If
            ' An empty account also blanks the display name, so the "......" placeholder text is
            ' never stored.
            If strBPMAccount = "" Then
                strBPMDisplayName = ""
            End If
            strCtrlCateGrpFlag = DDLAcmCateGrpFlag.SelectedValue

            Dim strAcmWorkMonth, intAcmWorkSeq As Integer
            Dim strStopDate As String = ""
            ' The year and mark date are passed to GetAcmWorkDate, and the month, sequence and
            ' stop date it returns feed the insert.
            GetAcmWorkDate(intCtrlDefYear, TBAcmMarkDate1.Text, strAcmWorkMonth, intAcmWorkSeq, strStopDate)

            ' Adds 1911 to the year to form the date text, for example year 112, month 5, sequence
            ' 3 gives "2023/5/3".
            Dim strAcmWorkDate As String = intCtrlDefYear + 1911 & "/" & strAcmWorkMonth & "/" & intAcmWorkSeq
            ' The budget department is passed only when it differs from the selected work
            ' department; otherwise Nothing is sent.
            InsertActMain1Data(intCtrlDefYear, intCtrlAcmNoPrv, DDLAcmNo1.SelectedValue, _
                               strAcmWorkMonth, intAcmWorkSeq, strAcmWorkDate, strCtrlAcmKidNum, _
                               IIf(strCtrlBgtDepNo & "" = DDLWorkDep.SelectedValue, Nothing, strCtrlBgtDepNo), Nothing, strStopDate, _
                               strCtrlTeamNo, strCtrlLoginDepNo, Nothing, strCtrlLoginUserNo, DDLWorkDep.SelectedValue, Nothing, strWorkUserName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Val(Replace(strAcmMoney, ",", "")), acmMemo, _
                               0, Nothing, strDocFlag, strAllowanceFlag, strSeparateFlag, strWorkUserNo, 0, Nothing, Date.Now, _
                               strCtrlLoginUserName, Nothing, Nothing, strAccPassFlag, Nothing, Nothing, strCtrlLoginUserName, Nothing, Nothing, Nothing, _
                               strSubCat, Val(Replace(TBAcmPassMoney.Text, ",", "")), TBAcmPassMemo.Text, strEmpNo, acmMemo21, strReqDepVal, strReqUserName, pdinum, acpReturnDate, acpPrePayDate, strCtrlAcmEtcPayment, strAutoPrePayFlag, strAutoBidFlag, Nothing, cm, trans, Nothing, strCtrlCateGrpFlag, strProdDepCode, strVisaKindCode, strProdMethodCode, acmBaseItemsKindCode, acmRequireDate, acmExt, strAcmFimPK, strFormName, strAcmAddInMisFlag, strBPMAccount, strBPMDisplayName)

            ' Attachments are saved after the record insert and receive the same transaction,
            ' stamped with the session user.
            If fum IsNot Nothing Then
                Dim fumd As New FileUploadManagerData
                fumd.CreateUserName = SysSessions.UserName
                fumd.CreateUserNo = SysSessions.UserSysNo
                fum.Save(fumd, trans)
            End If

            If parTrans Is Nothing Then trans.Commit()
            Return "Y"

        Catch ex As Exception
            ' A transaction owned by this method is rolled back and the error is shown on the page
            ' as "N"; a caller's transaction is left for the caller to roll back.
            If parTrans Is Nothing Then
                trans.Rollback()
                WebMsgFun.Show(ex.Message)
                Return "N"

            Else
                Throw ex
            End If
        Finally
            ' Only a connection this method opened is closed; a caller's connection stays open for
            ' its remaining work.
            If parTrans Is Nothing Then
                cm.Dispose()
                cn.Close()
                cn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes the selected follow-up number through DeleteActMain1Data, with the same transaction
    ''' ownership and error rules as UpdateAddData.
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

        Dim cn As SqlConnection
        Dim trans As SqlTransaction
        If parTrans Is Nothing Then
            cn = NewConn()
            cn.Open()
            trans = cn.BeginTransaction
        Else
            trans = parTrans
            cn = parTrans.Connection
        End If

        Dim cm As SqlCommand = cn.CreateCommand
        cm.CommandType = CommandType.Text
        cm.Connection = cn
        cm.Transaction = trans

        Try

            RaiseEvent GetAllSessionData_Even()

            DeleteActMain1Data(intCtrlDefYear, intCtrlAcmNoPrv, DDLAcmNo1.SelectedValue, strCtrlLoginUserName, _
                               0, cm, trans)

            If parTrans Is Nothing Then trans.Commit()
            Return "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                trans.Rollback()
                WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                cm.Dispose()
                cn.Close()
                cn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates the selected follow-up with the same control reads as UpdateAddData; the differences
    ''' are the category fallback, the pass-date argument, and the login user name passed in the
    ''' slot where insert passes the user number.
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

        Dim cn As SqlConnection
        Dim trans As SqlTransaction
        If parTrans Is Nothing Then
            cn = NewConn()
            cn.Open()
            trans = cn.BeginTransaction
        Else
            trans = parTrans
            cn = parTrans.Connection
        End If

        Dim cm As SqlCommand = cn.CreateCommand
        cm.CommandType = CommandType.Text
        cm.Connection = cn
        cm.Transaction = trans

        Try
            Dim strSubCat As String
            Dim acmWorkDay As Integer = 0
            Dim intAcmWorkSeq As Integer = 0
            Dim strStopDate As String

            RaiseEvent GetAllSessionData_Even()

            Dim dp1 As DropDownList = DirectCast(Me.FindControl("DDLSubCat"), DropDownList)
            If dp1 IsNot Nothing Then
                strSubCat = dp1.SelectedValue
            End If
            Dim acmMemo21 As String = ""
            Dim acmMemo As String = ""
            Dim mytb As TextBox = DirectCast(Me.FindControl("TBAcmMemo"), TextBox)
            If mytb IsNot Nothing Then
                acmMemo = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcmSubMemo"), TextBox)
            If mytb IsNot Nothing Then
                acmMemo21 = mytb.Text
            End If

            Dim strWorkUserNo As String
            mytb = DirectCast(Me.FindControl("TBPayName"), TextBox)
            If mytb IsNot Nothing Then
                strWorkUserNo = mytb.Text
            End If

            Dim strCateGrpFlag As String = DDLAcmCateGrpFlag.SelectedValue
            ' An empty category selection falls back to the value stored in strCtrlCategrpFlag by
            ' the last insert or by the host.
            If strCateGrpFlag = "" Then strCateGrpFlag = strCtrlCateGrpFlag


            Dim pdinum As Integer = 0
            Dim acpReturnDate As String = ""
            Dim acpPrePayDate As String = Nothing
            mytb = DirectCast(Me.FindControl("TBAcpPayHour"), TextBox)
            If mytb IsNot Nothing Then
                pdinum = Val(mytb.Text)
            End If
            mytb = DirectCast(Me.FindControl("TBAcpReturnDate"), TextBox)
            If mytb IsNot Nothing Then
                acpReturnDate = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcpPrePayDate"), TextBox)
            If mytb IsNot Nothing Then
                acpPrePayDate = mytb.Text
            End If

            Dim strReqDepVal As String = ""
            Dim strReqUserName As String = ""
            Dim acmRequireDate As String = ""
            dp1 = DirectCast(Me.FindControl("DDLRequireDep"), DropDownList)
            If dp1 IsNot Nothing Then
                strReqDepVal = dp1.SelectedValue
            End If
            mytb = DirectCast(Me.FindControl("TBRequireUserName"), TextBox)
            If mytb IsNot Nothing Then
                strReqUserName = mytb.Text
            End If
            mytb = DirectCast(Me.FindControl("TBAcmRequireDate"), TextBox)
            If mytb IsNot Nothing Then
                acmRequireDate = mytb.Text
            End If

            Dim strWorkUserName As String = ""
            Dim strEmpNo As String = ""
            dp1 = DirectCast(Me.FindControl("DDLStaffName"), DropDownList)
            If dp1 IsNot Nothing Then
                With dp1
                    strEmpNo = .SelectedValue
                    strWorkUserName = .SelectedItem.Text
                End With
            End If


            mytb = DirectCast(Me.FindControl("TBEmpName"), TextBox)

            Dim strProdDepCode As String = ""
            Dim strVisaKindCode As String = ""
            Dim strProdMethodCode As String = ""
            Dim acmBaseItemsKindCode As String = ""
            dp1 = DirectCast(Me.FindControl("DDLAcmProdDepCode"), DropDownList)
            If dp1 IsNot Nothing Then
                If dp1.SelectedValue.IndexOf(":") > 0 Then
                    acmBaseItemsKindCode = dp1.SelectedValue.Split(":")(0)
                    strProdDepCode = dp1.SelectedValue.Split(":")(1)
                Else
                    strProdDepCode = dp1.SelectedValue
                End If
            End If

            dp1 = DirectCast(Me.FindControl("DDLAcmVisaKind"), DropDownList)
            If dp1 IsNot Nothing Then
                strVisaKindCode = dp1.SelectedValue
            End If

            dp1 = DirectCast(Me.FindControl("DDLAcmProdMethod"), DropDownList)
            If dp1 IsNot Nothing Then
                strProdMethodCode = dp1.SelectedValue
            End If
            Dim acmExt As String = ""
            mytb = DirectCast(Me.FindControl("txtacmExt"), TextBox)
            If mytb IsNot Nothing Then
                acmExt = mytb.Text
            End If

            Dim fum As FileUploadManagerX = CType(Me.FindControl("FileUploadManagerX1"), FileUploadManagerX)
            Dim strAcmFimPK As String
            If fum IsNot Nothing Then
                strAcmFimPK = fum.Key
            End If

            Dim cb As CheckBox = CType(Me.FindControl("CBAcmAddInMisFlag"), CheckBox)
            Dim strAcmAddInMisFlag As String
            If cb IsNot Nothing Then
                strAcmAddInMisFlag = IIf(cb.Checked, "1", "0")
            End If

            Dim strAcmMoney As String

            If strCtrlCheckModFlag = "9" Then
                strAcmMoney = TBAcmMoney2.Text
            Else
                strAcmMoney = TBAcmMoney1.Text
            End If

            Dim dd = CType(Me.FindControl("DDLBPMAccount"), DropDownList)
            Dim strBPMAccount As String
            Dim strBPMDisplayName As String

            If dd IsNot Nothing Then
                strBPMAccount = dd.SelectedItem.Value
            End If
            If dd IsNot Nothing Then
                strBPMDisplayName = dd.SelectedItem.Text
            End If
            If strBPMAccount = "" Then
                strBPMDisplayName = ""
            End If
            ' Here the second output of GetAcmWorkDate is named acmWorkDay, but it fills the same
            ' middle part of the date text as the month in UpdateAddData.
            GetAcmWorkDate(intCtrlDefYear, TBAcmMarkDate1.Text, acmWorkDay, intAcmWorkSeq, strStopDate)

            Dim strAcmWorkDate As String = intCtrlDefYear + 1911 & "/" & acmWorkDay & "/" & intAcmWorkSeq
            ' When strAccPassFlag is "1", the pass date is the box text or today if the box is
            ' empty; otherwise Nothing is passed.
            EditActMain1Data(intCtrlDefYear, intCtrlAcmNoPrv, DDLAcmNo1.SelectedValue, acmWorkDay, intAcmWorkSeq, strAcmWorkDate, IIf(strCtrlBgtDepNo & "" = DDLWorkDep.SelectedValue, Nothing, strCtrlBgtDepNo), Nothing, strStopDate, strCtrlTeamNo, strCtrlLoginDepNo, Nothing, strCtrlLoginUserName, DDLWorkDep.SelectedValue, Nothing, strWorkUserName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Val(Replace(strAcmMoney, ",", "")), acmMemo, _
                                0, Nothing, strDocFlag, strAllowanceFlag, strSeparateFlag, strWorkUserNo, 0, Nothing, Date.Now, _
                                strCtrlLoginUserName, Nothing, Nothing, strAccPassFlag, IIf(strAccPassFlag & "" = "1", IIf(TBAcmPassDate.Text = "", Date.Today.Date, TBAcmPassDate.Text), Nothing), Nothing, strCtrlLoginUserName, Nothing, Nothing, Nothing, _
                                strSubCat, Val(Replace(TBAcmPassMoney.Text, ",", "")), TBAcmPassMemo.Text, strEmpNo, acmMemo21, strReqDepVal, strReqUserName, pdinum, acpReturnDate, acpPrePayDate, strCtrlAcmEtcPayment, strAutoPrePayFlag, strAutoBidFlag, Nothing, cm, trans, Nothing, strCateGrpFlag, strProdDepCode, strVisaKindCode, strProdMethodCode, acmBaseItemsKindCode, acmRequireDate, acmExt, strAcmFimPK, strFormName, strAcmAddInMisFlag, strBPMAccount, strBPMDisplayName)

            If fum IsNot Nothing Then
                Dim fumd As New FileUploadManagerData
                fumd.CreateUserName = SysSessions.UserName
                fumd.CreateUserNo = SysSessions.UserSysNo
                fum.Save(fumd, trans)
            End If

            If parTrans Is Nothing Then trans.Commit()
            Return "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                trans.Rollback()
                WebMsgFun.Show(ex.Message)

                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                cm.Dispose()
                cn.Close()
                cn.Dispose()
            End If
        End Try

    End Function

    Public Shared Event DDLAcmNo1_ChangeEven(ByVal parFlag As Boolean)
    Public Shared Event CallSearchFun(ByVal parAcmNo1 As Integer)

    ''' <summary>
    ''' Tells the host the selection changed, then asks it to search for the newly selected number;
    ''' the placeholder is sent as 0.
    ''' </summary>
    Protected Sub DDLAcmNo1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLAcmNo1.SelectedIndexChanged
        RaiseEvent DDLAcmNo1_ChangeEven(True)
        RaiseEvent CallSearchFun(Val(DDLAcmNo1.SelectedValue))

    End Sub


End Class
