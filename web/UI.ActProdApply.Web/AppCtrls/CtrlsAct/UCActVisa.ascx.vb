Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.MsDbFun
Imports MyWebTool = MyWebTools.ObjCtrlTool
Imports MyDDLTool = MyWebTools.DDLTools
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports DB.BaseSql.DAT
Imports DB.sysMenu.DAT
Imports UI.FlowWebService.Web
Imports TM.Controller.ControllerTask
Imports DB.DbSum.DAT
Imports DB.BasicData.DAT.DAL
Imports MyClassLibrary.GetMenuMnuMode
Imports BL.Act.WS.CRUD
Imports DB.AttItems.DAT
Imports BL.ActFun.Biz
Imports BL.ActBudgetCheck.Biz
Public Class UCActVisa
    Inherits System.Web.UI.UserControl

    Public strCtrlBgtDepNo As String
    Private intCtrlDefYear As Integer
    Private intCtrlDefMonth As Integer
    Private intCtrlAcmNo As Integer
    Private intCtrlAcmNoPrv As Integer
    Public intCtrlAcmWordNum As String
    Private objGrid2VisaDT As DataTable
    Private strWorkStatus As String
    Private strCtrlAcpMemo As String
    Private intUserSysNo As Integer
    Private intUsePowerNo As Integer
    Public strCtrlAcmKidNum As String
    Public strCtrlModFlag As String
    Public strCtrlStageFlag As String
    Public bolCtrlShowNextYearFlag As Boolean = False
    Public objCn As SqlClient.SqlConnection
    Private bolAddOldFlag As Boolean = False
    Public strCtrlCheckModFlag As String
    Public strCtrlchkPowerFlag As String

    ''' <summary>
    ''' Load runs before control events such as BtnAddRow_Click. In add or edit mode it first
    ''' rebuilds objGrid2VisaDT from the posted grid values, so later handlers work on the user's
    ''' current edits and not on stored data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' SaveGrid2Data clears this table and creates its rows from it, so a table with the visa
        ' schema must exist here even when the host supplied none through DataSource.
        If objGrid2VisaDT Is Nothing Then
            objGrid2VisaDT = BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo,,,,,,,,, 0, , 1, strCtrlStageFlag)
        End If

        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
            SaveGrid2Data()
        End If

        Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
        If Not objDDL Is Nothing Then
        End If
    End Sub

    ''' <summary>
    ''' PreRender runs after control events. Outside add and edit it reloads the rows from the
    ''' database, so the grid shows stored data. In add and edit it rebinds the in-memory table that
    ''' Load and the event handlers have changed.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
            objGrid2VisaDT = BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo,,,,,,,,, 0, , intCtrlAcmWordNum, strCtrlStageFlag)
        End If

        ' The grid must be bound before BindGrid2Data runs, because that method walks
        ' DataGrid2.Items, and the items exist only after DataBind.
        Call LoadGrid2Data()
        Call BindGrid2Data()
    End Sub

    ''' <summary>
    ''' Fills the header department list. When the mode flag is "2" or "3", or the other-department
    ''' box is checked, every department valid at the stop date is listed. Otherwise only
    ''' strCtrlBgtDepNo is listed. In add mode the selection defaults to parDepCode, or to
    ''' strCtrlBgtDepNo when parDepCode is Nothing or empty.
    ''' </summary>
    Private Sub LoadDDLData(Optional parDepCode As String = Nothing)
        ' Every department list in the control is limited to entries valid at this date, which is
        ' derived from the control's year and month.
        Dim strBgtDate As String = BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
        If strCtrlModFlag = "2" OrElse strCtrlModFlag = "3" OrElse CBOtherBgtDep.Checked Then
            If objDDL IsNot Nothing Then
                Dim objDt As DataTable = BasicDataDT.GetDepDT(, , , strBgtDate)
                Call SetItems(objDDL, objDt, , , True)
                If strWorkStatus = "add" Then
                    If parDepCode Is Nothing OrElse parDepCode = "" Then
                        parDepCode = strCtrlBgtDepNo
                    End If
                    objDDL.SelectedIndex = FindIdx(objDDL.Items, parDepCode)
                End If
            End If
        Else
            If objDDL IsNot Nothing Then
                ' In the restricted case the department code is passed as a filter, so the list
                ' holds only the host record's own department and nothing is preselected.
                Dim objDt As DataTable = BasicDataDT.GetDepDT(, strCtrlBgtDepNo, , strBgtDate)
                Call SetItems(objDDL, objDt, , , False)
            End If
        End If
    End Sub

    Property SetWorkStatus() As String
        Get
            Return strWorkStatus
        End Get
        Set(value As String)
            strWorkStatus = value
        End Set
    End Property

    WriteOnly Property SetDefYear() As Integer
        Set(value As Integer)
            intCtrlDefYear = value
        End Set
    End Property

    WriteOnly Property SetDefMonth() As Integer
        Set(value As Integer)
            intCtrlDefMonth = value
        End Set
    End Property

    WriteOnly Property SetDefAcmNo() As Integer
        Set(value As Integer)
            intCtrlAcmNo = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer whose argument is the department name and whose assigned value is the
    ''' department code. When the header list exists, only that list changes. Otherwise every grid
    ''' row's department list is set, and every table row gets both code and name, so the next bind
    ''' and the next save keep them.
    ''' </summary>
    Default WriteOnly Property SetBgtDep(parDepName As String) As String
        Set(value As String)
            Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
            If Not objDDL Is Nothing Then
                objDDL.SelectedIndex = FindIdx(objDDL.Items, value)
            Else
                Dim intI As Integer
                For intI = 0 To DataGrid2.Items.Count - 1
                    objDDL = CType(DataGrid2.Items(intI).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If Not objDDL Is Nothing Then
                        objDDL.SelectedIndex = FindIdx(objDDL.Items, value)
                    End If
                Next

                ' The table is updated as well as the lists, because PreRender rebinds from the
                ' table in edit modes and would otherwise restore the old departments.
                For intI = 0 To objGrid2VisaDT.Rows.Count - 1
                    objGrid2VisaDT.Rows(intI).Item("acvBgtDepCode") = value
                    objGrid2VisaDT.Rows(intI).Item("acvBgtDepName") = parDepName
                Next
            End If
        End Set
    End Property

    WriteOnly Property SetDefAcmNoPrv() As Integer
        Set(value As Integer)
            intCtrlAcmNoPrv = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the department of the first grid row. It falls back to the header list when the grid
    ''' is empty or that row has no selection, and returns "" when neither list exists.
    ''' </summary>
    ReadOnly Property GetBgtDep() As String
        Get
            Dim strBgtDep As String = ""

            With DataGrid2
                If .Items.Count > 0 Then
                    Dim objDDL As DropDownList = CType(.Items(0).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If Not objDDL Is Nothing Then
                        strBgtDep = objDDL.SelectedValue
                    End If
                End If
            End With

            If strBgtDep = "" Then
                Dim objDDL As DropDownList = CType(Me.FindControl("DDLBgtDep"), DropDownList)
                If Not objDDL Is Nothing Then
                    strBgtDep = objDDL.SelectedValue
                End If
            End If

            Return strBgtDep
        End Get
    End Property

    ''' <summary>
    ''' Counts grid rows whose delete box is unchecked. With rows A, B and C where only B is
    ''' checked, the result is 2.
    ''' </summary>
    ReadOnly Property GetGrid2Cnt() As Integer
        Get
            Dim intRecordCnt As Integer = 0
            Dim intI As Integer

            For intI = 0 To DataGrid2.Items.Count - 1
                Dim CBdgDel As CheckBox = CType(DataGrid2.Items(intI).FindControl("CBdgDel"), CheckBox)
                If CBdgDel.Checked = False Then
                    intRecordCnt += 1
                End If
            Next

            Return intRecordCnt
        End Get
    End Property

    ''' <summary>
    ''' Reads the amount typed in a grid row after removing thousands separators, so "1,234.5" gives
    ''' 1234.5. For an index outside 0..Count-1 the getter ends without a Return, so it yields the
    ''' Double default of 0.
    ''' </summary>
    ReadOnly Property GetGrid2Money(parRowIndex As Integer) As Double
        Get
            With DataGrid2
                If parRowIndex > -1 AndAlso parRowIndex <= .Items.Count - 1 Then
                    ' Val reads only the leading numeric part of the text, so an empty box gives
                    ' 0.
                    Return Val(Replace(CType(.Items(parRowIndex).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Writes the formatted amount into the first row whose delete box is unchecked; the row index
    ''' argument does not choose the row. The format shows 1234.5 as "1,234.5" and 0 as "0". Nothing
    ''' is written when every row is marked for deletion.
    ''' </summary>
    Public Sub SetGrid2Money(parRowIndex As Integer, parMoneny As Double)
        Dim intI As Integer
        Dim intRecordCnt As Integer = 0

        For intI = 0 To DataGrid2.Items.Count - 1
            Dim CBdgDel As CheckBox = CType(DataGrid2.Items(intI).FindControl("CBdgDel"), CheckBox)
            If CBdgDel.Checked = False Then
                CType(DataGrid2.Items(intI).FindControl("TBdgAcvMoney"), TextBox).Text = Format(parMoneny, "#,0.##")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sums the amounts of rows not marked for deletion, reading the typed text through
    ''' GetGrid2Money rather than the table. Rows whose delete box cannot be found are skipped.
    ''' </summary>
    ReadOnly Property GetVisaTotalMoney() As Double
        Get
            Dim intI As Integer
            Dim dblTotalMoney As Double = 0.0
            Dim CBdgDel As CheckBox

            For intI = 0 To DataGrid2.Items.Count - 1
                CBdgDel = CType(DataGrid2.Items(intI).FindControl("CBdgDel"), CheckBox)
                If Not CBdgDel Is Nothing Then
                    If CBdgDel.Checked = False Then
                        dblTotalMoney += GetGrid2Money(intI)
                    End If
                End If
            Next

            Return dblTotalMoney
        End Get
    End Property

    ''' <summary>
    ''' Lets the host replace the backing table. Page_Load fetches a table from the database only
    ''' while this is still Nothing.
    ''' </summary>
    Property DataSource() As DataTable
        Get
            Return objGrid2VisaDT
        End Get
        Set(value As DataTable)
            objGrid2VisaDT = value
        End Set
    End Property

    ''' <summary>
    ''' Public entry point that rebinds the grid from the current table outside the normal PreRender
    ''' cycle, using the same two-step order.
    ''' </summary>
    Public Sub BindGridData()
        Call LoadGrid2Data()
        Call BindGrid2Data()
    End Sub

    Private Sub ShowSelectData()

    End Sub

    Private Function GetMaxAcvNoInAcmNoPrv()

    End Function

    Private Sub LoadGrid2Data()
        DataGrid2.DataSource = objGrid2VisaDT
        DataGrid2.DataBind()
    End Sub

    ''' <summary>
    ''' Appends parQty new rows. Each acvNo is one more than the highest acvNo so far, found by
    ''' sorting the default view descending. With acvNo 1, 2 and 5 and parQty 3, the new rows get 6,
    ''' 7 and 8, because each added row is seen on the next pass. An empty table starts at 1.
    ''' </summary>
    Private Sub AddRow(Optional parQty As Integer = 1, Optional parCopyFlag As Boolean = False)
        Dim objDR As DataRow
        Dim intI As Integer

        For intI = 1 To parQty
            objDR = objGrid2VisaDT.NewRow

            objDR("acmYear") = intCtrlDefYear
            objDR("acmNo") = intCtrlAcmNo
            If objGrid2VisaDT.Rows.Count > 0 Then
                objGrid2VisaDT.DefaultView.Sort = " acvNo Desc "
                objDR("acvNo") = objGrid2VisaDT.DefaultView.Item(0)("acvNo") + 1
                ' With copying on, the budget department, plan, outlay, business, account kind,
                ' source, prepay, inspect and budget period come from the row with the highest
                ' acvNo. Without copying, only the budget period is set, from the control's year
                ' and month.
                If parCopyFlag = True Then
                    objDR("acvBgtDepCode") = objGrid2VisaDT.DefaultView.Item(0)("acvBgtDepCode")
                    objDR("acvPlanCode") = objGrid2VisaDT.DefaultView.Item(0)("acvPlanCode")
                    objDR("acvOutlayCode") = objGrid2VisaDT.DefaultView.Item(0)("acvOutlayCode")
                    objDR("acvOutlayYear") = objGrid2VisaDT.DefaultView.Item(0)("acvOutlayYear")
                    objDR("acvBizCode") = objGrid2VisaDT.DefaultView.Item(0)("acvBizCode")
                    objDR("acvAccKind") = objGrid2VisaDT.DefaultView.Item(0)("acvAccKind")
                    objDR("acvBgtSourceCode") = objGrid2VisaDT.DefaultView.Item(0)("acvBgtSourceCode")
                    objDR("acvPrePayFlag") = objGrid2VisaDT.DefaultView.Item(0)("acvPrePayFlag")
                    objDR("inspect") = objGrid2VisaDT.DefaultView.Item(0)("inspect")
                    objDR("acvBgtYear") = objGrid2VisaDT.DefaultView.Item(0)("acvBgtYear")
                    objDR("acvBgtMonth") = objGrid2VisaDT.DefaultView.Item(0)("acvBgtMonth")
                Else
                    objDR("acvBgtYear") = intCtrlDefYear
                    objDR("acvBgtMonth") = intCtrlDefMonth
                End If
                ' Restores ascending order on the default view, which a grid bound to a DataTable
                ' reads, so the new rows appear last.
                objGrid2VisaDT.DefaultView.Sort = "acvNo Asc"
            Else
                objDR("acvBgtYear") = intCtrlDefYear
                objDR("acvBgtMonth") = intCtrlDefMonth
                objDR("acvNo") = 1
            End If

            objGrid2VisaDT.Rows.Add(objDR)
        Next
    End Sub

    ''' <summary>
    ''' Fills every control in every grid row from the table row with the same index. In add and
    ''' edit mode each list is loaded with all choices and the stored value is selected. Otherwise
    ''' each list gets a single item holding the stored code and name, and inputs are disabled, so
    ''' read-only display needs no lookup queries.
    ''' </summary>
    Private Sub BindGrid2Data()
        Dim intI As Integer
        Dim strBgtDate As String = BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        ' The ShowCodeStyle setting is cached in session on first use. Appending "" stores an
        ' empty string when the setting is missing, so later comparisons with "1" work.
        If Session("_ShowCodeStyle") Is Nothing Then
            Session("_ShowCodeStyle") = System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
        End If
        Dim strShowCodeStyle As String = Session("_ShowCodeStyle")
        ' In edit modes the outlay block below replaces this configured value for each row before
        ' it is used.
        Dim strOulTerms As String = System.Configuration.ConfigurationManager.AppSettings("OulTerms")

        Dim objDT, objBgtSourceDT, objBizDT, objDepPlanDT, objDepDT, objCostKindDt, objUsrPowerDT, objCheckedDT As DataTable
        Dim strBgtDepCode As String
        Dim intOutlayYear As Integer = 0
        Dim objOulSL As SortedList
        Dim objPlanSL As SortedList

        With DataGrid2
            ' Nothing is bound when either the grid or the table is empty; bolAddOldFlag is still
            ' reset at the end.
            If .Items.Count > 0 AndAlso objGrid2VisaDT.Rows.Count > 0 Then
                ' This local connection hides the public objCn field inside this block and is
                ' closed after the row loop.
                Dim objCn As SqlClient.SqlConnection = NewConn()
                objCn.Open()

                Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
                If Not objDDL Is Nothing Then strBgtDepCode = objDDL.SelectedValue

                Dim bolDataModFlag As Boolean = False
                If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                    bolDataModFlag = True
                    ' Plan and outlay tables are cached in view state as SortedLists, so they
                    ' survive postbacks and avoid repeated queries. ClearVSOutlayDT trims these
                    ' caches.
                    If Me.ViewState("objOulSL") Is Nothing Then
                        Me.ViewState("objOulSL") = New SortedList
                    End If
                    objOulSL = CType(Me.ViewState("objOulSL"), SortedList)

                    If Me.ViewState("objPlanSL") Is Nothing Then
                        Me.ViewState("objPlanSL") = New SortedList
                    End If
                    objPlanSL = CType(Me.ViewState("objPlanSL"), SortedList)
                Else
                    bolDataModFlag = False
                End If

                Dim objDDLBgtDep As DropDownList
                ' In read-only mode the header list is reduced to one item built from the first
                ' table row, because intI is still 0 here. The item text is BgtDepName, and its
                ' value is acmBgtUnitNo, or acmWorkUnitNo when acmBgtUnitNo is empty.
                If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
                    objDDLBgtDep = CType(FindControl("DDLBgtDep"), DropDownList)
                    If Not objDDLBgtDep Is Nothing Then
                        objDDLBgtDep.Items.Clear()
                        Dim objLF As New ListItem
                        objLF.Text = objGrid2VisaDT.Rows.Item(intI).Item("BgtDepName") & ""
                        objLF.Value = IIf((objGrid2VisaDT.Rows.Item(intI).Item("acmBgtUnitNo") & "") = "", (objGrid2VisaDT.Rows.Item(intI).Item("acmWorkUnitNo") & ""), objGrid2VisaDT.Rows.Item(intI).Item("acmBgtUnitNo") & "")
                        objDDLBgtDep.Items.Add(objLF)
                    End If
                Else
                End If

                If bolDataModFlag Then
                    ' Lookup tables are read once before the row loop and reused for every row.
                    objDT = BasicDataDT.GetAccKindDT
                    objBgtSourceDT = BasicDataDT.GetBgtSourceDT()

                    objCostKindDt = codPlanCategory.GetSelectData()
                    objCheckedDT = CodLocalAuditName.GetSelectDTForDDL()

                    objDepDT = BasicDataDT.GetDepDT(, , , strBgtDate)
                    ' Moves the control's own department to the top of the list: the found row is
                    ' copied, the original removed and the copy inserted at position 0. If the
                    ' department is already first (index 0) or is not found, the list is left as
                    ' it is.
                    Dim objDR() As DataRow = objDepDT.Select("dptCode=" & strCtrlBgtDepNo)
                    Dim objNewDR As DataRow = objDepDT.NewRow
                    If objDR.Length > 0 Then
                        objNewDR.ItemArray = objDR(0).ItemArray

                        Dim intDRidx As Integer = 0
                        intDRidx = objDepDT.Rows.IndexOf(objDR(0))
                        If intDRidx > 0 Then
                            objDepDT.Rows.RemoveAt(intDRidx)
                            objDepDT.Rows.InsertAt(objNewDR, 0)
                        End If
                    End If


                    '用戶有權限的單位

                    intUserSysNo = StrFun.atoi(Page.Session("default_UserSysNo"))
                    ' A usePowerNo of 0 is sent as 1 in the permission query below.
                    intUsePowerNo = StrFun.atoi(sysMenuBZ.Request("usePowerNo", True))
                    strCtrlchkPowerFlag = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("chkPower")
                    objUsrPowerDT = BasicDataDT.GetActPowerDepDT(intUserSysNo, If(intUsePowerNo = 0, 1, intUsePowerNo), strBgtDate)

                    ' The outlay year comes from an optional DDLOulYear list, or else from the
                    ' record year. It forms part of the plan and outlay cache keys.
                    objDDL = CType(Me.FindControl("DDLOulYear"), DropDownList)
                    If Not objDDL Is Nothing Then
                        intOutlayYear = objDDL.SelectedValue
                    Else
                        intOutlayYear = intCtrlDefYear
                    End If

                    ' Pre-fills the plan cache for the header department and outlay year, so the
                    ' first row using that department can reuse the cached table.
                    If strBgtDepCode <> Nothing Then
                        If objPlanSL.Item("PlanDT_" & strBgtDepCode & "_" & intOutlayYear) Is Nothing Then
                            objDepPlanDT = GetDepPlanDT(, intCtrlDefYear, strBgtDepCode, , strBgtDate, , ":", False, 1, " A.plnCategory Like '%_2'", , False, False)
                            objPlanSL.Item("PlanDT_" & strBgtDepCode & "_" & intOutlayYear) = objDepPlanDT
                        Else
                            objDepPlanDT = objPlanSL.Item("PlanDT_" & strBgtDepCode & "_" & intOutlayYear)
                        End If
                    End If
                End If


                ' The host supplies the mark date through this ByRef event as text split on "/",
                ' so "7/3" gives year 7 and month 3. With no handler the text stays Nothing, and a
                ' value with fewer than two parts, just like Nothing, leaves both at 0.
                Dim strMemo As String
                RaiseEvent GetAcmMarkDate(strMemo)
                Dim strArrayMemo() As String
                Dim intAcmMarkMonth, intAcmMarkyear As Integer
                If If(strMemo, "") = "" Then
                    intAcmMarkMonth = 0
                    intAcmMarkyear = 0
                Else
                    strArrayMemo = strMemo.Split("/")
                    If Not UBound(strArrayMemo) < 1 Then
                        intAcmMarkyear = strArrayMemo(0)
                        intAcmMarkMonth = strArrayMemo(1)
                    Else
                        intAcmMarkMonth = 0
                        intAcmMarkyear = 0
                    End If
                End If
                ' Row loop. strBgtDepCode is overwritten below with each row's department when
                ' that row's department list is visible. The business, plan and outlay lists of
                ' that row, and of later rows, depend on this value.
                For intI = 0 To .Items.Count - 1

                    Dim LBdgAcvNo As Label = CType(.Items(intI).FindControl("LBdgAcvNo"), Label)
                    If LBdgAcvNo IsNot Nothing Then

                        ' The key year:no:acvNo stored in this tooltip is read back by
                        ' SaveGrid2Data to keep the row's acvNo, so the tooltip must be set on
                        ' every bind.
                        Dim strAcvNo As String = objGrid2VisaDT.Rows.Item(intI).Item("acmYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acmNo") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvNo")
                        LBdgAcvNo.ToolTip = strAcvNo

                    End If


                    Dim CB As CheckBox
                    Dim TB As TextBox
                    CB = CType(.Items(intI).FindControl("CBNextYearFlag"), CheckBox)
                    If CB IsNot Nothing Then
                        CB.Enabled = bolDataModFlag
                        ' A blank value or "0" shows the box unchecked; any other value shows it
                        ' checked.
                        CB.Checked = IIf(objGrid2VisaDT.Rows.Item(intI).Item("acvNextYearFlag") & "" = "" OrElse objGrid2VisaDT.Rows.Item(intI).Item("acvNextYearFlag") & "" = "0", False, True)
                        CB.Visible = bolCtrlShowNextYearFlag
                    End If

                    TB = CType(.Items(intI).FindControl("TBdgAcvBgtYear"), TextBox)
                    If TB IsNot Nothing Then
                        ' A blank budget year shows the mark year. SaveGrid2Data turns a value
                        ' equal to the mark year back into null, so rows that follow the mark date
                        ' stay null in storage.
                        If objGrid2VisaDT.Rows.Item(intI).Item("acvBgtYear") & "" = "" Then
                            TB.Text = intAcmMarkyear
                        Else
                            TB.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvBgtYear") & ""
                        End If
                        TB.Enabled = bolDataModFlag
                    End If
                    TB = CType(.Items(intI).FindControl("TBdgAcvBgtMonth"), TextBox)
                    If TB IsNot Nothing Then
                        If objGrid2VisaDT.Rows.Item(intI).Item("acvBgtMonth") & "" = "" Then
                            TB.Text = intAcmMarkMonth
                        Else
                            TB.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvBgtMonth") & ""
                        End If
                        TB.Enabled = bolDataModFlag
                    End If

                    Dim DDL As DropDownList
                    Dim LF As ListItem

                    ' Each list uses the same pattern: the full list plus FindIdx in edit modes,
                    ' or a single item with the stored code and name in read-only mode.
                    DDL = CType(.Items(intI).FindControl("DDLdgKind"), DropDownList)
                    If DDL IsNot Nothing Then

                        If bolDataModFlag Then
                            Call SetItems(DDL, objDT)
                            DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvAccKind") & "")

                        Else
                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvAccKind") & ""
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("AccKindName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgbgtSource"), DropDownList)
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then
                            Call SetItems(DDL, objBgtSourceDT)
                            DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvBgtSourceCode") & "")
                        Else
                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvBgtSourceCode") & ""
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("orgName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If DDL IsNot Nothing Then
                        ' Only a visible department list is filled, and only a visible one changes
                        ' strBgtDepCode for the rest of this row.
                        If DDL.Visible Then
                            If bolDataModFlag Then
                                ' The value "1", read from the chkPower menu key, limits the
                                ' choices to departments the user holds rights for.
                                If strCtrlchkPowerFlag = "1" Then
                                    Call SetItems(DDL, objUsrPowerDT)
                                Else
                                    Call SetItems(DDL, objDepDT)
                                End If
                                ' On the first bind after AddData or EditData, a stored code is
                                ' applied through SetItem with its code and name, after the
                                ' selection is cleared. Otherwise FindIdx selects the code among
                                ' the loaded items.
                                If objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepCode") & "" <> "" AndAlso bolAddOldFlag = True Then
                                    DDL.SelectedIndex = -1
                                    Call SetItem(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepCode") & "", objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepName") & "")
                                Else
                                    DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepCode") & "")
                                End If
                            Else
                                LF = New ListItem
                                LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepCode") & ""
                                LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvBgtDepName") & ""
                                DDL.Items.Clear()
                                DDL.Items.Add(LF)
                            End If
                            DDL.Enabled = bolDataModFlag
                            ' This row's department drives the business list, the plan picker, and
                            ' the plan and outlay lists below.
                            strBgtDepCode = DDL.SelectedValue
                        End If
                    End If


                    DDL = CType(.Items(intI).FindControl("DDLdgBiz"), DropDownList)
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then
                            ' The business list is fetched for each row's department and is not
                            ' cached. Its item values have the form outlayYear:bizCode, matching
                            ' the lookup below.
                            objBizDT = GetDepBizDT(, intCtrlDefYear, , strBgtDepCode, strBgtDate)
                            Call SetItems(DDL, objBizDT)
                            DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvBizCode") & "")
                        Else

                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvBizCode") & ""
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("BizName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                    End If


                    Dim HTBtn As HtmlControls.HtmlInputButton
                    HTBtn = CType(.Items(intI).FindControl("BtnPlanPicker"), HtmlControls.HtmlInputButton)
                    If HTBtn IsNot Nothing Then
                        If bolDataModFlag Then
                            HTBtn.Disabled = False
                        Else
                            HTBtn.Disabled = True
                        End If
                        ' Falls back to the header department. If that list is absent, the
                        ' property access throws and the department stays empty.
                        If strBgtDepCode = "" Then
                            Try
                                strBgtDepCode = CType(FindControl("DDLBgtDep"), DropDownList).SelectedValue
                            Catch ex As Exception
                                strBgtDepCode = ""
                            End Try
                        End If

                        Dim strOtherBgtDepFlag As String
                        Try

                            ' This access also throws when the other-department box is absent, and
                            ' the flag then becomes "0".
                            strOtherBgtDepFlag = IIf(CType(Me.FindControl("CBOtherBgtDep"), CheckBox).Checked, "1", "0")

                        Catch ex As Exception
                            strOtherBgtDepFlag = "0"
                        End Try

                        ' Client picker call. It passes the row's outlay year, or the record year
                        ' when the row's year is blank or 0, together with the mode flag, the
                        ' department and the other-department flag.
                        HTBtn.Attributes.Add("onclick", "CallPickerFun(this, 'BtnPlanPicker', '" & IIf(Val(objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & "") = 0, intCtrlDefYear, Val(objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & "")) & "', '" & strCtrlModFlag & "', '" & strBgtDepCode & "','" & strOtherBgtDepFlag & "');")
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgPlanCate"), DropDownList)
                    Dim HTB As HtmlControls.HtmlInputHidden
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then

                            Call SetItems(DDL, objCostKindDt)

                            If objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCateCode") & "" <> "" Then
                                DDL.SelectedIndex = FindIdx(DDL.Items, (objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCateCode")))
                            End If
                        Else
                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCateCode")
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("plnCateName")
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                        ' For act kind "Travel", in any letter case, the list does not post back
                        ' when changed; for every other kind it does.
                        Select Case LCase(strCtrlAcmKidNum)
                            Case LCase("Travel")
                                DDL.AutoPostBack = False
                            Case Else
                                DDL.AutoPostBack = True
                        End Select
                    Else
                        ' Without the category list, the category code is kept in a hidden field
                        ' and its name shown in a text box, and SaveGrid2Data reads both back.
                        HTB = CType(.Items(intI).FindControl("HTBdgPlanCateCode"), HtmlControls.HtmlInputHidden)
                        If HTB IsNot Nothing Then
                            With HTB
                                .Value = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCateCode") & ""
                            End With

                        End If

                        TB = CType(.Items(intI).FindControl("TBdgPlanCateName"), TextBox)
                        If TB IsNot Nothing Then

                            TB.Text = objGrid2VisaDT.Rows.Item(intI).Item("plnCateName") & ""
                            TB.ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCateCode") & ""

                        End If

                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgPlan"), DropDownList)
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then
                            ' Plan lists are cached per department and outlay year. Once the cache
                            ' holds more than ten tables, a freshly fetched table is used without
                            ' being stored.
                            If objPlanSL.Item("PlanDT_" & strBgtDepCode & " _" & intOutlayYear) Is Nothing Then
                                If objPlanSL.Count > 10 Then
                                    objDepPlanDT = GetDepPlanDT(, intCtrlDefYear, strBgtDepCode, , strBgtDate, , ":", False, 1, " A.plnCategory Like '%_2'", , False, True)
                                Else
                                    objDepPlanDT = GetDepPlanDT(, intCtrlDefYear, strBgtDepCode, , strBgtDate, , ":", False, 1, " A.plnCategory Like '%_2'", , False, True)
                                    objPlanSL.Item("PlanDT_" & strBgtDepCode & " _" & intOutlayYear) = objDepPlanDT
                                End If
                            Else
                                objDepPlanDT = objPlanSL.Item("PlanDT_" & strBgtDepCode & " _" & intOutlayYear)
                            End If
                            Call SetItems(DDL, objDepPlanDT, "......")
                            DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & "", True)
                            ' On the first bind after AddData or EditData, the stored plan value
                            ' is applied again through SetItem.
                            If objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & "" <> "" AndAlso bolAddOldFlag = True Then
                                Call SetItem(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & "", Nothing)
                            End If
                        Else
                            LF = New ListItem

                            If Session("_ShowCodeStyle") Is Nothing Then
                                Session("_ShowCodeStyle") = System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                            End If
                            ' When the setting is "1", the item shows the plan alias number before
                            ' the name; otherwise it shows the plan code.
                            If Session("_ShowCodeStyle") = "1" Then
                                LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("plnAliasNo") & " " & objGrid2VisaDT.Rows.Item(intI).Item("PlanName") & ""
                            Else
                                LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("PlanName") & ""
                            End If

                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & ""
                            DDL.ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("PlanName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                        Select Case LCase(strCtrlAcmKidNum)
                            Case LCase("Travel")
                                DDL.AutoPostBack = False
                            Case Else
                                DDL.AutoPostBack = True
                        End Select
                    Else
                        ' Without the plan list, the value outlayYear:planCode goes into a hidden
                        ' field and "code name" into a text box, for SaveGrid2Data and
                        ' CheckAllInputData to read.
                        HTB = CType(.Items(intI).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If HTB IsNot Nothing Then
                            With HTB
                                .Value = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & ""

                            End With
                        End If
                        TB = CType(.Items(intI).FindControl("TBdgPlanName"), TextBox)
                        If TB IsNot Nothing Then
                            With TB
                                .Text = objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("PlanName") & ""
                                .ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvPlanCode") & ""

                            End With
                        End If
                    End If


                    DDL = CType(.Items(intI).FindControl("DDLdgOul"), DropDownList)

                    If DDL IsNot Nothing Then

                        If bolDataModFlag Then

                            Dim intDepPlanID As Integer = 0
                            Dim strBgtPlanBGBY As String = ""

                            '計畫index
                            If CType(DataGrid2.Items(intI).FindControl("DDLdgPlan"), DropDownList) IsNot Nothing Then
                                ' The selected plan value is split on ":", and only a value with
                                ' exactly two parts is used. "12:AB" gives plan ID 12 and "AB";
                                ' any other value leaves 0 and "".
                                If CType(DataGrid2.Items(intI).FindControl("DDLdgPlan"), DropDownList).SelectedValue <> "" Then
                                    Dim aResult() As String = CType(DataGrid2.Items(intI).FindControl("DDLdgPlan"), DropDownList).SelectedValue.Split(":")
                                    If UBound(aResult) = 1 Then
                                        intDepPlanID = Val(aResult(0))
                                        strBgtPlanBGBY = aResult(1)
                                    End If
                                End If
                            End If

                            ' When the act kind has entries in codActKidOutlayCode for the outlay
                            ' year, only those outlay codes are offered. Otherwise codes listed
                            ' for kind 'TCase' are excluded, except for the fixed list of codes.
                            ' Single quotes in the kind are doubled before it is placed in the SQL
                            ' text.
                            Dim intACNOCnt As Integer = codActKidOutlayCode.SelectCount(strCtrlAcmKidNum, intOutlayYear)
                            If intACNOCnt > 0 Then
                                strOulTerms = " AND (A.oulOutlayCode IN (SELECT acvOutlayCode FROM codActKidOutlayCode WHERE acmKidNum = '{0}' AND acvOutlayYear = A.codCodeVer))"
                                strOulTerms = String.Format(strOulTerms, Replace(strCtrlAcmKidNum, "'", "''"))
                            Else
                                strOulTerms = " AND (A.oulOutlayCode NOT IN (SELECT acvOutlayCode FROM codActKidOutlayCode WHERE acmKidNum = 'TCase' AND acvOutlayYear = A.codCodeVer)" &
                                    " OR A.oulOutlayCode IN ('746', '514', '516', '521', '030601', '030606', '030607'))"
                            End If

                            Dim objDT1 As DataTable
                            ' Outlay lists are cached per plan part, department and outlay year,
                            ' with the same ten-table limit on storing as the plan cache.
                            If objOulSL.Item("OutlayDT_" & strBgtPlanBGBY & "_" & strBgtDepCode & "_" & intOutlayYear) Is Nothing Then
                                If objOulSL.Count > 10 Then
                                    objDT1 = GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intDepPlanID, strBgtDepCode, strBgtPlanBGBY, , strBgtDate, , ":", False, 1, strOulTerms, , True)
                                    Call SetItems(DDL, objDT1, "......")
                                Else
                                    objOulSL.Item("OutlayDT_" & strBgtPlanBGBY & "_" & strBgtDepCode & "_" & intOutlayYear) = GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intDepPlanID, strBgtDepCode, strBgtPlanBGBY, , strBgtDate, , ":", False, 1, strOulTerms, , True)
                                    Call SetItems(DDL, objOulSL.Item("OutlayDT_" & strBgtPlanBGBY & "_" & strBgtDepCode & "_" & intOutlayYear), "......")
                                End If
                            Else
                                Call SetItems(DDL, objOulSL.Item("OutlayDT_" & strBgtPlanBGBY & "_" & strBgtDepCode & "_" & intOutlayYear), "......")
                            End If

                            ' The selection is cleared first, so only SetItem or FindIdx decides
                            ' it.
                            DDL.SelectedIndex = -1
                            If objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & "" <> "" AndAlso bolAddOldFlag = True Then
                                Call SetItem(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & "", Nothing)
                            Else
                                DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & "")
                            End If


                        Else

                            LF = New ListItem

                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & ""
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("OulName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                            DDL.ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("OulName") & ""
                        End If
                        DDL.Enabled = bolDataModFlag
                    Else
                        HTB = CType(.Items(intI).FindControl("HTBdgOulCode"), HtmlControls.HtmlInputHidden)
                        If HTB IsNot Nothing Then
                            With HTB
                                .Value = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & ""

                            End With
                        End If
                        TB = CType(.Items(intI).FindControl("TBdgOulName"), TextBox)
                        If TB IsNot Nothing Then
                            With TB
                                .Text = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & " " & objGrid2VisaDT.Rows.Item(intI).Item("OulName") & ""
                                .ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvOutlayCode") & ""
                            End With
                        End If
                    End If

                    TB = CType(.Items(intI).FindControl("TBdgAcvMoney"), TextBox)
                    If TB IsNot Nothing Then
                        ' Amounts show with thousands separators and up to two decimals. A zero
                        ' amount formats to an empty box, which Val reads back as 0 when saving.
                        TB.Text = Format(Val(objGrid2VisaDT.Rows.Item(intI).Item("acvMoney") & ""), "#,#.##")
                        TB.Enabled = bolDataModFlag
                    End If
                    TB = CType(.Items(intI).FindControl("TBdgAcvMemo"), TextBox)
                    If TB IsNot Nothing Then
                        TB.Text = objGrid2VisaDT.Rows.Item(intI).Item("acvMemo") & ""
                        TB.Enabled = bolDataModFlag
                        TB.ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("acvMemo") & ""
                    End If
                    CB = CType(.Items(intI).FindControl("CBdgPrePay"), CheckBox)
                    If CB IsNot Nothing Then
                        CB.Checked = IIf(objGrid2VisaDT.Rows.Item(intI).Item("acvPrePayFlag") & "" = "1", True, False)
                        CB.Enabled = bolDataModFlag
                    End If

                    ' The inspect list is found and bound through the MyWebTools helpers rather
                    ' than FindControl and SetItems.
                    DDL = CType(MyWebTool.FindCtrl(DataGrid2.Items(intI), "DDLdgInspect"), DropDownList)
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then
                            MyDDLTool.BindData(DDL, objCheckedDT)
                            DDL.SelectedIndex = -1
                            MyDDLTool.SetDDLVal(DDL, objGrid2VisaDT.Rows.Item(intI).Item("inspect").ToString)
                        Else
                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("inspect").ToString
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("inspectName").ToString
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                            DDL.ToolTip = objGrid2VisaDT.Rows.Item(intI).Item("inspect").ToString
                        End If
                        MyWebTool.SetCtrlEnabled(DDL, bolDataModFlag)
                    End If

                    CB = CType(.Items(intI).FindControl("CBdgDel"), CheckBox)
                    If Not CB Is Nothing Then
                        CB.Enabled = bolDataModFlag
                    End If
                    Dim HTI As HtmlControls.HtmlInputButton
                    HTI = CType(.Items(intI).FindControl("BtnRptDtl"), HtmlControls.HtmlInputButton)
                    If Not HTI Is Nothing Then
                        HTI.Disabled = IIf(bolDataModFlag, False, True)
                        ' The row key year:no:acvNo is attached to the detail button as a cssclass
                        ' attribute.
                        HTI.Attributes.Add("cssclass", objGrid2VisaDT.Rows.Item(intI).Item("acmYear") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acmNo") & ":" & objGrid2VisaDT.Rows.Item(intI).Item("acvNo"))
                    End If
                    DDL = CType(.Items(intI).FindControl("DDLdgAcvCostKind"), DropDownList)
                    If DDL IsNot Nothing Then
                        If bolDataModFlag Then

                            Call SetItems(DDL, objCostKindDt)
                            DDL.SelectedIndex = FindIdx(DDL.Items, objGrid2VisaDT.Rows.Item(intI).Item("acvCostKind") & "")
                        Else
                            LF = New ListItem
                            LF.Value = objGrid2VisaDT.Rows.Item(intI).Item("acvCostKind") & ""
                            LF.Text = objGrid2VisaDT.Rows.Item(intI).Item("CostKindName") & ""
                            DDL.Items.Clear()
                            DDL.Items.Add(LF)
                        End If
                        DDL.Enabled = bolDataModFlag
                    End If

                Next
                Call MsDbFun.CloseConn(objCn)
            End If
        End With
        ' The flag covers a single bind only, so later binds in the same request select values
        ' with FindIdx.
        bolAddOldFlag = False
    End Sub

    ''' <summary>
    ''' Rebuilds objGrid2VisaDT from the posted grid. The table is cleared, and one row is added for
    ''' each grid row whose delete box is unchecked, which is how row deletion takes effect. Values
    ''' come from each list's selection, or from the posted form value when the list has no
    ''' server-side selection, or from hidden fields and text boxes when the list is absent.
    ''' </summary>
    Public Sub SaveGrid2Data()
        ' Requires a non-null table with the visa schema; Page_Load, AddData and
        ' DDLBgtDep_SelectedIndexChanged provide it.
        objGrid2VisaDT.Clear()
        Dim intI As Integer
        Dim strArray() As String
        Dim strMemo As String
        Dim intAcmMarkMonth, intAcmMarkyear As Integer
        Dim DDL As DropDownList
        Dim TB As TextBox
        Dim CB As CheckBox
        Dim HIDBgtSource As HtmlControls.HtmlInputHidden
        Dim DR As DataRow
        RaiseEvent GetAcmMarkDate(strMemo)
        Dim strArrayMemo() As String

        If If(strMemo, "") = "" Then
            intAcmMarkMonth = 0
            intAcmMarkyear = 0
        Else
            strArrayMemo = strMemo.Split("/")
            If Not UBound(strArrayMemo) < 1 Then
                intAcmMarkyear = strArrayMemo(0)
                intAcmMarkMonth = strArrayMemo(1)
            Else
                intAcmMarkMonth = 0
                intAcmMarkyear = 0
            End If
        End If

        With DataGrid2
            For intI = 0 To .Items.Count - 1
                Dim CBdgDel As CheckBox = CType(.Items(intI).FindControl("CBdgDel"), CheckBox)
                If CBdgDel.Checked = False Then
                    DR = objGrid2VisaDT.NewRow

                    ' acvNo comes from the tooltip set in BindGrid2Data, while the year and record
                    ' number come from the control's fields rather than from the tooltip.
                    strArray = CType(DataGrid2.Items(intI).FindControl("LBdgAcvNo"), Label).ToolTip.Split(":")
                    DR("acmYear") = intCtrlDefYear
                    DR("acmNo") = intCtrlAcmNo
                    DR("acvNo") = strArray(2)

                    DR("acvNextYearFlag") = IIf(CType(DataGrid2.Items(intI).FindControl("CBNextYearFlag"), CheckBox).Checked = True, "1", "0")

                    ' A blank value, or one equal to the mark year, is stored as null, so the row
                    ' keeps following the mark date. With mark year 7, the text "7" stores null
                    ' and "8" stores 8.
                    If CType(.Items(intI).FindControl("TBdgAcvBgtYear"), TextBox).Text = "" OrElse CType(.Items(intI).FindControl("TBdgAcvBgtYear"), TextBox).Text = intAcmMarkyear Then
                        DR("acvBgtYear") = System.DBNull.Value
                    Else
                        DR("acvBgtYear") = CType(.Items(intI).FindControl("TBdgAcvBgtYear"), TextBox).Text
                    End If
                    If CType(.Items(intI).FindControl("TBdgAcvBgtMonth"), TextBox).Text = "" OrElse CType(.Items(intI).FindControl("TBdgAcvBgtMonth"), TextBox).Text = intAcmMarkMonth Then
                        DR("acvBgtMonth") = System.DBNull.Value
                    Else
                        DR("acvBgtMonth") = CType(.Items(intI).FindControl("TBdgAcvBgtMonth"), TextBox).Text
                    End If
                    DDL = CType(.Items(intI).FindControl("DDLdgKind"), DropDownList)

                    If DDL IsNot Nothing Then
                        ' An empty selection leaves the column unset, so the new row keeps null or
                        ' the column default.
                        If DDL.SelectedValue <> "" Then
                            DR("acvAccKind") = DDL.SelectedValue
                            DR("accKindName") = CType(.Items(intI).FindControl("DDLdgKind"), DropDownList).SelectedItem.Text
                        End If
                        DDL.Dispose()
                    End If


                    DDL = CType(.Items(intI).FindControl("DDLdgbgtSource"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            DR("acvBgtSourceCode") = CType(.Items(intI).FindControl("DDLdgbgtSource"), DropDownList).SelectedValue
                            DR("orgName") = CType(.Items(intI).FindControl("DDLdgbgtSource"), DropDownList).SelectedItem.Text
                        End If
                        DDL.Dispose()
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgBgtDepCode"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            DR("acvBgtDepCode") = DDL.SelectedValue
                            DR("acvBgtDepName") = DDL.SelectedItem.Text
                        End If
                        DDL.Dispose()
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgBiz"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            ' The business value outlayYear:bizCode sets both columns; the plan
                            ' and outlay parts below may overwrite acvOutlayYear.
                            strArray = DDL.SelectedValue.Split(":")
                            DR("acvOutlayYear") = strArray(0)
                            DR("acvBizCode") = strArray(1)
                            DR("BizName") = DDL.SelectedItem.Text
                        End If
                        DDL.Dispose()
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgPlanCate"), DropDownList)
                    If DDL IsNot Nothing Then
                        With DDL
                            If .SelectedValue <> "" Then
                                DR("acvPlanCateCode") = .SelectedValue
                                DR("plnCateName") = .SelectedItem.Text
                            Else
                                ' When nothing is selected server-side, the raw posted value of
                                ' the list is used, or "" when nothing was posted.
                                DR("acvPlanCateCode") = If(Request(DDL.UniqueID), "")
                            End If
                        End With
                    Else
                        Dim HIDB As HtmlControls.HtmlInputHidden
                        HIDB = CType(.Items(intI).FindControl("HTBdgPlanCateCode"), HtmlControls.HtmlInputHidden)
                        If HIDB IsNot Nothing Then
                            With HIDB
                                DR("acvPlanCateCode") = .Value
                            End With

                        End If
                        TB = CType(.Items(intI).FindControl("TBdgPlanCateName"), TextBox)
                        If TB IsNot Nothing Then
                            With TB
                                DR("plnCateName") = TB.Text
                            End With

                        End If
                    End If

                    DDL = CType(.Items(intI).FindControl("DDLdgPlan"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            ' The plan value has the form outlayYear:planCode, so "10:P01" gives
                            ' year 10 and code "P01".
                            strArray = DDL.SelectedValue.Split(":")
                            DR("acvOutlayYear") = strArray(0)
                            DR("acvPlanCode") = strArray(1)
                            If Session("_ShowCodeStyle") Is Nothing Then
                                Session("_ShowCodeStyle") = System.Configuration.ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                            End If
                            ' With ShowCodeStyle "1", a selected value that contains a space after
                            ' its first character is split there into alias and name. Otherwise
                            ' the item text becomes the name.
                            If Session("_ShowCodeStyle") = "1" Then
                                If DDL.SelectedValue.IndexOf(" ") > 0 Then
                                    Dim strPlanName() As String = DDL.SelectedValue.Split(" ")
                                    DR("PlanName") = strPlanName(1)
                                    DR("plnAliasNo") = strPlanName(0)
                                Else
                                    DR("PlanName") = DDL.SelectedItem.Text
                                End If
                            Else
                                DR("PlanName") = DDL.SelectedItem.Text
                            End If
                            DDL.Dispose()
                        Else
                            ' A posted value with ":" after its first character is split into year
                            ' and code, and the code also serves as the name. Otherwise the whole
                            ' value becomes both code and name.
                            Dim strDDLVal = If(Request(DDL.UniqueID), "")
                            If Trim(If(strDDLVal, "")).IndexOf(":") > 0 Then
                                strArray = strDDLVal.Split(":")
                                DR("acvOutlayYear") = Val(strArray(0))
                                DR("acvPlanCode") = strArray(1)
                                DR("PlanName") = strArray(1)
                            Else
                                DR("acvPlanCode") = strDDLVal
                                DR("PlanName") = strDDLVal
                            End If

                        End If
                    Else
                        Dim HTB As HtmlControls.HtmlInputHidden
                        HTB = CType(.Items(intI).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If HTB IsNot Nothing Then
                            With HTB
                                strArray = HTB.Value.Split(":")
                                DR("acvOutlayYear") = Val(strArray(0))
                                DR("acvPlanCode") = strArray(1)
                            End With


                        End If
                        TB = CType(.Items(intI).FindControl("TBdgPlanName"), TextBox)
                        If TB IsNot Nothing Then
                            With TB
                                ' The shown text is "code name", and only the second
                                ' space-separated part becomes the name: "P01 Road work" gives
                                ' "Road". With no space, the whole text is used.
                                strArray = TB.Text.Split(" ")
                                If UBound(strArray) > 0 Then
                                    DR("PlanName") = strArray(1)
                                Else
                                    DR("PlanName") = strArray(0)
                                End If
                            End With
                        End If
                    End If
                    DDL = CType(.Items(intI).FindControl("DDLdgOul"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            strArray = DDL.SelectedValue.Split(":")
                            DR("acvOutlayYear") = Val(strArray(0))
                            DR("acvOutlayCode") = strArray(1)
                            DR("OulName") = DDL.SelectedItem.Text
                            DDL.Dispose()
                        Else
                            Dim strDDLVal = If(Request(DDL.UniqueID), "")
                            If Trim(If(strDDLVal, "")).IndexOf(":") > 0 Then
                                strArray = strDDLVal.Split(":")
                                DR("acvOutlayYear") = Val(strArray(0))
                                DR("acvOutlayCode") = strArray(1)
                                DR("OulName") = strArray(1)
                            Else
                                DR("acvOutlayCode") = strDDLVal
                                DR("OulName") = strDDLVal
                            End If

                        End If
                    Else
                        Dim HTB As HtmlControls.HtmlInputHidden
                        HTB = CType(.Items(intI).FindControl("HTBdgOulCode"), HtmlControls.HtmlInputHidden)
                        If HTB IsNot Nothing Then
                            With HTB
                                strArray = HTB.Value.Split(":")
                                DR("acvOutlayYear") = Val(strArray(0))
                                DR("acvOutlayCode") = strArray(1)
                            End With

                        End If
                        TB = CType(.Items(intI).FindControl("TBdgOulName"), TextBox)
                        If TB IsNot Nothing Then
                            With TB
                                strArray = TB.Text.Split(" ")
                                If UBound(strArray) > 0 Then
                                    DR("OulName") = strArray(1)
                                Else
                                    DR("OulName") = strArray(0)
                                End If
                            End With
                        End If
                    End If

                    ' Thousands separators are removed before Val, so "1,200" gives 1200 and an
                    ' empty box gives 0.
                    DR("acvMoney") = Val(Replace(CType(.Items(intI).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))


                    TB = CType(.Items(intI).FindControl("TBdgAcvDateMemo"), TextBox)
                    If TB IsNot Nothing Then DR("acvDateMemo") = TB.Text

                    TB = CType(.Items(intI).FindControl("TBdgAcvMemo"), TextBox)
                    If TB IsNot Nothing Then DR("acvMemo") = TB.Text

                    CB = CType(.Items(intI).FindControl("CBdgPrePay"), CheckBox)
                    If CB IsNot Nothing Then DR("acvPrePayFlag") = IIf(CB.Checked = True, "1", "0")

                    ' The inspect value is read through the same helper library that bound it.
                    DR("inspect") = MyWebTool.GetCtrlVal(DataGrid2.Items(intI), "DDLdgInspect")

                    DDL = CType(.Items(intI).FindControl("DDLdgAcvCostKind"), DropDownList)
                    If DDL IsNot Nothing Then
                        If DDL.SelectedValue <> "" Then
                            DR("acvCostKind") = DDL.SelectedValue
                            DR("CostKindName") = DDL.SelectedItem.Text
                        End If
                        DDL.Dispose()
                    End If
                    Call objGrid2VisaDT.Rows.Add(DR)
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Runs after Page_Load has captured the posted edits, so the new rows are appended to them.
    ''' PreRender then shows the result.
    ''' </summary>
    Protected Sub BtnAddRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddRow.Click
        ' The quantity is clamped to 1..5 and written back to the box: "0" or non-numeric text
        ' becomes 1, and "9" becomes 5.
        Dim intQty As Integer = Val(TBQty.Text)
        If intQty < 1 Then
            intQty = 1
            TBQty.Text = intQty
        ElseIf intQty > 5 Then
            intQty = 5
            TBQty.Text = intQty
        End If

        Call AddRow(intQty, CBCopy.Checked)
    End Sub

    ''' <summary>
    ''' Starts a new entry. It resets the quantity, enables the buttons, fills the header list, and
    ''' then fetches with " And 1=2 ", a condition no row satisfies. That yields an empty table with
    ''' the visa schema, and one blank row is added to it.
    ''' </summary>
    Public Sub AddData()
        Call TxtClear()
        Call BtnAddStatus()
        Call LoadDDLData()

        objGrid2VisaDT = BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo,,,,,,,,, 0, , intCtrlAcmWordNum, strCtrlStageFlag, , " And 1=2 ")

        Call AddRow(1, False)
        ' Makes the next BindGrid2Data apply stored codes through SetItem.
        bolAddOldFlag = True

    End Sub

    ''' <summary>
    ''' Loads the stored rows of the record into the table for editing, and sets the flag so the
    ''' next bind applies their codes through SetItem.
    ''' </summary>
    Public Sub EditData()
        Call BtnAddStatus()
        Call LoadDDLData()

        objGrid2VisaDT = BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo,,,,,,,,, 0, , intCtrlAcmWordNum, strCtrlStageFlag)
        bolAddOldFlag = True
    End Sub

    ''' <summary>
    ''' Deletes every stored visa row of the record and clears the work mode, so PreRender rereads
    ''' from the database.
    ''' </summary>
    Public Sub DeleteData(Optional parSqlCm As SqlClient.SqlCommand = Nothing, Optional parTrans As SqlClient.SqlTransaction = Nothing)
        Call UpdateDeleteData(parTrans)
        strWorkStatus = ""
    End Sub

    ''' <summary>
    ''' These events pass ByRef arguments that the host fills in; with no handler the values stay
    ''' Nothing.
    ''' </summary>
    Public Event GetSuppliemtAcmNo(ByRef parSuppliemtAcmNo As Integer)
    Public Event GetTopWordNum(ByRef parTopWordNum As String)

    ''' <summary>
    ''' Save order: the table is rebuilt from the grid, validated, and then inserted (add mode) or
    ''' replaced (edit mode). A validation failure throws an exception whose message lists the
    ''' problems. The mode becomes "save" and the buttons lock only when the write returns "Y".
    ''' </summary>
    Public Sub SaveData(Optional parSqlCm As SqlClient.SqlCommand = Nothing, Optional parTrans As SqlClient.SqlTransaction = Nothing)

        Call SaveGrid2Data()

        Dim strCheckResult As String = CheckAllInputData(parTrans)
        If strCheckResult = "OK" Then
            If strWorkStatus = "add" Then
                Dim strTopWordNum As String
                Dim intActNum As Integer
                ' In add mode, when the host supplies a top word number, acvNo values are
                ' renumbered after the largest acvNo already stored for that number in the year.
                ' With a maximum of 4 and three rows, they become 5, 6 and 7.
                RaiseEvent GetTopWordNum(strTopWordNum)
                If Not If(strTopWordNum, "") = "" Then
                    Dim strSql As String
                    ' The word number is matched against acmTopWordNum, then acmSourWordNum, then
                    ' acmWordNum, taking the first that is not null. Single quotes in the value
                    ' are doubled.
                    strSql = " Select Max(acvNo) From  actMain M " & vbCrLf _
                           & "       Join actVisa V  On M.acmYear=V.acmYear And M.acmNo=V.acmNo " _
                           & " Where M.acmYear=" & intCtrlDefYear & "  And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)  ='" & Replace(strTopWordNum, "'", "''") & "'"
                    intActNum = MsDbFun.GetDbVal(strSql, , Nothing, parTrans)

                    For i As Integer = 0 To objGrid2VisaDT.Rows.Count - 1
                        objGrid2VisaDT.Rows(i).Item("acvNo") = intActNum + 1 + i
                    Next
                End If

                ' Failures are reported through the return value only when this method owns the
                ' transaction. With a caller's transaction, errors are rethrown to the caller.
                If UpdateAddData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            ElseIf strWorkStatus = "edit" Then

                If UpdateEditData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            End If
        Else
            ' The exception message holds every validation message, separated by line breaks.
            Throw New Exception(strCheckResult)
        End If
    End Sub

    ''' <summary>
    ''' Locks the buttons. The status "cancel" makes PreRender reread the stored rows, which
    ''' discards in-memory edits.
    ''' </summary>
    Public Sub CancelData()
        Call BtnSaveStatus()
        strWorkStatus = "cancel"
    End Sub

    ''' <summary>
    ''' Enables the controls used while entering rows: the header list, the add-row button, Btn1,
    ''' the copy box, the other-department box and the quantity. Absent optional controls are
    ''' skipped.
    ''' </summary>
    Public Sub BtnAddStatus()
        Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
        If Not objDDL Is Nothing Then objDDL.Enabled = True

        BtnAddRow.Enabled = True
        Btn1.Enabled = True
        CBCopy.Enabled = True
        Dim objCB As CheckBox = CType(FindControl("CBOtherBgtDep"), CheckBox)
        If Not objCB Is Nothing Then objCB.Enabled = True
        TBQty.Enabled = True
    End Sub

    ''' <summary>
    ''' Reverses BtnAddStatus, disabling the same controls after a save or cancel.
    ''' </summary>
    Public Sub BtnSaveStatus()
        Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
        If Not objDDL Is Nothing Then objDDL.Enabled = False

        BtnAddRow.Enabled = False
        Btn1.Enabled = False
        CBCopy.Enabled = False
        Dim objCB As CheckBox = CType(FindControl("CBOtherBgtDep"), CheckBox)
        If Not objCB Is Nothing Then objCB.Enabled = False
        TBQty.Enabled = False
    End Sub

    Public Sub TxtClear()
        TBQty.Text = "1"
    End Sub

    ''' <summary>
    ''' Removes outlay cache entries from index parCnt upward, keeping the first parCnt entries in
    ''' key order. With 5 entries and parCnt 2, indexes 4, 3 and 2 are removed. A negative parCnt
    ''' counts as 0. When no entries remain, both the outlay and the plan caches are removed from
    ''' view state.
    ''' </summary>
    Public Sub ClearVSOutlayDT(Optional parCnt As Integer = 0)
        If Not Me.ViewState("objOulSL") Is Nothing Then
            Dim objOulSL As SortedList = CType(Me.ViewState("objOulSL"), SortedList)

            If parCnt < 0 Then parCnt = 0

            ' Counting down keeps the indexes of the entries not yet removed valid.
            For intI As Integer = objOulSL.Count - 1 To parCnt Step -1
                objOulSL.RemoveAt(intI)
            Next
            If objOulSL.Count = 0 Then
                Me.ViewState.Remove("objOulSL")
                Me.ViewState.Remove("objPlanSL")
            End If

        End If
    End Sub

    Public Event GetAcmWordNum()
    ''' <summary>
    ''' The host returns the mark date as text in the form year/month through the ByRef argument.
    ''' </summary>
    Public Event GetAcmMarkDate(ByRef parAcmMarkDate As String)

    ''' <summary>
    ''' Returns "OK" or a set of messages joined with line breaks, most of them numbered by a
    ''' running count. Only rows not marked for deletion are checked, and values are read from the
    ''' grid controls and posted form data rather than from the table.
    ''' </summary>
    Private Function CheckAllInputData(Optional parTrans As SqlClient.SqlTransaction = Nothing)
        Dim strChkResult As String = ""
        Dim strReturn As String = ""
        Dim strPlanCheckResult As String = ""
        Dim objRptPlanSL As New SortedList
        Dim strActInfoAcmMarkDate As String = ""
        Dim intI As Integer

        RaiseEvent GetAcmWordNum()
        RaiseEvent GetAcmMarkDate(strActInfoAcmMarkDate)

        Dim strSaveEmptyOulFlag As String = System.Configuration.ConfigurationManager.AppSettings("SaveEmptyOulFlag")

        ' A connection is opened here only when no transaction is passed, and only that connection
        ' is closed at the end.
        Dim bolNewTrans As Boolean = False
        Dim objCn As SqlClient.SqlConnection
        If parTrans Is Nothing Then
            objCn = NewConn()
            objCn.Open()
            bolNewTrans = True
        Else
            objCn = parTrans.Connection
        End If

        Dim DDLOul As DropDownList
        Dim HTBdgPlanCode As HtmlControls.HtmlInputHidden
        Dim TBdgPlanName As TextBox
        Dim bolEmptyPCFlag As Boolean = False
        Dim objOulSL As New SortedList

        Dim intRecordCnt As Integer = 0
        With DataGrid2
            For intI = 0 To .Items.Count - 1
                Dim CBdgDel As CheckBox = CType(.Items(intI).FindControl("CBdgDel"), CheckBox)
                If CBdgDel.Checked = False Then

                    DDLOul = CType(.Items(intI).FindControl("DDLdgPlan"), DropDownList)
                    If DDLOul IsNot Nothing Then
                        ' A plan that is blank both in the selection and in the posted form value
                        ' gives a numbered "plan must not be blank" message, unless the check flag
                        ' is "9".
                        If DDLOul.SelectedValue = "" Then
                            If If(Request(DDLOul.UniqueID), "") = "" Then
                                If strCtrlCheckModFlag <> "9" Then
                                    If strChkResult <> "" Then strChkResult = strChkResult & vbCrLf
                                    intRecordCnt = intRecordCnt + 1
                                    strChkResult = strChkResult & intRecordCnt & ".計畫不得為空白，請重新選擇計畫。"
                                End If
                            End If
                        End If
                    Else
                        ' Without a plan list, an empty hidden plan code and an empty plan name
                        ' text each give their own numbered message.
                        HTBdgPlanCode = CType(.Items(intI).FindControl("HTBdgPlanCode"), HtmlControls.HtmlInputHidden)
                        If HTBdgPlanCode IsNot Nothing Then
                            If HTBdgPlanCode.Value = "" Then
                                If strChkResult <> "" Then strChkResult = strChkResult & vbCrLf
                                intRecordCnt = intRecordCnt + 1
                                strChkResult = strChkResult & intRecordCnt & ".計畫代碼不得為空白，請重新選擇計畫。"
                            End If
                        End If

                        TBdgPlanName = CType(.Items(intI).FindControl("TBdgPlanName"), TextBox)
                        If TBdgPlanName IsNot Nothing Then
                            If TBdgPlanName.Text = "" Then
                                If strChkResult <> "" Then strChkResult = strChkResult & vbCrLf
                                intRecordCnt = intRecordCnt + 1
                                strChkResult = strChkResult & intRecordCnt & ".計畫名稱不得為空白，請重新選擇計畫。"
                            End If
                        End If
                    End If

                    DDLOul = CType(.Items(intI).FindControl("DDLdgOul"), DropDownList)
                    If DDLOul IsNot Nothing Then
                        ' A list with at most one item and no selection has nothing to choose
                        ' from, so it is accepted. Otherwise an empty outlay gives an unnumbered
                        ' message, but only when SaveEmptyOulFlag is "0" and the check flag is not
                        ' "9".
                        If DDLOul.Items.Count <= 1 And DDLOul.SelectedValue = "" Then
                        ElseIf DDLOul.SelectedValue = "" Then
                            If strSaveEmptyOulFlag = "0" Then
                                If strCtrlCheckModFlag <> "9" Then
                                    If strChkResult <> "" Then strChkResult = strChkResult & vbCrLf
                                    strChkResult = strChkResult & "用途別不得為空白，請重新選擇用途別。"
                                End If
                            End If
                        End If
                    End If

                    DDLOul = CType(.Items(intI).FindControl("DDLdgOul"), DropDownList)
                    If DDLOul IsNot Nothing Then
                        ' For modes "2", "3" and "5", an empty outlay selection gives a numbered
                        ' message. The exception is a list with at most one item, nothing selected
                        ' and nothing posted.
                        If strCtrlModFlag = "2" OrElse strCtrlModFlag = "3" OrElse strCtrlModFlag = "5" Then
                            If DDLOul.Items.Count <= 1 And DDLOul.SelectedValue = "" AndAlso If(Request(DDLOul.UniqueID), "") = "" Then
                            Else
                                If DDLOul.SelectedValue = "" Then
                                    If strChkResult <> "" Then strChkResult = strChkResult & vbCrLf
                                    intRecordCnt = intRecordCnt + 1
                                    strChkResult = strChkResult & intRecordCnt & ".用途別不得為空白，請重新選擇用途別。"
                                End If
                            End If
                        Else

                        End If
                    End If

                End If

            Next

        End With

        If bolNewTrans Then
            Call MsDbFun.CloseConn(objCn)
        End If

        ' No messages means the data passed all checks, and "OK" is the value SaveData tests for.
        If If(strChkResult, "") = "" Then
            strChkResult = "OK"
        End If

        Return strChkResult
    End Function

    ''' <summary>
    ''' Inserts every table row inside a transaction. With no transaction passed, it opens its own,
    ''' commits it, and on error rolls back, shows the message and returns "N". With a caller's
    ''' transaction, it rethrows errors and leaves commit and cleanup to the caller.
    ''' </summary>
    Private Function UpdateAddData(Optional parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim objCn As SqlClient.SqlConnection
        Dim objTrans As SqlClient.SqlTransaction

        If parTrans Is Nothing Then
            objCn = NewConn()
            objCn.Open()
            objTrans = objCn.BeginTransaction
        Else
            objTrans = parTrans
            objCn = parTrans.Connection
        End If

        Dim objCm As SqlClient.SqlCommand = objCn.CreateCommand
        objCm.CommandType = CommandType.Text
        objCm.Connection = objCn
        objCm.Transaction = objTrans
        Try
            Dim bolGoNextYearFlag As Boolean = False
            Dim bolNotGoNextYearFlag As Boolean = False
            Dim intI As Integer
            For intI = 0 To objGrid2VisaDT.Rows.Count - 1
                With objGrid2VisaDT
                    ' Rows whose next-year flag is numerically above 0 are written through
                    ' ActVisa.InsertData into actVisaMore. Blank or "0" flags use the regular visa
                    ' insert.
                    If Val(.Rows.Item(intI).Item("acvNextYearFlag") & "") > 0 Then
                        DB.BaseSql.DAT.ActVisa.InsertData(.Rows.Item(intI).Item("acmYear"), .Rows.Item(intI).Item("acmNo"),
                                .Rows.Item(intI).Item("acvNo"), Val(.Rows.Item(intI).Item("acvBgtYear") & ""), Val(.Rows.Item(intI).Item("acvBgtMonth") & ""), .Rows.Item(intI).Item("acvPlanCode") & "", Val(.Rows.Item(intI).Item(
                                "acvOutlayYear") & ""), .Rows.Item(intI).Item("acvOutlayCode") & "", .Rows.Item(intI).Item("acvBgtSourceCode") & "", .Rows.Item(intI).Item("acvAccKind") & "", .Rows.Item(intI).Item("acvBizCode") & "", .Rows.Item(intI).Item("acvPrePayFlag") & "", Val(.Rows.Item(intI).Item("acvMoney") & ""), .Rows.Item(intI).Item("acvMemo") & "",
                                      0, .Rows.Item(intI).Item("Inspect") & "", , .Rows.Item(intI).Item("acvNextYearFlag") & "", parBgtDepCode:=.Rows.Item(intI).Item("acvBgtDepCode") & "", parPlanCate:=.Rows.Item(intI).Item("acvPlanCateCode") & "", parCostKind:=.Rows.Item(intI).Item("acvCostKind") & "", parWorkTab:="actVisaMore",
                                          parSqlCm:=objCm, parSqlCn:=objCn, parTrans:=objTrans)
                    Else
                        DB.BaseSql.DAT.BaseAct.InsertActVisaData(.Rows.Item(intI).Item("acmYear"), .Rows.Item(intI).Item("acmNo"),
                                .Rows.Item(intI).Item("acvNo"), Val(.Rows.Item(intI).Item("acvBgtYear") & ""), Val(.Rows.Item(intI).Item("acvBgtMonth") & ""), .Rows.Item(intI).Item("acvPlanCode") & "", Val(.Rows.Item(intI).Item(
                                "acvOutlayYear") & ""), .Rows.Item(intI).Item("acvOutlayCode") & "", .Rows.Item(intI).Item("acvBgtSourceCode") & "", .Rows.Item(intI).Item("acvAccKind") & "", .Rows.Item(intI).Item("acvBizCode") & "", .Rows.Item(intI).Item("acvPrePayFlag") & "", Val(.Rows.Item(intI).Item("acvMoney") & ""), .Rows.Item(intI).Item("acvMemo") & "",
                                      0, .Rows.Item(intI).Item("Inspect") & "", , .Rows.Item(intI).Item("acvNextYearFlag") & "",
                                        parBgtDepCode:=.Rows.Item(intI).Item("acvBgtDepCode") & "", parSqlCm:=objCm, parTrans:=objTrans, parSqlCn:=objCn,
                                        parPlanCate:=.Rows.Item(intI).Item("acvPlanCateCode") & "", parCostKind:=.Rows.Item(intI).Item("acvCostKind") & ""
                                          )
                    End If

                End With
            Next
            If parTrans Is Nothing Then objTrans.Commit()
            Return "Y"
        Catch exp As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(exp.Message)
                Return "N"
            Else
                Throw exp
            End If
        Finally
            If parTrans Is Nothing Then
                objCm.Dispose()
                objCn.Close()
                objCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes both the regular and the actVisaMore rows for the control's year and record number.
    ''' It owns the transaction in the same way as UpdateAddData.
    ''' </summary>
    Private Function UpdateDeleteData(Optional parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim objCn As SqlClient.SqlConnection
        Dim objTrans As SqlClient.SqlTransaction

        If parTrans Is Nothing Then
            objCn = NewConn()
            objCn.Open()
            objTrans = objCn.BeginTransaction
        Else
            objTrans = parTrans
            objCn = parTrans.Connection
        End If

        Dim objCm As SqlClient.SqlCommand = objCn.CreateCommand
        objCm.CommandType = CommandType.Text
        objCm.Connection = objCn
        objCm.Transaction = objTrans
        Try
            ' Both deletes share one transaction, so either both tables lose the record's rows or
            ' neither does.
            DB.BaseSql.DAT.BaseAct.DeleteActVisaData(intCtrlDefYear, intCtrlAcmNo, parTrans:=objTrans)
            DB.BaseSql.DAT.ActVisa.DeleteData(intCtrlDefYear, intCtrlAcmNo, parWorkTab:="actVisaMore", parTrans:=objTrans)
            If parTrans Is Nothing Then objTrans.Commit()
            Return "Y"
        Catch exp As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(exp.Message)
                Return "N"
            Else
                Throw exp
            End If
        Finally
            If parTrans Is Nothing Then
                objCm.Dispose()
                objCn.Close()
                objCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' An edit replaces all rows: it deletes them and then reinserts them under one transaction.
    ''' The transaction is passed down, so inner errors are rethrown and rolled back here, or by the
    ''' caller.
    ''' </summary>
    Private Function UpdateEditData(Optional parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim objCn As SqlClient.SqlConnection
        Dim objTrans As SqlClient.SqlTransaction

        If parTrans Is Nothing Then
            objCn = NewConn()
            objCn.Open()
            objTrans = objCn.BeginTransaction
        Else
            objTrans = parTrans
            objCn = parTrans.Connection
        End If

        Dim objCm As SqlClient.SqlCommand = objCn.CreateCommand
        objCm.CommandType = CommandType.Text
        objCm.Connection = objCn
        objCm.Transaction = objTrans
        Try

            ' Deletion runs first, so the reinserted set replaces the stored rows instead of being
            ' added to them.
            Call UpdateDeleteData(objTrans)
            Call UpdateAddData(objTrans)

            If parTrans Is Nothing Then objTrans.Commit()
            Return "Y"
        Catch exp As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(exp.Message)
                Return "N"
            Else
                Throw exp
            End If
        Finally
            If parTrans Is Nothing Then
                objCm.Dispose()
                objCn.Close()
                objCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Replaces the table with an empty schema table and refills it from the posted grid rows.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(sender As Object, e As EventArgs)
        objGrid2VisaDT = BaseAct.GetActVisaDT(intCtrlDefYear, intCtrlAcmNo,,,,,,,,, 0, , intCtrlAcmWordNum, strCtrlStageFlag, , " And 1=2 ")
        Call SaveGrid2Data()
    End Sub

    ''' <summary>
    ''' Checking the box lists all departments valid at the stop date without changing the
    ''' selection. Unchecking calls LoadDDLData, which goes back to the single own department unless
    ''' the mode flag is "2" or "3".
    ''' </summary>
    Protected Sub CBOtherBgtDep_CheckedChanged(sender As Object, e As EventArgs) Handles CBOtherBgtDep.CheckedChanged
        Dim strBgtDate As String = BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)
        Dim objDDL As DropDownList = CType(FindControl("DDLBgtDep"), DropDownList)
        If CBOtherBgtDep.Checked Then
            If Not objDDL Is Nothing Then
                Dim objDt As DataTable = BasicDataDT.GetDepDT(, , , strBgtDate)
                Call SetItems(objDDL, objDt, , , True)
            End If
        Else
            Call LoadDDLData()
        End If
    End Sub
End Class
