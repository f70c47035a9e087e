' Edits the detail lines of a set of vouchers inside a user control. DataGrid2 shows one voucher
' per row from objGrid2DT, and each row holds a DataList1 showing that voucher's lines from
' objList1DT, matched through the acmYear:acmNo:acvNo key kept in the row's LBdgAcvNo tooltip.
' While strWorkStatus is "add" or "edit", Page_Load rebuilds both tables from the posted controls;
' otherwise Page_PreRender reloads them from the database. PreRender then rebinds both levels and
' raises a button-state event. SaveData checks the totals and writes inside a transaction, and an
' edit is a delete of the stored lines followed by a re-insert. Shared events let the host page
' supply a mark date, refresh the AcmNo1 value and receive button flags.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls

Public Class UCActVisa1
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Department code set through SetBgtDep. When strCtrlModFlag is not "2", LoadDDLData and
    ''' BindList1Data pass it to GetDepDT, so the department lookups are narrowed to this code.
    ''' </summary>
    Private strCtrlBgtDepNo As String

    ''' <summary>
    ''' Mode switch for the department lists. With "2", LoadDDLData loads every department and
    ''' selects parDepCode or strCtrlBgtDepNo, and BindList1Data loads all departments for the line
    ''' dropdowns. With any other value, Nothing included, both lookups are limited to
    ''' strCtrlBgtDepNo.
    ''' </summary>
    Public strCtrlModFlag As String '2013/2/5
    Public strCtrlStageFlag As String '2013/10/1

    ''' <summary>
    ''' Year used by all GetAllVisaDT queries, by GetBasicDataStopDate together with
    ''' intCtrlDefMonth, by the temporary-table call in CheckAllInputData and by the delete calls.
    ''' It must be set before Load, because Page_Load queries with it right away.
    ''' </summary>
    Public intCtrlDefYear As Integer
    Public intCtrlDefMonth As Integer
    Private intCtrlAcmNo As Integer
    ''' <summary>
    ''' Written into acmNo1 of every new or saved detail row, and part of the RowFilter in
    ''' LoadList1Data and BindList1Data. Only lines of this AcmNo1 appear under a voucher, and
    ''' UpdateDeleteData removes lines by this value.
    ''' </summary>
    Private intCtrlAcmNo1 As Integer
    ''' <summary>
    ''' Passed to every GetAllVisaDT query and to both delete calls, and copied into the acmNoPrv
    ''' column of each row that SaveList1Data builds. UpdateAddData reads that column back with
    ''' CInt.
    ''' </summary>
    Private intCtrlAcmNoPrv As Integer

    Public strCtrlAcmKidNum As String
    ''' <summary>
    ''' A String despite its prefix. It is passed only to the voucher query (selector 31); the
    ''' detail query (selector 32) gets Nothing in that position.
    ''' </summary>
    Public intCtrlAcmWordNum As String '2014/2/10

    ''' <summary>
    ''' Row i must correspond to DataGrid2.Items(i), because BindGrid2Data copies Rows(i) into
    ''' Items(i) by position. SaveGrid2Data keeps this true by rebuilding the rows in grid order.
    ''' </summary>
    Private objGrid2DT As DataTable '請撥單清單
    ''' <summary>
    ''' Holds the lines of every voucher in one table. Each DataList shows a slice of it through
    ''' DefaultView.RowFilter, so the filter in effect decides which rows DefaultView(iL2) returns.
    ''' </summary>
    Private objList1DT As DataTable '請撥單明細清單

    ''' <summary>
    ''' The values used are "add", "edit", "save", "cancel" and "". Only "add" and "edit" make the
    ''' lines editable and keep posted values across postbacks. Any other value makes PreRender
    ''' reload both tables from the database and bind them read-only.
    ''' </summary>
    Private strWorkStatus As String

    ''' <summary>
    ''' Copied to the Visible property of CBdgNextYearFlag in BindGrid2Data and of CBdlNextYearFlag
    ''' in BindList1Data, so one switch shows or hides the flag at both levels.
    ''' </summary>
    Public bolCtrlShowNextYearFlag As Boolean = False '是否顯示下年度旗號
#Region "  Property  "
    ''' <summary>
    ''' Readable and writable despite its name. Page_Load reads the status before any event handler
    ''' runs, so the host must set it before this control's Load for posted edits to be kept.
    ''' </summary>
    Public Property SetWorkStatus() As String
        Get
            Return strWorkStatus
        End Get
        Set(ByVal value As String)
            strWorkStatus = value
        End Set
    End Property
    ''' <summary>
    ''' These write-only setters only store values in fields. Nothing is queried until Page_Load,
    ''' Page_PreRender, AddData or EditData reads them, so they should be set before those run.
    ''' </summary>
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
    Public WriteOnly Property SetDefAcmNo() As Integer
        Set(ByVal value As Integer)
            intCtrlAcmNo = value
        End Set
    End Property
    Public WriteOnly Property SetDefAcmNo1() As Integer
        Set(ByVal value As Integer)
            intCtrlAcmNo1 = value
        End Set
    End Property
    Public WriteOnly Property SetDefAcmNoPrv() As Integer
        Set(ByVal value As Integer)
            intCtrlAcmNoPrv = value
        End Set
    End Property
    Public WriteOnly Property SetBgtDep() As String
        Set(ByVal value As String)
            strCtrlBgtDepNo = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the selected value of DDLBgtDep when FindControl finds it. Otherwise it returns the
    ''' tooltip of the first voucher's TBdgAcvBgtDepName, which BindGrid2Data fills with
    ''' acvBgtDepCode. If that box is missing it returns "". With no list and no grid rows, the
    ''' Object local was never assigned and the result is Nothing.
    ''' </summary>
    Public ReadOnly Property GetBgtDep() As Object

        Get
            Dim retVal As Object
            Dim objDDL As DropDownList
            'TBdgAcvBgtDepName
            objDDL = DirectCast(Me.FindControl("DDLBgtDep"), System.Web.UI.WebControls.DropDownList)
            If Not objDDL Is Nothing Then
                retVal = objDDL.SelectedValue
            Else
                If Me.DataGrid2.Items.Count > 0 Then
                    Dim objTB As TextBox
                    objTB = DirectCast(Me.DataGrid2.Items(0).FindControl("TBdgAcvBgtDepName"), System.Web.UI.WebControls.TextBox)
                    If Not objTB Is Nothing Then
                        retVal = objTB.ToolTip
                    Else
                        retVal = ""
                    End If
                Else

                End If
            End If

            Return retVal

        End Get
    End Property

    ''' <summary>
    ''' Sums the detail line amounts across all vouchers, leaving out lines ticked in CBDel. For
    ''' example, "1,250" and "300" give 1550.
    ''' </summary>
    Public ReadOnly Property GetAllActVisaMoney() As Double

        Get
            Dim i, iL2 As Integer
            Dim totalAmount As Double
            totalAmount = 0
            Dim objDL1 As DataList
            Dim objTB, objTB2 As TextBox
            With Me.DataGrid2
                For i = 0 To .Items.Count - 1
                    objDL1 = DirectCast(Me.DataGrid2.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList)
                    If Not objDL1 Is Nothing Then

                        For iL2 = 0 To objDL1.Items.Count - 1
                            objTB = DirectCast(objDL1.Items(iL2).FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox)
                            ' The DirectCast to CheckBox assumes every line template holds CBDel.
                            ' Lines whose amount box is missing add nothing.
                            If Not objTB Is Nothing AndAlso Not DirectCast(objDL1.Items(iL2).FindControl("CBDel"), CheckBox).Checked Then
                                ' Val reads only the leading number once the commas are removed.
                                ' An empty box adds 0, and text that does not start with a digit
                                ' also adds 0.
                                totalAmount = totalAmount + Val(Replace(objTB.Text, ",", ""))
                            End If
                        Next
                    End If

                Next
            End With

            Return totalAmount

        End Get
    End Property

#End Region


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim msg_da As System.Data.SqlClient.SqlDataAdapter

        ' Each request creates a new control instance, so both tables start as Nothing here. The
        ' extra " And 1=2 " argument sets these calls apart from the ones in PreRender and
        ' AddData. In add or edit mode only the column layout matters, because the Save methods
        ' clear the tables and refill them from the posted controls.
        If objGrid2DT Is Nothing Then objGrid2DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, intCtrlAcmWordNum, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, " And 1=2 ", Nothing, 31, Nothing, Nothing, Nothing)
        If objList1DT Is Nothing Then objList1DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, Nothing, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, " And 1=2 ", Nothing, 32, Nothing, Nothing, Nothing)

        ' Rebuilds the tables from what the user posted before any event handler such as
        ' BtnSplit_Click or SaveData runs. Those handlers then work on current values, and
        ' PreRender can bind them back without a database read.
        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
            SaveGrid2Data()
            SaveList1Data()
        End If


    End Sub

    ''' <summary>
    ''' Shared event, so a handler attached to it is raised by every instance of this control. It
    ''' takes no arguments, and its only effect here is timing: it runs just before PreRender's
    ''' queries read the fields.
    ''' </summary>
    Public Shared Event GetCurrentAcmNo1Val() '2014/2/10
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Outside add and edit the tables are read fresh. The GetCurrentAcmNo1Val handlers run
        ' first, so any change they make to the fields reaches these two queries.
        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
            '2014/2/10 add
            RaiseEvent GetCurrentAcmNo1Val()
            objGrid2DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, intCtrlAcmWordNum, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 31, Nothing, Nothing, Nothing)
            objList1DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, Nothing, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 32, Nothing, Nothing, Nothing)
        End If
        ' The order matters. The grid must be bound first because LoadList1Data walks
        ' DataGrid2.Items to bind each nested DataList. BindList1Data then reads header text boxes
        ' filled by BindGrid2Data as fallbacks for empty line values.
        LoadGrid2Data()
        BindGrid2Data()
        LoadList1Data()
        BindList1Data()

        ' Runs last so it sees TBdgAcvMoney as BindGrid2Data formatted it.
        CheckBtnFun()

    End Sub

    Private Sub LoadDDLData(Optional ByVal parDepCode As String = Nothing)
        Dim objDT, objDT1 As DataTable
        Dim objDDL As DropDownList
        Dim strW As String
        ' With flag "2" every department valid today is offered. The selection uses parDepCode
        ' when one is given and strCtrlBgtDepNo otherwise; FindIdx is given the code and the list
        ' items.
        If strCtrlModFlag = "2" Then
            objDDL = DDLBgtDep
            objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today, 0, False, Nothing, Nothing)
            ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
            DDLBgtDep = objDDL

            If Not parDepCode = "" Then
                DDLBgtDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLBgtDep.Items, parDepCode, False)
            Else
                DDLBgtDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLBgtDep.Items, strCtrlBgtDepNo, False)
            End If

        Else
            ' Any other flag loads only the department matching strCtrlBgtDepNo, and no selection
            ' is set here.
            objDDL = DDLBgtDep
            objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strCtrlBgtDepNo, Nothing, Date.Today, 0, False, Nothing, Nothing)
            ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
            DDLBgtDep = objDDL
        End If



    End Sub

    ''' <summary>
    ''' Shared event carrying three button flags. CheckBtnFun is the only raiser here, and it always
    ''' passes False for the second and third flags.
    ''' </summary>
    Public Shared Event SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean)

    Private Sub CheckBtnFun()
        Dim i As Integer
        Dim chkVisaMoneyLeft As Boolean = False
        Dim objTbVisaMoneyLeft As TextBox

        ' Stops at the first voucher whose amount box is neither "0" nor empty. The amount text is
        ' formatted with "#,0", so a zero amount shows as "0".
        For i = 0 To Me.DataGrid2.Items.Count - 1
            objTbVisaMoneyLeft = DirectCast(Me.DataGrid2.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox)

            If objTbVisaMoneyLeft.Text = "0" Or objTbVisaMoneyLeft.Text = "" Then
                chkVisaMoneyLeft = False

                '判斷GRID2裡面是否有預付金額，有的話解除「儲存」BUTTON
            Else
                chkVisaMoneyLeft = True
                Exit For
            End If

        Next
        ' The first flag is the inverse of the search result. For example, amounts "0" and ""
        ' raise (True, False, False), while "0" and "1,200" raise (False, False, False). An empty
        ' grid also raises True.
        RaiseEvent SetBtnStatusByVisaMoneyLeft(IIf(chkVisaMoneyLeft = True, False, True), False, False)
    End Sub

#Region "   請撥單主檔"

    Public Sub AddData()
        ' AddData does not set strWorkStatus. PreRender keeps the tables built here only when the
        ' host has set the status to "add"; otherwise it replaces them with a fresh database read.
        TxtClear()
        BtnAddStatus()
        LoadDDLData()
        ' Replaces both tables with a database read. AddListRow below then appends to objList1DT,
        ' and it walks DataGrid2.Items, so it relies on the grid still holding the rows bound on
        ' the previous request.
        objGrid2DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, intCtrlAcmWordNum, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 31, Nothing, Nothing, Nothing)
        objList1DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, Nothing, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 32, Nothing, Nothing, Nothing)
        '先自動加一筆
        AddListRow(1, -1, False)
    End Sub

    Public Sub EditData()
        ' Same as AddData except that the inputs are not cleared and no blank line is added, so
        ' the stored lines are edited as they are.
        BtnAddStatus()
        LoadDDLData()
        objGrid2DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, intCtrlAcmWordNum, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 31, Nothing, Nothing, Nothing)
        objList1DT = DB.BaseSql.DAT.BaseAct.GetAllVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, -1, intCtrlAcmNo1, -1, -1, -1, -1, Nothing, 0, Nothing, -1, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 0, 0, Nothing, Nothing, Nothing, 32, Nothing, Nothing, Nothing)
    End Sub

    Public Sub DeleteData(Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing)
        ' parSqlCm is not used. The transaction goes to UpdateDeleteData, which joins it when
        ' given and otherwise commits its own. The status is cleared so PreRender reloads the
        ' now-empty data read-only.
        UpdateDeleteData(parTrans)
        strWorkStatus = ""
    End Sub

    Public Sub SaveData(Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing)

        Dim parResult As String
        ' Page_Load already rebuilt the tables, but they are rebuilt again here so the values
        ' validated and written are those the controls hold at this point.
        SaveGrid2Data()
        SaveList1Data()
        ' Validation runs on the controls, not the tables. It returns "OK" or a message text.
        parResult = CheckAllInputData()

        If parResult = "OK" Then

            If strWorkStatus = "add" Then
                Dim parDpnRst As String
                parDpnRst = UpdateAddData(parTrans)
                ' Only a "Y" moves the status to "save", which makes PreRender reload from the
                ' database. On "N" the status stays "add" or "edit", so the user keeps the entered
                ' values.
                If parDpnRst = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If

            ElseIf strWorkStatus = "edit" Then
                Dim parDpnRst As String
                parDpnRst = UpdateEditData(parTrans)
                If parDpnRst = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If

            End If

        Else
            ' Any message other than "OK" is thrown as a plain Exception with that text, and
            ' nothing is written.
            Throw New Exception(parResult)
        End If
    End Sub

    Public Sub CancelData()
        BtnSaveStatus()
        ' "cancel" is neither "add" nor "edit", so PreRender discards the posted edits and reloads
        ' from the database.
        strWorkStatus = "cancel"
    End Sub

    Public Sub BtnAddStatus()

    End Sub

    Public Sub BtnSaveStatus()

    End Sub

    Public Sub TxtClear()

    End Sub

#End Region

#Region "   請撥單主檔"

    Private Sub LoadGrid2Data()
        ' DataBind raises DataGrid2_ItemDataBound for each row, which adds the onclick script
        ' attribute to CBdgClose.
        Me.DataGrid2.DataSource = objGrid2DT
        Me.DataGrid2.DataBind()
    End Sub

    Private Sub BindGrid2Data()
        Dim i As Integer
        Dim strLBdgAcvNo As String
        Dim objTB As TextBox
        Dim objCB As CheckBox
        Dim DGItemQty As Integer
        Dim bolEnabled As Boolean = False
        With Me.DataGrid2
            ' Both the grid and the table must have rows. The loop then indexes objGrid2DT.Rows(i)
            ' by grid position, so the two counts are assumed to match.
            If .Items.Count > 0 Then
                If objGrid2DT.Rows.Count > 0 Then
                    For i = 0 To .Items.Count - 1
                        If Not DirectCast(Me.DataGrid2.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label) Is Nothing Then
                            ' Builds the voucher key, for example "5:12:3". LoadList1Data,
                            ' AddListRow, BindList1Data and both Save methods split this tooltip
                            ' on ":" to find the voucher's lines.
                            strLBdgAcvNo = objGrid2DT.Rows(i).Item("acmYear") & ":" & objGrid2DT.Rows(i).Item("acmNo") & ":" & objGrid2DT.Rows(i).Item("acvNo")
                            DirectCast(Me.DataGrid2.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label).ToolTip = strLBdgAcvNo
                        End If

                        ''2015/1/28 
                        objCB = DirectCast(.Items(i).FindControl("CBdgNextYearFlag"), System.Web.UI.WebControls.CheckBox)
                        If Not objCB Is Nothing Then
                            ' Appending "" turns DBNull into an empty string before Val, so a null
                            ' flag gives 0 and the box stays unticked. bolEnabled is never set to
                            ' True in this method, so every header control it touches is disabled.
                            objCB.Checked = IIf(Val(objGrid2DT.Rows(i).Item("acvNextYearFlag") & "") = 1, True, False)
                            objCB.Enabled = bolEnabled
                            objCB.Visible = bolCtrlShowNextYearFlag
                        End If
                        ''
                        objTB = DirectCast(.Items(i).FindControl("TBdgBgtYear"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Text = Val(objGrid2DT.Rows(i).Item("acvBgtYear") & "")
                            objTB.Enabled = bolEnabled
                        End If
                        objTB = DirectCast(.Items(i).FindControl("TBdgBgtMonth"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then

                            objTB.Text = Val(objGrid2DT.Rows(i).Item("acvBgtMonth") & "")
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgAccKindName
                        objTB = DirectCast(.Items(i).FindControl("TBdgAccKindName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            ' The header boxes follow one pattern: Text holds the display name and
                            ' ToolTip holds the code. SaveGrid2Data reads both back, and
                            ' BindList1Data uses the tooltip to preselect line dropdowns when a
                            ' line has no code of its own.
                            objTB.Text = objGrid2DT.Rows(i).Item("AccKindName") & ""
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvAccKind") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgBgtSourName
                        objTB = DirectCast(.Items(i).FindControl("TBdgBgtSourName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Text = objGrid2DT.Rows(i).Item("orgName") & ""
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvBgtSourceCode") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgAcvBgtDepName
                        objTB = DirectCast(.Items(i).FindControl("TBdgAcvBgtDepName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Text = objGrid2DT.Rows(i).Item("acvBgtDepName") & ""
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvBgtDepCode") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgBizName
                        objTB = DirectCast(.Items(i).FindControl("TBdgBizName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Text = objGrid2DT.Rows(i).Item("BizName") & ""
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvBizCode") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgPalnName
                        objTB = DirectCast(.Items(i).FindControl("TBdgPalnName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            ' The ShowCodeStyle app setting is read once per session and cached in
                            ' Session("_ShowCodeStyle"). With "1" the plan's alias number is shown
                            ' before its name; otherwise the plan code is shown.
                            If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""

                            If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                objTB.Text = objGrid2DT.Rows(i).Item("plnAliasNo") & " " & objGrid2DT.Rows(i).Item("PlanName") & ""
                            Else
                                objTB.Text = objGrid2DT.Rows(i).Item("acvPlanCode") & " " & objGrid2DT.Rows(i).Item("PlanName") & ""
                            End If

                            ' The tooltip "outlay year:plan code", e.g. "5:P01", is split by
                            ' SaveGrid2Data and by BindList1Data to get the outlay year and plan
                            ' for the outlay lookup.
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvPlanCode") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgOulName
                        objTB = DirectCast(.Items(i).FindControl("TBdgOulName"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            '2016/2/2
                            objTB.Text = objGrid2DT.Rows(i).Item("acvOutlayCode") & " " & objGrid2DT.Rows(i).Item("OulName") & ""
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvOutlayCode") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgAcvMoney
                        objTB = DirectCast(.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            ' In edit mode TotalPayThisTime is added back to VisaMoneyLeft, so 800
                            ' left and 200 paid this time show as "1,000". Other modes show only
                            ' VisaMoneyLeft.
                            If strWorkStatus = "edit" Then
                                objTB.Text = Format(Val(objGrid2DT.Rows(i).Item("VisaMoneyLeft") & "") + Val(objGrid2DT.Rows(i).Item("TotalPayThisTime") & ""), "#,0")
                            Else
                                objTB.Text = Format(Val(objGrid2DT.Rows(i).Item("VisaMoneyLeft") & ""), "#,0")
                            End If
                            objTB.Enabled = bolEnabled
                        End If
                        'TBdgAcvMemo
                        objTB = DirectCast(.Items(i).FindControl("TBdgAcvMemo"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Text = objGrid2DT.Rows(i).Item("acvMemo") & ""
                            objTB.Enabled = bolEnabled
                        End If
                        'CBdgPrePayFlag
                        objCB = DirectCast(.Items(i).FindControl("CBdgPrePayFlag"), System.Web.UI.WebControls.CheckBox)
                        If Not objTB Is Nothing Then
                            objCB.Checked = IIf(objGrid2DT.Rows(i).Item("acvPrePayFlag") & "" = "1", True, False)
                            objCB.Enabled = bolEnabled
                        End If
                        'TBdgInspect
                        objTB = DirectCast(.Items(i).FindControl("TBdgInspect"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.ToolTip = objGrid2DT.Rows(i).Item("inspect") & ""
                            objTB.Text = objGrid2DT.Rows(i).Item("inspectName") & ""
                            objTB.Enabled = bolEnabled

                        End If
                        'TBdgAdjustMoney
                        objTB = DirectCast(.Items(i).FindControl("TBdgAdjustMoney"), System.Web.UI.WebControls.TextBox)
                        If Not objTB Is Nothing Then
                            objTB.Enabled = bolEnabled
                        End If
                        'CBdgClose
                        objCB = DirectCast(.Items(i).FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox)
                        If Not objCB Is Nothing Then
                            objCB.Enabled = bolEnabled
                        End If
                        ' On the last row, and only outside add and edit, DDLBgtDep is replaced by
                        ' a single item built from that row's BgtDepName and acmBgtUnitNo. A
                        ' read-only form therefore shows the stored department without loading the
                        ' full list.
                        If i = .Items.Count - 1 Then
                            If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
                                Me.DDLBgtDep.Items.Clear()

                                Dim objLI As New System.Web.UI.WebControls.ListItem
                                objLI.Text = objGrid2DT.Rows(i).Item("BgtDepName") & ""
                                objLI.Value = objGrid2DT.Rows(i).Item("acmBgtUnitNo") & ""
                                Me.DDLBgtDep.Items.Add(objLI)
                            Else

                            End If


                        End If
                    Next
                Else

                End If

            Else

            End If
        End With
    End Sub

    Public Sub SaveGrid2Data()
        Dim i As Integer
        Dim a() As String
        Dim objDR As DataRow
        Dim objTB As TextBox
        Dim objChk As CheckBox
        Dim strVaulDep As String
        Dim dblVisaMoneyLeft As Double = 0
        Dim dblAdjustMoney As Double = 0
        Dim dblAllVisaMoneyLeft As Double = 0
        ' Clear removes the rows but keeps the columns, so NewRow below still has the full layout
        ' read earlier.
        objGrid2DT.Clear()
        With Me.DataGrid2
            For i = 0 To .Items.Count - 1
                objDR = objGrid2DT.NewRow
                ' Reverses BindGrid2Data: each tooltip or text is split back into the columns it
                ' came from, one new row per grid item in grid order.
                If Not DirectCast(Me.DataGrid2.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label) Is Nothing Then
                    a = DirectCast(Me.DataGrid2.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label).ToolTip.Split(":")
                    objDR("acmYear") = a(0)
                    objDR("acmNo") = a(1)
                    objDR("acvNo") = a(2)
                End If
                objChk = DirectCast(.Items(i).FindControl("CBdgNextYearFlag"), System.Web.UI.WebControls.CheckBox)
                If Not objChk Is Nothing Then
                    objDR("acvNextYearFlag") = IIf(objChk.Checked, "1", "0")
                End If
                'TBdgBgtYear()
                objTB = DirectCast(.Items(i).FindControl("TBdgBgtYear"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    objDR("acvBgtYear") = objTB.Text
                End If
                objTB = DirectCast(.Items(i).FindControl("TBdgBgtMonth"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    objDR("acvBgtMonth") = objTB.Text
                End If
                'TBdgAccKindName
                objTB = DirectCast(.Items(i).FindControl("TBdgAccKindName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    objDR("acvAccKind") = objTB.ToolTip
                    objDR("AccKindName") = objTB.Text
                End If
                'TBdgBgtSourName
                objTB = DirectCast(.Items(i).FindControl("TBdgBgtSourName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    objDR("acvBgtSourceCode") = objTB.ToolTip
                    objDR("orgName") = objTB.Text
                End If
                'TBdgAcvBgtDepName
                objTB = DirectCast(.Items(i).FindControl("TBdgAcvBgtDepName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    objDR("acvBgtDepName") = objTB.Text
                    objDR("acvBgtDepCode") = objTB.ToolTip
                End If
                'TBdgBizName
                objTB = DirectCast(.Items(i).FindControl("TBdgBizName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    ' Tooltips like "5:B02" are split into outlay year 5 and code "B02". A tooltip
                    ' without ":" is stored whole as the code. acvOutlayYear is written by the
                    ' business, plan and outlay blocks in turn, so the last one found wins.
                    If objTB.ToolTip.IndexOf(":") > 0 Then
                        objDR("acvOutlayYear") = objTB.ToolTip.Split(":")(0)
                        objDR("acvBizCode") = objTB.ToolTip.Split(":")(1)
                    Else
                        objDR("acvBizCode") = objTB.ToolTip
                    End If

                    objDR("BizName") = objTB.Text
                End If
                'TBdgPalnName
                objTB = DirectCast(.Items(i).FindControl("TBdgPalnName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then
                    If objTB.ToolTip.IndexOf(":") > 0 Then
                        objDR("acvOutlayYear") = objTB.ToolTip.Split(":")(0)
                        objDR("acvPlanCode") = objTB.ToolTip.Split(":")(1)
                    Else
                        objDR("acvPlanCode") = objTB.ToolTip
                    End If
                    If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""

                    ' With style "1" the text "P01 Road" gives alias "P01" and name "Road". Only
                    ' the second space-separated token is kept as the name, and text with no space
                    ' after its first character is kept whole as PlanName.
                    If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                        If objTB.Text.IndexOf(" ") > 0 Then
                            Dim strTmpAry() As String = objTB.Text.Split(" ")
                            objDR("PlanName") = strTmpAry(1)
                            objDR("plnAliasNo") = strTmpAry(0)
                        Else
                            objDR("PlanName") = objTB.Text
                        End If
                    Else
                        ' Other styles store only the second space-separated token of "code name"
                        ' as PlanName.
                        objDR("PlanName") = objTB.Text.Split(" ")(1)
                    End If

                End If
                'TBdgOulName
                objTB = DirectCast(.Items(i).FindControl("TBdgOulName"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then

                    If objTB.ToolTip.IndexOf(":") > 0 Then
                        objDR("acvOutlayYear") = objTB.ToolTip.Split(":")(0)
                        objDR("acvOutlayCode") = objTB.ToolTip.Split(":")(1)
                    Else
                        objDR("acvOutlayCode") = objTB.ToolTip
                    End If

                    ' The outlay box text is "code name" as built in BindGrid2Data, so the second
                    ' token becomes OulName.
                    objDR("OulName") = objTB.Text.Split(" ")(1)
                End If
                'TBdgAcvMoney

                objTB = DirectCast(.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox)
                ' Commas from the "#,0" display are removed before Val, so "1,250" is stored as
                ' 1250.
                If Not objTB Is Nothing Then objDR("VisaMoneyLeft") = Val(Replace(objTB.Text, ",", ""))
                'TBdgAcvMemo
                objTB = DirectCast(.Items(i).FindControl("TBdgAcvMemo"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then objDR("acvMemo") = objTB.Text
                'CBdgPrePayFlag
                objChk = DirectCast(.Items(i).FindControl("CBdgPrePayFlag"), System.Web.UI.WebControls.CheckBox)
                If Not objTB Is Nothing Then objDR("acvPrePayFlag") = IIf(objChk.Checked, "1", "0")
                'TBdgInspect
                objTB = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(Me.DataGrid2.Items(i), "TBdgInspect"), System.Web.UI.WebControls.TextBox)
                objDR("inspect") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objTB)
                objDR("inspectName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objTB)
                ' Every row gets the department now selected in DDLBgtDep. BindGrid2Data later
                ' reads these two columns from the last row to rebuild the read-only department
                ' list.
                objDR("BgtDepName") = DDLBgtDep.SelectedItem.Text
                objDR("acmBgtUnitNo") = DDLBgtDep.SelectedValue
                objGrid2DT.Rows.Add(objDR)
            Next

        End With
    End Sub
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        ' Adds client script to each close checkbox, with the grid row index as the second
        ' argument. Rows without CBdgClose are skipped.
        If Not DirectCast(e.Item.FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox) Is Nothing Then
            DirectCast(e.Item.FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox).Attributes.Add("onclick", "GetAutoAdjMoney(this," & e.Item.ItemIndex & ");")
        End If

    End Sub

    Protected Sub DataGrid2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

#End Region

#Region "   請撥單明細"

    Private Sub LoadList1Data()
        Dim i As Integer
        With Me.DataGrid2
            Dim a() As String
            Dim objLb As Label
            Dim objDT As DataTable

            ' Binds each voucher's DataList to its slice of objList1DT. DefaultView is shared, so
            ' the filter is set and the list bound before moving on to the next voucher.
            For i = 0 To .Items.Count - 1
                objLb = DirectCast(.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label)
                If Not objLb Is Nothing Then
                    a = objLb.ToolTip.Split(":")
                    ' The filter also matches acmNo1 against intCtrlAcmNo1, so lines of other
                    ' AcmNo1 values under the same voucher are not shown. BindList1Data must apply
                    ' the same filter so that DefaultView(iL2) lines up with list item iL2.
                    objList1DT.DefaultView.RowFilter = " acmYear =" & a(0) & " And acmNo=" & a(1) & " And acvNo=" & a(2) & "And acmNo1= " & intCtrlAcmNo1
                    DirectCast(.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList).DataSource = objList1DT.DefaultView
                    DirectCast(.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList).DataBind()
                End If

            Next

        End With
    End Sub

    ''' <summary>
    ''' Appends parQty new lines to objList1DT. With parIndex -1, a line is added under every
    ''' voucher whose amount box is positive. With parIndex set, the first voucher with a positive
    ''' amount switches the loop to row parIndex, adds there, and ends. parCopyFlag copies the
    ''' voucher amount into the new line; otherwise the amount is 0.
    ''' </summary>
    Private Sub AddListRow(Optional ByVal parQty As Integer = 1, Optional ByVal parIndex As Integer = -1, Optional ByVal parCopyFlag As Boolean = False)
        Dim objDR As DataRow
        Dim i, iL2 As Integer
        Dim a() As String
        Dim yy, mm, ss As Integer
        Dim objLb As Label
        Dim X, Y, Z As Integer
        Dim objTB As TextBox
        Dim objCB As CheckBox
        Dim bgtForNextYearFlag As String


        With Me.DataGrid2
            For i = 0 To .Items.Count - 1

                objTB = DirectCast(.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox)
                objCB = DirectCast(.Items(i).FindControl("CBdgAcvNextYearFlag"), System.Web.UI.WebControls.CheckBox)
                ' A grid row without CBdgAcvNextYearFlag gives the new lines flag "0".
                If Not objCB Is Nothing Then
                    bgtForNextYearFlag = IIf(objCB.Checked, "1", "0")
                Else
                    bgtForNextYearFlag = "0"
                End If
                ' A voucher with an empty or zero amount gets no new line.
                If Not objTB Is Nothing AndAlso Val(objTB.Text) > 0 Then '有金額時才新增，且先判斷，沒有金額不得新增
                    If parIndex > -1 Then i = parIndex
                    objLb = DirectCast(.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label)
                    If Not objLb Is Nothing Then
                        a = objLb.ToolTip.Split(":")
                        yy = CInt(a(0))
                        mm = CInt(a(1))
                        ss = CInt(a(2))
                        For Z = 1 To parQty

                            ' The new row copies the voucher key, the current intCtrlAcmNo1, and
                            ' the prepay flag, inspector and memo from the grid row, so it starts
                            ' out matching its voucher.
                            objDR = objList1DT.NewRow()
                            objDR("acvNextYearFlag") = bgtForNextYearFlag
                            objDR("acmYear") = a(0)
                            objDR("acmNo") = a(1)
                            objDR("acvNo") = a(2)
                            objDR("acmNo1") = intCtrlAcmNo1
                            ' This filter leaves out acmNo1 on purpose, so acvNo1 counts every
                            ' line of the voucher across all AcmNo1 values.
                            objList1DT.DefaultView.RowFilter = " acmYear =" & a(0) & " And acmNo=" & a(1) & " And acvNo=" & a(2)
                            ' With two lines already present and parQty 2, the new lines get 3 and
                            ' 4. Each row is added before the next count, and the view reflects
                            ' added rows.
                            objDR("acvNo1") = CInt(objList1DT.DefaultView.Count) + 1
                            If parCopyFlag Then
                                objDR("acvMoney") = Val(Replace(objTB.Text, ",", ""))
                            Else
                                objDR("acvMoney") = 0
                            End If
                            objCB = DirectCast(.Items(i).FindControl("CBdgPrePayFlag"), System.Web.UI.WebControls.CheckBox)

                            objDR("acvPrePayFlag") = IIf(objCB.Checked, "1", "0")

                            objTB = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(Me.DataGrid2.Items(i), "TBdgInspect"), System.Web.UI.WebControls.TextBox)
                            objDR("inspect") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objTB)
                            objDR("inspectName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objTB)

                            objDR("acvMemo") = DirectCast(.Items(i).FindControl("TBdgAcvMemo"), System.Web.UI.WebControls.TextBox).Text

                            objList1DT.Rows.Add(objDR)
                        Next
                    End If
                    If parIndex > -1 Then
                        Exit For
                    End If
                End If

            Next
        End With

    End Sub

    Private Sub BindList1Data()
        Dim objTB As TextBox
        Dim objCB As CheckBox
        Dim objBtn As System.Web.UI.HtmlControls.HtmlInputButton
        Dim a() As String
        Dim i, iL2 As Integer
        Dim objDL As DataList
        Dim objDT, objportList1, objPlanList1 As DataTable
        Dim objDDL As DropDownList

        Dim dblVisaAmount As Double = 0
        Dim dblVisaAcvMoney As Double = 0
        Dim objLi As System.Web.UI.WebControls.ListItem
        Dim objLb As Label
        Dim bolEnabled As Boolean
        ' Stop date derived from the default year and month. It limits the department, business,
        ' plan and outlay lookups below.
        Dim vStopDate As String = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        Dim strCtrlOulTerms As String

        ' The OulTerms app setting is passed unchanged as an extra condition to the outlay lookup.
        strCtrlOulTerms = System.Configuration.ConfigurationManager.AppSettings("OulTerms") '拉預算科目的說明欄代碼
        ' Lines are editable only in add and edit mode. The second check below repeats this and
        ' also prepares the caches.
        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
            bolEnabled = False
        Else
            bolEnabled = True
        End If

        Dim objDL1OulSL, objDL1PlanSL As SortedList
        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then  '2014/8/11
            bolEnabled = True
            ' The lookup caches live in ViewState, so they survive postbacks while the user edits.
            ' They are created only in add or edit mode; read-only binding never touches them.
            If Me.ViewState("objOulSL") Is Nothing Then Me.ViewState("objOulSL") = New SortedList
            objDL1OulSL = DirectCast(Me.ViewState("objOulSL"), SortedList)
            If Me.ViewState("objPlanSL") Is Nothing Then Me.ViewState("objPlanSL") = New SortedList
            objDL1PlanSL = DirectCast(Me.ViewState("objPlanSL"), SortedList)

        Else
            bolEnabled = False
        End If


        Dim objDepDT, objAuditDT As DataTable
        Dim strPlanCateCode, strPlanNo, strOutlayYear As String, strOutlayCode As String, strDepCode As String
        ' The department and inspector tables are loaded once per call and shared by every line,
        ' instead of being queried inside the loop.
        If bolEnabled Then
            ' Appending "" makes a Nothing flag compare as empty, so only "2" loads every
            ' department.
            If strCtrlModFlag & "" = "2" Then
                objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, vStopDate, 0, False, Nothing, Nothing)
            Else
                objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strCtrlBgtDepNo, Nothing, vStopDate, 0, False, Nothing, Nothing)
            End If

            objAuditDT = DB.BasicData.DAT.DAL.CodLocalAuditName.GetSelectDTForDDL(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If


        With Me.DataGrid2
            ' For each voucher, the amount, its line filter and its DataList are gathered first,
            ' and then each line's controls are filled from the filtered view.
            For i = 0 To .Items.Count - 1
                objTB = DirectCast(.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox)
                If Not objTB Is Nothing Then dblVisaAmount = Val(Replace(objTB.Text, ",", ""))
                dblVisaAcvMoney = 0
                objLb = DirectCast(.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label)
                If Not objLb Is Nothing Then
                    a = objLb.ToolTip.Split(":")

                    ' Must match the filter used in LoadList1Data. Otherwise DefaultView(iL2)
                    ' would read a different row than the one the list item was bound to.
                    objList1DT.DefaultView.RowFilter = " acmYear =" & a(0) & " And acmNo=" & a(1) & " And acvNo=" & a(2) & " And acmNo1=" & intCtrlAcmNo1
                    objDL = DirectCast(.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList)
                End If

                If Not objDL Is Nothing Then


                    '2015/4/23
                    strPlanCateCode = ""
                    ' Reset for each voucher. strDepCode starts as the page-level department and
                    ' is replaced by the line's own department below. It then drives the business,
                    ' plan and outlay lookups that follow.
                    strPlanNo = "" '原計畫編號
                    strOutlayYear = CStr(0)
                    strOutlayCode = "" '原支用標的
                    strDepCode = ""  '原用途別代號

                    objDDL = DirectCast(Me.FindControl("DDLBgtDep"), System.Web.UI.WebControls.DropDownList)
                    If Not objDDL Is Nothing Then strDepCode = objDDL.SelectedValue


                    With objDL
                        For iL2 = 0 To .Items.Count - 1

                            ' The tooltip "acmNo1:acvNo1" identifies the line within its voucher.
                            If Not DirectCast(.Items(iL2).FindControl("LBdlNo"), System.Web.UI.WebControls.Label) Is Nothing Then
                                DirectCast(.Items(iL2).FindControl("LBdlNo"), System.Web.UI.WebControls.Label).ToolTip = objList1DT.DefaultView(iL2).Item("acmNo1") & ":" & objList1DT.DefaultView(iL2).Item("acvNo1")
                            End If

                            ' The next-year box is never editable at line level. When the line's
                            ' flag is DBNull it copies the header checkbox; otherwise it is set
                            ' from the voucher row's acvNextYearFlag.
                            objCB = DirectCast(.Items(iL2).FindControl("CBdlNextYearFlag"), System.Web.UI.WebControls.CheckBox)
                            If Not objCB Is Nothing Then
                                objCB.Enabled = False
                                If IsDBNull(objList1DT.DefaultView(iL2).Item("acvNextYearFlag")) Then
                                    objCB.Checked = DirectCast(DataGrid2.Items(i).FindControl("CBdgNextYearFlag"), System.Web.UI.WebControls.CheckBox).Checked
                                    IIf(Val(objGrid2DT.Rows(i).Item("acvNextYearFlag") & "") = 1, True, False) '是否為再簽下年度用款款項
                                Else
                                    objCB.Checked = IIf(Val(objGrid2DT.Rows(i).Item("acvNextYearFlag") & "") = 1, True, False) '是否為再簽下年度用款款項
                                End If
                                objCB.Visible = bolCtrlShowNextYearFlag

                            End If

                            ' An empty year or month on the line falls back to the voucher's
                            ' header box, so a new line starts with the voucher's budget period.
                            objTB = DirectCast(.Items(iL2).FindControl("TBdlYear"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                objTB.Enabled = bolEnabled
                                If objList1DT.DefaultView(iL2).Item("acvBgtYear") & "" = "" Then
                                    objTB.Text = DirectCast(DataGrid2.Items(i).FindControl("TBdgBgtYear"), System.Web.UI.WebControls.TextBox).Text
                                Else
                                    objTB.Text = objList1DT.DefaultView(iL2).Item("acvBgtYear") & ""
                                End If
                            End If
                            objTB = DirectCast(.Items(iL2).FindControl("TBdlMonth"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                objTB.Enabled = bolEnabled
                                If objList1DT.DefaultView(iL2).Item("acvBgtMonth") & "" = "" Then
                                    objTB.Text = DirectCast(DataGrid2.Items(i).FindControl("TBdgBgtMonth"), System.Web.UI.WebControls.TextBox).Text
                                Else
                                    objTB.Text = objList1DT.DefaultView(iL2).Item("acvBgtMonth") & ""
                                End If
                            End If

                            ' Each line dropdown follows the same pattern. When editable, the full
                            ' list is loaded and the line's stored code is selected, or the header
                            ' tooltip code when the line has none. When read-only, the list
                            ' becomes one item carrying the stored or header text and code, so no
                            ' lookup table is queried.
                            objDDL = DirectCast(.Items(iL2).FindControl("DDLdlAccKind"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled

                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgAccKindName"), System.Web.UI.WebControls.TextBox)
                                If bolEnabled Then
                                    objDT = DB.BasicData.DAT.BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing)
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
                                    If objList1DT.DefaultView(iL2).Item("acvAccKind") & "" = "" Then
                                        If Not objTB Is Nothing Then objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objTB.ToolTip, False)
                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objList1DT.DefaultView(iL2).Item("acvAccKind") & "", False)
                                    End If
                                Else
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvAccKind") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objLi.Text = objTB.Text
                                            objLi.Value = objTB.ToolTip
                                        End If
                                    Else
                                        objLi.Text = objList1DT.DefaultView(iL2).Item("AccKindName") & ""
                                        objLi.Value = objList1DT.DefaultView(iL2).Item("acvAccKind") & ""
                                    End If
                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)
                                End If

                            End If

                            ' Same pattern for the budget source, with orgName as the read-only
                            ' text.
                            objDDL = DirectCast(.Items(iL2).FindControl("DDLdlBgtSour"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgBgtSourName"), System.Web.UI.WebControls.TextBox)

                                If bolEnabled Then
                                    objDT = DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, Nothing, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing)
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
                                    If objList1DT.DefaultView(iL2).Item("acvBgtSourceCode") & "" = "" Then
                                        If Not objTB Is Nothing Then objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objTB.ToolTip, False)
                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objList1DT.DefaultView(iL2).Item("acvBgtSourceCode") & "", False)
                                    End If
                                Else
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvBgtSourceCode") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objLi.Text = objTB.Text
                                            objLi.Value = objTB.ToolTip
                                        End If
                                    Else
                                        objLi.Text = objList1DT.DefaultView(iL2).Item("orgName") & ""
                                        objLi.Value = objList1DT.DefaultView(iL2).Item("acvBgtSourceCode") & ""
                                    End If
                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)

                                End If

                            End If
                            'DDLdlAcvBgtDepName
                            objDDL = DirectCast(.Items(iL2).FindControl("DDLdlAcvBgtDepName"), System.Web.UI.WebControls.DropDownList)
                            ' Same pattern for the department, except every branch also records
                            ' the chosen code in strDepCode, which filters the business and plan
                            ' lookups below.
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgAcvBgtDepName"), System.Web.UI.WebControls.TextBox)
                                If bolEnabled Then
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objDepDT, Nothing, Nothing, False, True)
                                    If objList1DT.DefaultView(iL2).Item("acvBgtDepCode") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objTB.ToolTip & ""), False)
                                            strDepCode = objTB.ToolTip '2015/4/22
                                        End If
                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objList1DT.DefaultView(iL2).Item("acvBgtDepCode") & ""), False)
                                        strDepCode = CStr(objList1DT.DefaultView(iL2).Item("acvBgtDepCode") & "") '2015/4/22
                                    End If
                                Else
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvBgtDepCode") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objLi.Text = objTB.Text
                                            objLi.Value = objTB.ToolTip
                                        End If
                                    Else
                                        objLi.Text = CStr(objList1DT.DefaultView(iL2).Item("acvBgtDepName") & "")
                                        objLi.Value = CStr(objList1DT.DefaultView(iL2).Item("acvBgtDepCode") & "")
                                    End If
                                    strDepCode = objLi.Value '2015/4/22
                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)

                                End If
                            Else
                                ' Without a department dropdown on the line, the voucher's
                                ' department tooltip still sets strDepCode.
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgAcvBgtDepName"), System.Web.UI.WebControls.TextBox)
                                If Not objTB Is Nothing Then strDepCode = objTB.ToolTip
                            End If

                            'DLLdlBizName
                            objDDL = DirectCast(.Items(iL2).FindControl("DLLdlBizName"), System.Web.UI.WebControls.DropDownList)
                            ' Business items carry values like "5:B02", so the stored line is
                            ' matched with acvOutlayYear:acvBizCode. The header tooltip uses the
                            ' same format.
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgBizName"), System.Web.UI.WebControls.TextBox)
                                If bolEnabled Then
                                    objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(Nothing, intCtrlDefYear, Nothing, strDepCode, vStopDate)
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)

                                    If objList1DT.DefaultView(iL2).Item("acvBizCode") & "" = "" Then
                                        If Not objTB Is Nothing Then objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objTB.ToolTip, False)
                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvBizCode"), False)
                                    End If
                                Else
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvBizCode") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objLi.Text = objTB.Text
                                            objLi.Value = objTB.ToolTip
                                        End If
                                    Else
                                        objLi.Text = objList1DT.DefaultView(iL2).Item("BizName") & ""
                                        objLi.Value = objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvBizCode") & ""
                                    End If
                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)

                                End If
                            End If

                            'DDLdlPlanName
                            objDDL = DirectCast(.Items(iL2).FindControl("DDLdlPlanName"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled

                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgPalnName"), System.Web.UI.WebControls.TextBox)
                                If bolEnabled Then

                                    ' The header plan tooltip must split into exactly two parts
                                    ' (UBound 1), as in "5:P01". Otherwise strOutlayYear stays "0"
                                    ' and strPlanNo stays "".
                                    If Not objTB Is Nothing Then
                                        If objTB.ToolTip <> "" Then
                                            a = objTB.ToolTip.Split(":")

                                            If UBound(a) = 1 Then
                                                strOutlayYear = CStr(Val(a(0)))
                                                strPlanNo = CStr(a(1))
                                            End If
                                        End If

                                    End If

                                    ' The plan cache is keyed "PlanDT_" plus the department. When
                                    ' no table is stored under that key, the whole plan cache is
                                    ' cleared and the plans are queried for the outlay year and
                                    ' department.
                                    If objDL1PlanSL("PlanDT_" & strDepCode) Is Nothing Then
                                        objDL1PlanSL.Clear()
                                        objPlanList1 = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, CInt(strOutlayYear), strDepCode, strOutlayYear, vStopDate, Nothing, ":", False, 1, " A.plnCategory Like '%_2' ", Nothing, False, False)

                                    Else
                                        objPlanList1 = objDL1PlanSL("PlanDT_" & strDepCode)

                                    End If

                                    ' A "......" item is placed first, ahead of the plans.
                                    ToolsFun.WebDDListFun.SetItems(objDDL, objPlanList1, "......", Nothing, False, True)
                                    If objList1DT.DefaultView(iL2).Item("acvPlanCode") & "" = "" Then
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objTB.ToolTip), False)


                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvPlanCode") & ""), False)

                                    End If
                                    ' The selected "year:plan" value is split again, so the outlay
                                    ' lookup below uses the plan actually selected on the line.
                                    strPlanNo = objDDL.SelectedValue
                                    If strPlanNo.IndexOf(":") > 0 Then
                                        strOutlayYear = strPlanNo.Split(":")(0)
                                        strPlanNo = strPlanNo.Split(":")(1)
                                    End If
                                Else
                                    ' Read-only plans show alias or code before the name according
                                    ' to ShowCodeStyle, matching BindGrid2Data. The value is still
                                    ' split to set strOutlayYear and strPlanNo.
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvPlanCode") & "" = "" Then
                                        If Not objTB Is Nothing Then
                                            objLi.Text = objTB.Text
                                            objLi.Value = objTB.ToolTip
                                        End If
                                    Else
                                        If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""

                                        If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                            objLi.Text = objList1DT.DefaultView(iL2).Item("plnAliasNo") & " " & objList1DT.DefaultView(iL2).Item("PlanName") & ""
                                        Else
                                            objLi.Text = objList1DT.DefaultView(iL2).Item("acvPlanCode") & " " & objList1DT.DefaultView(iL2).Item("PlanName") & ""
                                        End If
                                        objLi.Value = objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvPlanCode") & ""
                                    End If
                                    strPlanNo = objLi.Value

                                    If strPlanNo.IndexOf(":") > 0 Then
                                        strOutlayYear = CStr(strPlanNo.Split(":")(0))
                                        strPlanNo = strPlanNo.Split(":")(1)
                                    End If

                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)
                                End If

                            Else
                                ' Without a plan dropdown, the header plan tooltip still sets
                                ' strPlanNo and strOutlayYear for the outlay block.
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgPalnName"), System.Web.UI.WebControls.TextBox)
                                If Not objTB Is Nothing Then
                                    strPlanNo = objTB.ToolTip
                                    If strPlanNo.IndexOf(":") > 0 Then
                                        strOutlayYear = CStr(strPlanNo.Split(":")(0))
                                        strPlanNo = strPlanNo.Split(":")(1)
                                    End If
                                End If
                            End If

                            'DDLdlAcvPlanOutlayName
                            objDDL = DirectCast(.Items(iL2).FindControl("DDLdlOulName"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDDL.Enabled = bolEnabled
                                If bolEnabled Then

                                    Dim OulYear As Integer = 0
                                    Dim OulCode As String = ""

                                    ' The outlay year and code set by the plan block are discarded
                                    ' here and taken from the voucher's outlay tooltip instead.
                                    ' OulYear and OulCode keep the same two parts for the cache
                                    ' key.
                                    strOutlayYear = CStr(0)
                                    strOutlayCode = ""


                                    '2015/04/28
                                    objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgOulName"), System.Web.UI.WebControls.TextBox)

                                    If Not objTB Is Nothing Then
                                        If objTB.ToolTip <> "" Then
                                            a = objTB.ToolTip.Split(":")

                                            If UBound(a) = 1 Then
                                                OulYear = CInt(Val(a(0)))
                                                OulCode = CStr(a(1))
                                                strOutlayYear = CStr(Val(a(0)))
                                                strOutlayCode = CStr(a(1))
                                            End If
                                        End If

                                    End If

                                    ' Outlay tables are cached per plan, department and header
                                    ' outlay code, e.g. "OutlayDT_P01_D1-C3".
                                    If objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode) Is Nothing Then

                                        ' Once the cache holds more than 10 tables, a new key is
                                        ' fetched but not stored. The cache can therefore grow to
                                        ' 11 entries: at 10 entries one more is added, and at 11
                                        ' nothing more is stored. ClearVSOutlayDT trims it.
                                        If objDL1OulSL.Count > 10 Then
                                            objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", CInt(strOutlayYear), strDepCode, strPlanNo, strOutlayCode & "%", vStopDate, Nothing, ":", False, 1, strCtrlOulTerms, Nothing, True)
                                            ToolsFun.WebDDListFun.SetItems(objDDL, objDT, "......", Nothing, False, True)
                                        Else
                                            ' The table is stored first and read back, so the
                                            ' dropdown is filled from the same table object held
                                            ' in the cache.
                                            objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode) = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", CInt(strOutlayYear), strDepCode, strPlanNo, strOutlayCode & "%", vStopDate, Nothing, ":", False, 1, strCtrlOulTerms, Nothing, True)
                                            objDT = DirectCast(objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode), System.Data.DataTable)
                                            ToolsFun.WebDDListFun.SetItems(objDDL, objDT, "......", Nothing, False, True)
                                            objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode) = objDT
                                        End If
                                    Else
                                        objDT = DirectCast(objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode), System.Data.DataTable)
                                        ToolsFun.WebDDListFun.SetItems(objDDL, objDT, "......", Nothing, False, True)
                                        objDL1OulSL("OutlayDT_" & strPlanNo & "_" & strDepCode & "-" & OulCode) = objDT
                                    End If


                                    ' The line's own year:outlay code is preferred. When the line
                                    ' has none, the header tooltip selects the voucher's outlay.
                                    If objList1DT.DefaultView(iL2).Item("acvOutlayCode") & "" <> "" Then
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvOutlayCode") & ""), False)
                                    Else
                                        objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, CStr(objTB.ToolTip), False)
                                    End If

                                Else
                                    ' Read-only lines show "code name" as the text and "year:code"
                                    ' as the value, the same format BindGrid2Data uses in the
                                    ' header.
                                    objLi = New System.Web.UI.WebControls.ListItem
                                    If objList1DT.DefaultView(iL2).Item("acvOutlayCode") & "" = "" Then
                                        objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgOulName"), System.Web.UI.WebControls.TextBox)
                                        objLi.Text = objTB.Text
                                        objLi.Value = objTB.ToolTip
                                    Else
                                        '2016/2/2
                                        objLi.Text = objList1DT.DefaultView(iL2).Item("acvOutlayCode") & " " & objList1DT.DefaultView(iL2).Item("OulName") & ""
                                        objLi.Value = objList1DT.DefaultView(iL2).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(iL2).Item("acvOutlayCode") & ""
                                    End If
                                    objDDL.Items.Clear()
                                    objDDL.Items.Add(objLi)

                                End If

                            End If

                            'TBdlAcvMoney
                            objTB = DirectCast(.Items(iL2).FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then

                                ' The sum comes from objList1DT, not from the text boxes, and
                                ' starts again for each voucher. At the last line it is compared
                                ' with the voucher amount. Equal sums, such as 1,000 against 600 +
                                ' 400, disable BtnSplit because nothing is left to split.
                                dblVisaAcvMoney = dblVisaAcvMoney + Val(objList1DT.DefaultView(iL2).Item("acvMoney") & "")

                                ' The split button is decided once per voucher, at the last line,
                                ' after every line amount has been summed.
                                If bolEnabled Then
                                    If iL2 = .Items.Count - 1 Then

                                        If dblVisaAmount = dblVisaAcvMoney Then
                                            DirectCast(DataGrid2.Items(i).FindControl("BtnSplit"), System.Web.UI.WebControls.Button).Enabled = False
                                        Else
                                            DirectCast(DataGrid2.Items(i).FindControl("BtnSplit"), System.Web.UI.WebControls.Button).Enabled = True
                                        End If

                                    End If

                                Else
                                    ' In read-only mode the split button is disabled whatever the
                                    ' totals.
                                    DirectCast(DataGrid2.Items(i).FindControl("BtnSplit"), System.Web.UI.WebControls.Button).Enabled = False
                                End If

                                ' The box always shows the stored amount with thousands grouping,
                                ' so 1250 shows as "1,250".
                                objTB.Text = Format(Val(objList1DT.DefaultView(iL2).Item("acvMoney") & ""), "#,0")
                                objTB.Enabled = bolEnabled

                            End If
                            'TBdlAcvMemo
                            objTB = DirectCast(.Items(iL2).FindControl("TBdlAcvMemo"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                objTB.Text = objList1DT.DefaultView(iL2).Item("acvMemo") & ""
                                objTB.Enabled = bolEnabled
                            End If
                            'CBdlPrePayFlag
                            objCB = DirectCast(.Items(iL2).FindControl("CBdlPrePayFlag"), System.Web.UI.WebControls.CheckBox)
                            If Not objCB Is Nothing Then
                                objCB.Checked = IIf(objList1DT.DefaultView(iL2).Item("acvPrePayFlag") & "" = "1", True, False)
                                objCB.Enabled = bolEnabled
                            End If

                            '2017/01/15
                            Dim tmpInspect As String = ""
                            Dim tmpInspectName As String = ""

                            ' A line with no inspector takes the voucher's. The same tooltip and
                            ' text then feed TBdlInspect, LBddlInspect and DDLdlInspect, so all
                            ' three show one value.
                            If objList1DT.DefaultView(iL2).Item("inspect") & "" = "" Then

                                objTB = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(Me.DataGrid2.Items(i), "TBdgInspect"), System.Web.UI.WebControls.TextBox)
                                tmpInspect = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objTB)
                                tmpInspectName = MyWebTools.ObjCtrlTool.GetCtrlVal(objTB)
                            Else
                                tmpInspect = objList1DT.DefaultView(iL2).Item("Inspect").ToString()
                                tmpInspectName = objList1DT.DefaultView(iL2).Item("InspectName").ToString()
                            End If

                            objTB = DirectCast(.Items(iL2).FindControl("TBdlInspect"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                objTB.ToolTip = tmpInspect
                                objTB.Text = tmpInspectName
                                objTB.Enabled = bolEnabled
                            End If

                            '2014/1/4>>>
                            objLb = DirectCast(.Items(iL2).FindControl("LBddlInspect"), System.Web.UI.WebControls.Label)
                            If Not objLb Is Nothing Then
                                objLb.ToolTip = tmpInspect
                                objLb.Text = tmpInspectName
                            End If
                            '<<<<<2014/1/4

                            'DDLdlInspect
                            objDDL = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(.Items(iL2), "DDLdlInspect"), System.Web.UI.WebControls.DropDownList)
                            ' objAuditDT is loaded only when editable. In read-only mode the list
                            ' is bound from Nothing, and SetDDLVal is given the line's inspector
                            ' value and name.
                            MyWebTools.DDLTools.BindData(objDDL, objAuditDT, Nothing, Nothing, False, False)
                            ' The selection is cleared before SetDDLVal, so no earlier selection
                            ' remains on the line.
                            objDDL.SelectedIndex = -1
                            MyWebTools.DDLTools.SetDDLVal(objDDL.Items, tmpInspect, tmpInspectName, -1)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objDDL, bolEnabled)

                            ' BtnRptDtl gets the line's full five-part key
                            ' acmYear:acmNo:acvNo:acmNo1:acvNo1 as a cssclass attribute, and it is
                            ' disabled when read-only.
                            objBtn = DirectCast(.Items(iL2).FindControl("BtnRptDtl"), System.Web.UI.HtmlControls.HtmlInputButton)
                            If Not objBtn Is Nothing Then
                                objBtn.Disabled = IIf(bolEnabled, False, True)
                                objBtn.Attributes.Add("cssclass", CStr(objList1DT.DefaultView(iL2).Item("acmYear") & ":" & objList1DT.DefaultView(iL2).Item("acmNo") & ":" & objList1DT.DefaultView(iL2).Item("acvNo") & ":" & objList1DT.DefaultView(iL2).Item("acmNo1") & ":" & objList1DT.DefaultView(iL2).Item("acvNo1")))
                            End If
                            ' The delete tick is editable only in add or edit mode. SaveList1Data
                            ' and the totals skip ticked lines.
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(.Items(iL2), "CBDel", bolEnabled)

                            '2014/3/22 調整金額與關閉上上方對應請撥單主檔
                            'TBdgAdjustMoney
                            objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgAdjustMoney"), System.Web.UI.WebControls.TextBox)
                            ' This is a header box, but it is set again for every line, so the
                            ' last line decides. Lines with adjustments 0, 0 and 150 leave "150".
                            ' A last line with 0 leaves it blank.
                            If Not objTB Is Nothing Then

                                objTB.Enabled = bolEnabled

                                ' Only positive adjustments are shown. Zero, DBNull and negative
                                ' values leave the box empty.
                                If Val(objList1DT.DefaultView(iL2).Item("acvAdjustMoney") & "") > 0 Then
                                    objTB.Text = Format(Val(objList1DT.DefaultView(iL2).Item("acvAdjustMoney") & ""), "#,0")
                                Else
                                    objTB.Text = ""
                                End If

                            End If


                            'CBdgClose
                            objCB = DirectCast(DataGrid2.Items(i).FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox)
                            ' The close box is also set by each line in turn, so the last line's
                            ' acvFinalKind decides. Its final date is kept in the tooltip so
                            ' SaveList1Data can store it again unchanged.
                            If Not objCB Is Nothing Then
                                objCB.Enabled = bolEnabled
                                If objList1DT.DefaultView(iL2).Item("acvFinalKind") & "" = "1" Then
                                    objCB.Checked = IIf(objList1DT.DefaultView(iL2).Item("acvFinalKind") & "" = "1", True, False)
                                    objCB.ToolTip = objList1DT.DefaultView(iL2).Item("acvFinalDate") & ""
                                Else
                                    objCB.Checked = False
                                    objCB.ToolTip = ""
                                End If

                            End If

                        Next iL2

                    End With

                End If

                ' A voucher with no lines has nothing to compare, so its split button simply
                ' follows editability and a first line can be added.
                If objDL.Items.Count = 0 Then
                    If Not DirectCast(DataGrid2.Items(i).FindControl("BtnSplit"), System.Web.UI.WebControls.Button) Is Nothing Then  'A級功能
                        DirectCast(DataGrid2.Items(i).FindControl("BtnSplit"), System.Web.UI.WebControls.Button).Enabled = bolEnabled
                    End If
                End If

            Next
        End With

    End Sub

    ''' <summary>
    ''' Rebuilds objList1DT from the posted DataLists, skipping lines ticked in CBDel. The
    ''' adjustment and close state of each voucher are attached to its last kept line.
    ''' </summary>
    Public Sub SaveList1Data()
        Dim i, iL2 As Integer
        Dim objDR As DataRow
        Dim objLb As Label
        Dim objTB As TextBox
        Dim objDDL As DropDownList
        Dim objCB As CheckBox
        Dim objDL As DataList
        Dim ary() As String
        Dim yy, mm, ss As Integer
        Dim x, y, z As Integer
        Dim vmArray() As String
        Dim dblTotalPay As Double = 0
        Dim strMarkDate As String
        Dim acvNextYearLastDate As Integer
        Dim acvNextYearLastYear As Integer
        Dim aryMarkDate() As String

        '保留請撥單資料
        objList1DT.Clear()

        ' The host fills strMarkDate through the ByRef argument. A value such as "5/10" gives year
        ' 5 and 10, while an empty value or one with no "/" gives 0 and 0. Parts that are not
        ' numbers make CInt throw.
        RaiseEvent GetAcmMarkDate(strMarkDate)
        If strMarkDate & "" = "" Then
            acvNextYearLastDate = 0
            acvNextYearLastYear = 0
        Else
            aryMarkDate = strMarkDate.Split("/")
            If Not UBound(aryMarkDate) < 1 Then
                acvNextYearLastYear = CInt(aryMarkDate(0))
                acvNextYearLastDate = CInt(aryMarkDate(1))
            Else
                acvNextYearLastDate = 0
                acvNextYearLastYear = 0
            End If
        End If

        ' Lines are saved voucher by voucher. dblTotalPay collects one voucher's kept amounts plus
        ' its adjustment for the close check.
        With Me.DataGrid2
            For i = 0 To .Items.Count - 1
                dblTotalPay = 0 '每筆請撥單主檔各自加總
                '請撥單主檔
                objLb = DirectCast(.Items(i).FindControl("LBdgAcvNo"), System.Web.UI.WebControls.Label)

                If Not objLb Is Nothing Then


                    ary = objLb.ToolTip.Split(":")
                    yy = CInt(ary(0))
                    mm = CInt(ary(1))
                    ss = CInt(ary(2))

                End If
                '請撥單明細

                objDL = DirectCast(.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList)
                If Not objDL Is Nothing Then
                    ' Finds the last line not ticked for deletion. With three lines and the third
                    ' ticked, intLastSave is 1. When every line is ticked it stays -1, so that
                    ' voucher's adjustment and close state are not stored.
                    Dim intLastSave As Integer = -1
                    For iL2 = 0 To objDL.Items.Count - 1
                        objCB = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(objDL.Items(iL2), "CBDel"), System.Web.UI.WebControls.CheckBox)
                        If objCB Is Nothing OrElse objCB.Checked = False Then intLastSave = iL2
                    Next
                    For iL2 = 0 To objDL.Items.Count - 1

                        Dim objCB2 As CheckBox
                        objCB2 = MyWebTools.ObjCtrlTool.FindCtrl(objDL.Items(iL2), "CBDel")


                        ' A line with no CBdl checkbox counts as kept.
                        If objCB2 Is Nothing OrElse (Not objCB2 Is Nothing AndAlso objCB2.Checked = False) Then '沒勾選要刪除的資料才儲存

                            objDR = objList1DT.NewRow()
                            objDR("acmYear") = ary(0)
                            objDR("acmNo") = ary(1)
                            objDR("acvNo") = ary(2)
                            objDR("acmNoPrv") = intCtrlAcmNoPrv
                            If Not DirectCast(objDL.Items(iL2).FindControl("LBdlNo"), System.Web.UI.WebControls.Label) Is Nothing Then

                                With objList1DT.DefaultView
                                    objDR("acmNo1") = intCtrlAcmNo1
                                    objDR("acvNo1") = CInt(iL2) + 1
                                End With
                            End If

                            objCB = DirectCast(objDL.Items(iL2).FindControl("CBdlNextYearFlag"), System.Web.UI.WebControls.CheckBox)
                            If Not objCB Is Nothing Then
                                objDR("acvNextYearFlag") = IIf(objCB.Checked, "1", "0")
                            End If

                            ' An empty year or month is stored as DBNull, so BindList1Data later
                            ' falls back to the voucher's header value.
                            If DirectCast(objDL.Items(iL2).FindControl("TBdlYear"), System.Web.UI.WebControls.TextBox).Text = "" Then
                                objDR("acvBgtYear") = DBNull.Value
                            Else
                                objDR("acvBgtYear") = DirectCast(objDL.Items(iL2).FindControl("TBdlYear"), System.Web.UI.WebControls.TextBox).Text
                            End If

                            If DirectCast(objDL.Items(iL2).FindControl("TBdlMonth"), System.Web.UI.WebControls.TextBox).Text = "" Then
                                objDR("acvBgtMonth") = DBNull.Value
                            Else
                                objDR("acvBgtMonth") = DirectCast(objDL.Items(iL2).FindControl("TBdlMonth"), System.Web.UI.WebControls.TextBox).Text
                            End If

                            'DDLdlAccKind
                            objDDL = DirectCast(objDL.Items(iL2).FindControl("DDLdlAccKind"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDR("acvAccKind") = objDDL.SelectedValue
                                objDR("AccKindName") = objDDL.SelectedItem.Text
                            End If

                            'DDLdlBgtSour
                            objDDL = DirectCast(objDL.Items(iL2).FindControl("DDLdlBgtSour"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDR("acvBgtSourceCode") = objDDL.SelectedValue
                                objDR("orgName") = objDDL.SelectedItem.Text

                            End If
                            'DLLdlBizName
                            objDDL = DirectCast(objDL.Items(iL2).FindControl("DLLdlBizName"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then

                                ' Dropdown values are "year:code". The business, plan and outlay
                                ' blocks each write acvOutlayYear in that order, so a selected
                                ' outlay sets the final year.
                                objDR("acvOutlayYear") = objDDL.SelectedValue.Split(":")(0)
                                objDR("acvBizCode") = objDDL.SelectedValue.Split(":")(1)
                                objDR("BizName") = objDDL.SelectedItem.Text
                            End If
                            'DDLdlPlanName
                            objDDL = DirectCast(objDL.Items(iL2).FindControl("DDLdlPlanName"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                objDR("acvOutlayYear") = objDDL.SelectedValue.Split(":")(0)
                                objDR("acvPlanCode") = objDDL.SelectedValue.Split(":")(1)

                                If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                                If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                    If objDDL.SelectedItem.Text.IndexOf(" ") > 0 Then
                                        Dim strTmpAry() As String = objDDL.SelectedItem.Text.Split(" ")
                                        objDR("PlanName") = strTmpAry(1)
                                        objDR("plnAliasNo") = strTmpAry(0)
                                    Else
                                        objDR("PlanName") = objDDL.SelectedItem.Text
                                    End If
                                Else
                                    objDR("PlanName") = objDDL.SelectedItem.Text
                                End If

                            End If

                            'DDLdlAcvPlanOutlayName
                            objDDL = DirectCast(objDL.Items(iL2).FindControl("DDLdlOulName"), System.Web.UI.WebControls.DropDownList)
                            If Not objDDL Is Nothing Then
                                ' An empty outlay selection, such as the "......" item, leaves the
                                ' outlay columns unset on this row.
                                If objDDL.SelectedValue <> "" Then
                                    objDR("acvOutlayYear") = objDDL.SelectedValue.Split(":")(0)
                                    objDR("acvOutlayCode") = objDDL.SelectedValue.Split(":")(1)
                                    objDR("OulName") = objDDL.SelectedItem.Text
                                End If

                            End If

                            'TBdlAcvMoney
                            objTB = DirectCast(objDL.Items(iL2).FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                ' A blank amount adds 0 to the total but is stored as DBNull.
                                ' UpdateAddData then skips the row unless it carries a positive
                                ' adjustment.
                                dblTotalPay = dblTotalPay + Val(Replace(objTB.Text, ",", ""))
                                If Trim(objTB.Text) = "" Then
                                    objDR("acvMoney") = DBNull.Value
                                Else
                                    objDR("acvMoney") = Val(Replace(objTB.Text, ",", ""))
                                End If
                            End If

                            'TBdlAcvMemo
                            objTB = DirectCast(objDL.Items(iL2).FindControl("TBdlAcvMemo"), System.Web.UI.WebControls.TextBox)
                            If Not objTB Is Nothing Then
                                objDR("acvMemo") = objTB.Text

                            End If
                            'CBdlPrePayFlag
                            objCB = DirectCast(objDL.Items(iL2).FindControl("CBdlPrePayFlag"), System.Web.UI.WebControls.CheckBox)
                            If Not objCB Is Nothing Then
                                objDR("acvPrePayFlag") = IIf(objCB.Checked, "1", "0")
                            End If
                            'DDLdlInspect
                            objDDL = DirectCast(MyWebTools.ObjCtrlTool.FindCtrl(objDL.Items(iL2), "DDLdlInspect"), System.Web.UI.WebControls.DropDownList)
                            objDR("inspect") = objDDL.SelectedValue
                            objDR("inspectName") = objDDL.SelectedItem.Text

                            '支用標的後一筆請撥單(要再算，但資料不入庫)
                            '2014/3/22 調整金額與關閉上上方對應請撥單主檔
                            If intLastSave = iL2 Then
                                'TBdgAdjustMoney
                                objTB = DirectCast(DataGrid2.Items(i).FindControl("TBdgAdjustMoney"), System.Web.UI.WebControls.TextBox)
                                ' The adjustment is added to the total and stored only on the last
                                ' kept line, so each voucher's adjustment is counted once.
                                If Not objTB Is Nothing Then
                                    dblTotalPay = dblTotalPay + Val(Replace(objTB.Text, ",", ""))
                                    objDR("acvAdjustMoney") = Val(Replace(objTB.Text, ",", ""))
                                End If

                                '20141002
                                'CBdgClose
                                objCB = DirectCast(DataGrid2.Items(i).FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox)
                                If Not objCB Is Nothing Then

                                    ' When the voucher amount equals the kept lines plus the
                                    ' adjustment, the close box is ticked automatically. For
                                    ' example, 1,000 against 700 + 300 with no adjustment is
                                    ' closed.
                                    If Val(Replace(DirectCast(DataGrid2.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox).Text, ",", "")) = dblTotalPay Then
                                        objCB.Checked = True
                                    End If

                                    If objCB.Checked Then
                                        objDR("acvFinalKind") = "1"
                                        ' A tooltip carrying an earlier final date keeps that
                                        ' date; otherwise the current time is used.
                                        objDR("acvFinalDate") = IIf(objCB.ToolTip = "", Date.Now, objCB.ToolTip)
                                    Else
                                        objDR("acvFinalKind") = "0"
                                        objDR("acvFinalDate") = DBNull.Value
                                    End If
                                End If

                            End If

                            ' Rows are added in voucher and list order, the order UpdateAddData
                            ' inserts them.
                            objList1DT.Rows.Add(objDR)
                        End If
                    Next
                Else

                End If
            Next
        End With
    End Sub

    Public Sub DataList1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        ' Double-clicking a line memo calls the client function fnCallPhraseDialog with the box's
        ' id.
        If Not DirectCast(e.Item.FindControl("TBdlAcvMemo"), System.Web.UI.WebControls.TextBox) Is Nothing Then
            DirectCast(e.Item.FindControl("TBdlAcvMemo"), System.Web.UI.WebControls.TextBox).Attributes.Add("ondblclick", "fnCallPhraseDialog(this.id);")
        End If
    End Sub

    Public Sub DataList1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        ' Each line's amount, number, outlay list and report button get a MyParentIndex attribute
        ' holding the index of the DataGridItem that contains the list. The rendered markup of
        ' every line thus carries its voucher row's index.
        If Not DirectCast(e.Item.FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox) Is Nothing Then
            DirectCast(e.Item.FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox).Attributes.Add("MyParentIndex", CStr(DirectCast(sender.NamingContainer, System.Web.UI.WebControls.DataGridItem).ItemIndex))
        End If
        If Not DirectCast(e.Item.FindControl("LBdlNo"), System.Web.UI.WebControls.Label) Is Nothing Then
            DirectCast(e.Item.FindControl("LBdlNo"), System.Web.UI.WebControls.Label).Attributes.Add("MyParentIndex", CStr(DirectCast(sender.NamingContainer, System.Web.UI.WebControls.DataGridItem).ItemIndex))
        End If
        If Not DirectCast(e.Item.FindControl("DDLdlOulName"), System.Web.UI.WebControls.DropDownList) Is Nothing Then
            DirectCast(e.Item.FindControl("DDLdlOulName"), System.Web.UI.WebControls.DropDownList).Attributes.Add("MyParentIndex", CStr(DirectCast(sender.NamingContainer, System.Web.UI.WebControls.DataGridItem).ItemIndex))
        End If
        If Not DirectCast(e.Item.FindControl("BtnRptDtl"), System.Web.UI.HtmlControls.HtmlInputButton) Is Nothing Then
            DirectCast(e.Item.FindControl("BtnRptDtl"), System.Web.UI.HtmlControls.HtmlInputButton).Attributes.Add("MyParentIndex", CStr(DirectCast(sender.NamingContainer, System.Web.UI.WebControls.DataGridItem).ItemIndex))
        End If
    End Sub

    Protected Sub BtnSplit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The posted values are saved first, so the new line is added to current data and existing
        ' edits are not lost when the lists are rebound.
        SaveGrid2Data()
        SaveList1Data()
        ' The button's cssclass is read late-bound and converted with CInt to the grid row index,
        ' and exactly one blank line is added under that voucher.
        AddListRow(1, CInt(sender.cssclass), False)
        ' The rebind here is repeated by PreRender, which in add or edit mode binds the same
        ' tables again.
        LoadGrid2Data()
        BindGrid2Data()
        LoadList1Data()
        BindList1Data()
    End Sub

    ''' <summary>
    ''' Shared event whose handler returns the mark date through the ByRef argument. SaveList1Data
    ''' and CheckAllInputData raise it.
    ''' </summary>
    Public Shared Event GetAcmMarkDate(ByRef parAcmMarkDate As String)
    ''' <summary>
    ''' Returns "OK", or a message naming the first voucher, counted from 1, whose lines plus
    ''' adjustment exceed its amount. For example, 1,000 against 600 + 300 with an adjustment of 200
    ''' gives the message for voucher 1. Lines ticked for deletion do not count.
    ''' </summary>
    Private Function CheckAllInputData()

        Dim retStr As String
        Dim objVSOulSL As New SortedList
        Dim strAcmMarkDate As String = ""
        RaiseEvent GetAcmMarkDate(strAcmMarkDate)

        Dim i, iL2 As Integer

        '2014/2/10
        Dim bolCheckFlag As Boolean = False
        Dim objList1DL As DataList
        Dim objConn As System.Data.SqlClient.SqlConnection
        Dim strTmpBatNo As String
        Dim dblAllList1Money As Double
        Dim dblVisaMoney As Double
        ' A connection is opened for the SaveToTmpTable call with today's date and the default
        ' year. It is closed on both return paths below.
        objConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        objConn.Open()
        strTmpBatNo = DB.LSBAct.DAT.CheckBudget.SaveToTmpTable(Date.Today.Date, Nothing, intCtrlDefYear, objConn)

        dblVisaMoney = 0

        With DataGrid2


            ' Each voucher is checked on its own, and the first voucher over its amount returns at
            ' once, so later vouchers are not checked.
            For i = 0 To .Items.Count - 1
                objList1DL = DirectCast(DataGrid2.Items(i).FindControl("DataList1"), System.Web.UI.WebControls.DataList)

                '2014/5/5 補增卻撥單金額不可超過請撥單基金額
                dblAllList1Money = 0
                Dim dblAdjustMoney As Double = 0
                Dim dblAcvMoney As Double = 0
                For iL2 = 0 To objList1DL.Items.Count - 1
                    '2014/5/5
                    If DirectCast(objList1DL.Items(iL2).FindControl("CBDel"), CheckBox).Checked Then Continue For
                    ' Sums the line boxes directly, so values typed since the last save are the
                    ' ones checked. Commas are removed before Val.
                    dblAllList1Money = dblAllList1Money + Val(Replace(DirectCast(objList1DL.Items(iL2).FindControl("TBdlAcvMoney"), System.Web.UI.WebControls.TextBox).Text, ",", ""))

                Next iL2
                '2014/5/5
                dblAllList1Money = dblAllList1Money + Val(Replace(DirectCast(DataGrid2.Items(i).FindControl("TBdgAdjustMoney"), System.Web.UI.WebControls.TextBox).Text, ",", ""))
                ' The line total plus the adjustment is compared with the voucher's amount box.
                ' For example, 1,000 against 900 returns nothing yet, while 1,000 against 1,100
                ' returns the message for this voucher.
                dblVisaMoney = Val(Replace(DirectCast(DataGrid2.Items(i).FindControl("TBdgAcvMoney"), System.Web.UI.WebControls.TextBox).Text, ",", ""))
                If dblVisaMoney < dblAllList1Money Then
                    ToolsFun.MsDbFun.CloseConn(objConn)
                    Return "第 " & i + 1 & " 筆 再簽總額超過原動支金額。"
                End If
                ' An exact match ticks the close box on the control. objList1DT is already built
                ' by this time, so this only changes what is rendered.
                If dblVisaMoney = dblAllList1Money Then DirectCast(DataGrid2.Items(i).FindControl("CBdgClose"), System.Web.UI.WebControls.CheckBox).Checked = True
            Next
        End With

        ToolsFun.MsDbFun.CloseConn(objConn)

        ' retStr is assigned only by the early return, so reaching here means every voucher passed
        ' and "OK" is returned.
        If retStr & "" = "" Then retStr = "OK"
        Return retStr

    End Function


    ''' <summary>
    ''' Inserts every qualifying row of objList1DT. With no parTrans it opens a connection and runs
    ''' its own transaction, committing or rolling back itself. With parTrans it joins that
    ''' transaction and leaves commit, rollback and cleanup to the caller.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim retRst As String
        Dim objMsgDA As System.Data.SqlClient.SqlDataAdapter

        Dim objConn As System.Data.SqlClient.SqlConnection
        Dim objTrans As System.Data.SqlClient.SqlTransaction
        Dim bolSelfTrans As Boolean '表示是否是自己 new的Transaction，如果是的話要commit 與dispose
        ' bolSelfTrans is not used; parTrans Is Nothing is tested instead each time ownership
        ' matters.
        If parTrans Is Nothing Then
            objConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            objConn.Open()
            objTrans = objConn.BeginTransaction()

        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim objMsgCM As System.Data.SqlClient.SqlCommand
        objMsgCM = objConn.CreateCommand
        objMsgCM.CommandType = Data.CommandType.Text
        objMsgCM.Connection = objConn
        objMsgCM.Transaction = objTrans

        Try

            Dim i As Integer
            Dim bolListNull As Boolean = False
            Dim bolGridNull As Boolean = False
            With objList1DT
                For i = 0 To .Rows.Count - 1
                    ' Skips rows with a DBNull amount and no positive adjustment. A blank amount
                    ' with an adjustment of 50 is still inserted, with amount 0 and adjustment 50.
                    If .Rows(i).Item("acvMoney") Is DBNull.Value AndAlso Val(.Rows(i).Item("acvAdjustMoney") & "") <= 0 Then
                    Else
                        ' Rows with a positive next-year flag pass "actVisa1More" as the target
                        ' name argument; all others pass "actVisa1". The rest of the arguments are
                        ' the same in both branches.
                        If Val(.Rows(i).Item("acvNextYearFlag") & "") > 0 Then '再簽下年度經費需建立另一個資料

                            DB.BaseSql.DAT.BaseAct.InsertActVisa1Data(CInt(.Rows(i).Item("acmYear")),
                                           CInt(.Rows(i).Item("acmNo")),
                                           CInt(.Rows(i).Item("acvNo")),
                                           CInt(.Rows(i).Item("acmNo1")),
                                           CInt(.Rows(i).Item("acvNo1")),
                                           CInt(Val(.Rows(i).Item("acvBgtYear") & "")),
                                           CInt(Val(.Rows(i).Item("acvBgtMonth") & "")),
                                           CStr(.Rows(i).Item("acvPlanCode") & ""),
                                           CInt(Val(.Rows(i).Item("acvOutlayYear") & "")),
                                           CStr(.Rows(i).Item("acvOutlayCode") & ""),
                                           CStr(.Rows(i).Item("acvBgtSourceCode") & ""),
                                           CStr(.Rows(i).Item("acvAccKind") & ""),
                                           CStr(.Rows(i).Item("acvBizCode") & ""),
                                           CStr(.Rows(i).Item("acvPrePayFlag") & ""),
                                           0, Val(.Rows(i).Item("acvMoney") & ""),
                                           CStr(.Rows(i).Item("acvMemo") & ""),
                                               CStr(.Rows(i).Item("acvFinalKind") & ""),
                                                CStr(.Rows(i).Item("acvFinalDate") & ""),
                                                Val(.Rows(i).Item("acvAdjustMoney") & ""),
                                                CInt(.Rows(i).Item("acmNoPrv") & ""),
                                               CStr(.Rows(i).Item("Inspect") & ""), 0, 0, CStr(.Rows(i).Item("acvBgtDepCode") & ""), Nothing, CStr(.Rows(i).Item("acvCostKind") & ""),
                                             CStr(.Rows(i).Item("acvNextYearFlag") & ""), CStr(.Rows(i).Item("acvPlanCateCode") & ""), "actVisa1More", objMsgCM, objTrans, objConn)

                        Else

                            DB.BaseSql.DAT.BaseAct.InsertActVisa1Data(CInt(.Rows(i).Item("acmYear")),
                                           CInt(.Rows(i).Item("acmNo")),
                                           CInt(.Rows(i).Item("acvNo")),
                                           CInt(.Rows(i).Item("acmNo1")),
                                           CInt(.Rows(i).Item("acvNo1")),
                                           CInt(Val(.Rows(i).Item("acvBgtYear") & "")),
                                           CInt(Val(.Rows(i).Item("acvBgtMonth") & "")),
                                           CStr(.Rows(i).Item("acvPlanCode") & ""),
                                           CInt(Val(.Rows(i).Item("acvOutlayYear") & "")),
                                           CStr(.Rows(i).Item("acvOutlayCode") & ""),
                                           CStr(.Rows(i).Item("acvBgtSourceCode") & ""),
                                           CStr(.Rows(i).Item("acvAccKind") & ""),
                                           CStr(.Rows(i).Item("acvBizCode") & ""),
                                           CStr(.Rows(i).Item("acvPrePayFlag") & ""),
                                           0, Val(.Rows(i).Item("acvMoney") & ""),
                                           CStr(.Rows(i).Item("acvMemo") & ""),
                                               CStr(.Rows(i).Item("acvFinalKind") & ""),
                                                CStr(.Rows(i).Item("acvFinalDate") & ""),
                                                Val(.Rows(i).Item("acvAdjustMoney") & ""),
                                                CInt(.Rows(i).Item("acmNoPrv") & ""),
                                               CStr(.Rows(i).Item("Inspect") & ""), 0, 0, CStr(.Rows(i).Item("acvBgtDepCode") & ""), Nothing, CStr(.Rows(i).Item("acvCostKind") & ""),
                                             CStr(.Rows(i).Item("acvNextYearFlag") & ""), CStr(.Rows(i).Item("acvPlanCateCode") & ""), "actVisa1", objMsgCM, objTrans, objConn)
                        End If


                    End If

                Next
            End With

            ' Commits only a transaction started here. A joined transaction is committed by its
            ' owner.
            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            retRst = "Y"

        Catch ex As Exception
            ' With its own transaction the error is shown through WebMsgFun and "N" is returned.
            ' Inside a caller's transaction the exception is rethrown so the caller can roll back
            ' everything.
            If parTrans Is Nothing Then
                objTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                retRst = "N"

            Else
                Throw ex
            End If
        Finally
            ' Only a connection opened here is closed. A caller's connection must stay open for
            ' the rest of its transaction.
            If parTrans Is Nothing Then
                objMsgCM.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try
        Return retRst
    End Function


    ''' <summary>
    ''' Removes the stored lines for the default year, AcmNoPrv and AcmNo1 under both target names.
    ''' The zeros in the remaining key positions do not come from any voucher. Transaction handling
    ''' is the same as in UpdateAddData.
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim retRst As String
        Dim objConn As System.Data.SqlClient.SqlConnection
        Dim objTrans As System.Data.SqlClient.SqlTransaction
        Dim bolSelfTrans As Boolean '表示是否是自己 new的Transaction，如果是的話要commit 與dispose
        If parTrans Is Nothing Then
            objConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            objConn.Open()
            objTrans = objConn.BeginTransaction()

        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim objMsgCM As System.Data.SqlClient.SqlCommand
        objMsgCM = objConn.CreateCommand
        objMsgCM.CommandType = Data.CommandType.Text
        objMsgCM.Connection = objConn
        objMsgCM.Transaction = objTrans

        Try
            ' Both deletes share one command and transaction, so with its own transaction they are
            ' committed or rolled back together.
            DB.BaseSql.DAT.BaseAct.DeleteActVisa1Data(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, 0, 0, 0, "actVisa1", objMsgCM, objTrans, Nothing)
            DB.BaseSql.DAT.BaseAct.DeleteActVisa1Data(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, 0, 0, 0, "actVisa1More", objMsgCM, objTrans, Nothing)

            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            retRst = "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                retRst = "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                objMsgCM.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

        Return retRst
    End Function

    ''' <summary>
    ''' Replaces the stored lines with the current objList1DT. The helpers run inside the
    ''' transaction opened or joined here, so a failed insert also undoes the delete.
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim retRst As String
        Dim objConn As System.Data.SqlClient.SqlConnection
        Dim objTrans As System.Data.SqlClient.SqlTransaction
        Dim bolSelfTrans As Boolean '表示是否是自己 new的Transaction，如果是的話要commit 與dispose
        ' When the caller gives no transaction, this method owns it. The inner calls then receive
        ' objTrans, which makes them rethrow errors here instead of committing or showing
        ' messages.
        If parTrans Is Nothing Then
            objConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            objConn.Open()
            objTrans = objConn.BeginTransaction()

        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim objMsgCM As System.Data.SqlClient.SqlCommand
        objMsgCM = objConn.CreateCommand
        objMsgCM.CommandType = Data.CommandType.Text
        objMsgCM.Connection = objConn
        objMsgCM.Transaction = objTrans

        Try
            ' Edit is delete-all followed by a re-insert of objList1DT, with the transaction in use
            ' passed down to both calls.
            UpdateDeleteData(objTrans)
            UpdateAddData(objTrans)

            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            retRst = "Y"

        Catch ex As Exception
            ' The rollback covers both the delete and the insert, because both ran in objTrans.
            If parTrans Is Nothing Then
                objTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                retRst = "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                objMsgCM.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try
        Return retRst

    End Function


#End Region

    Protected Sub DDLBgtDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLBgtDep.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Trims the outlay lookup cache held in ViewState by removing entries from the end of the
    ''' SortedList. Entries are ordered by key, not by insertion.
    ''' </summary>
    Public Sub ClearVSOutlayDT(Optional ByVal parCnt As Integer = 0)  '2014/6/30
        If Not Me.ViewState("objOulSL") Is Nothing Then
            Dim objOulSL As SortedList = Me.ViewState("objOulSL")
            ' A negative count is treated as 0, which empties the cache.
            If parCnt < 0 Then parCnt = 0
            ' Removes from the highest index down to parCnt and keeps the first parCnt entries.
            ' Five entries with parCnt 2 leave two entries.
            For i As Integer = objOulSL.Count - 1 To parCnt Step -1

                objOulSL.RemoveAt(i)

            Next
            ' Once the cache is empty its ViewState entry is removed, together with the
            ' objVSPlanDT entry, so BindList1Data creates a new list on its next editable bind.
            If objOulSL.Count = 0 Then

                Me.ViewState.Remove("objOulSL")
                Me.ViewState.Remove("objVSPlanDT")
            End If
        End If
    End Sub
End Class
