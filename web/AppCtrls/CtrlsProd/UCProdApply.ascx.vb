Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.AppCtrls

    ''' <summary>
    ''' 產品明細控件：申請單 (acmNo1 = 0) 或再簽 (acmNo1 > 0) 的請購明細 (品名、廠商、數量、單價、金額)，存於 actMainProdItem。
    ''' 新增/修改狀態時明細取自畫面 (DataGrid2 的 view state 與送回的值)，其他狀態時每次顯示前由資料庫重讀。
    ''' 存檔與刪除都在頁面的交易內進行。
    ''' </summary>
    Public Class UCProdApply
        Inherits System.Web.UI.UserControl

        Protected WithEvents LBFormName As Label
        Protected WithEvents TBQty As TextBox
        Protected WithEvents BtnAddRow As Button
        ''' <summary>
        ''' The grid's item template holds the controls found by ID: CBdgDel, TBdgPrdName,
        ''' TBdgPrdFac, TBdgPrdQty and TBdgPrdPrice.
        ''' </summary>
        Protected WithEvents DataGrid2 As DataGrid
        Protected WithEvents LBTotalMoney As Label

        ''' <summary>
        ''' "add" and "edit" make the grid the source of the lines and allow SaveData to write.
        ''' Every other value means the lines are read from actMainProdItem.
        ''' </summary>
        Private strWorkStatus As String
        Private intCtrlDefYear As Integer
        Private intCtrlAcmNo As Integer
        Private intCtrlAcmNo1 As Integer = 0     '主單為 0；再簽頁面在沒有目前再簽時也給 0 (未再簽)，此時顯示申請單本身的明細
        '頁面也設定月份與付款年度/序號，明細的鍵只用年度、acmNo、acmNo1
        Private intCtrlDefMonth As Integer
        Private intCtrlPayYear As Integer
        Private strCtrlPayNo As String
        ''' <summary>
        ''' This is a per-request cache, where Nothing means "not built yet in this request".
        ''' GetLinesDT fills it on first use, and it may still contain blank rows so the grid can
        ''' show them.
        ''' </summary>
        Private objGrid2DT As DataTable          '明細 (prdNo, prdName, prdFac, prdQty, prdPrice, prdMoney)

#Region "頁面設定值"
        WriteOnly Property SetWorkStatus() As String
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

        WriteOnly Property SetDefAcmNo1() As Integer
            Set(value As Integer)
                intCtrlAcmNo1 = value
            End Set
        End Property

        WriteOnly Property SetDefPayYear() As Integer
            Set(value As Integer)
                intCtrlPayYear = value
            End Set
        End Property

        WriteOnly Property SetDefPayNo() As String
            Set(value As String)
                strCtrlPayNo = value
            End Set
        End Property

        '表單名稱 (請購單/請修單)，作為明細標題
        WriteOnly Property SetFormName() As String
            Set(value As String)
                ' An empty or Nothing value leaves the label's existing text in place.
                If value & "" <> "" Then LBFormName.Text = value
            End Set
        End Property
#End Region

#Region "取值"
        '有內容的明細筆數 (空白列與勾選刪除的列不算)
        ReadOnly Property GetGrid2Cnt() As Integer
            Get
                ' Each getter below re-filters the cached table. None of them reads the grid or
                ' the database directly except through GetLinesDT.
                Return GetLines().Count
            End Get
        End Property

        ReadOnly Property GetProdTotalMoney() As Double
            Get
                ' The sum over no lines is 0.
                Return GetLines().Sum(Function(r) CDbl(r("prdMoney")))
            End Get
        End Property

        ReadOnly Property GetMaxProdQty() As Double
            Get
                Dim objLines = GetLines()
                ' This guard is needed because Max throws on an empty sequence.
                If objLines.Count = 0 Then Return 0
                Return objLines.Max(Function(r) CDbl(r("prdQty")))
            End Get
        End Property

        '核定廠商：明細中各廠商，依出現順序以「、」相連 (作為受款人)
        ReadOnly Property GetAcmProdFac() As String
            Get
                ' For lines with suppliers A, B, A and one blank, the result is "A、B". Blank
                ' suppliers are skipped.
                Return String.Join("、", GetFacs())
            End Get
        End Property

        ReadOnly Property GetAcmProdMoney() As Double
            Get
                Return GetProdTotalMoney
            End Get
        End Property

        ReadOnly Property GetAcmProdFac1() As String
            Get
                ' Only the first three distinct suppliers get their own slot. A fourth or later
                ' supplier appears only in GetAcmProdFac and the total money.
                Return GetFac(0)
            End Get
        End Property

        ReadOnly Property GetAcmProdFac2() As String
            Get
                Return GetFac(1)
            End Get
        End Property

        ReadOnly Property GetAcmProdFac3() As String
            Get
                Return GetFac(2)
            End Get
        End Property

        ReadOnly Property GetAcmProdMoney1() As Double
            Get
                Return GetFacMoney(0)
            End Get
        End Property

        ReadOnly Property GetAcmProdMoney2() As Double
            Get
                Return GetFacMoney(1)
            End Get
        End Property

        ReadOnly Property GetAcmProdMoney3() As Double
            Get
                Return GetFacMoney(2)
            End Get
        End Property

        Private Function GetLines() As List(Of DataRow)
            ' Blank rows are dropped only from this result. They remain in objGrid2DT, so the grid
            ' still renders them.
            Return GetLinesDT().Rows.Cast(Of DataRow)().Where(Function(r) Not IsBlankRow(r)).ToList()
        End Function

        ''' <summary>
        ''' 本次要求的明細：新增/修改狀態時第一次用到才由畫面讀取 (此時頁面已套用送回的值；
        ''' 在 Page_Load 才載入本控件的頁面，送回的值要到 Load 之後才套用)，其他狀態時由資料庫讀取。
        ''' </summary>
        Private Function GetLinesDT() As DataTable
            If objGrid2DT Is Nothing Then
                ' While editing, the posted grid is the source, so edits made in the browser are
                ' kept. Otherwise the stored lines are used.
                If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                    Call SaveGrid2Data()
                Else
                    objGrid2DT = LoadLinesDT()
                End If
            End If
            Return objGrid2DT
        End Function

        Private Function GetFacs() As List(Of String)
            ' The comparison is exact and case-sensitive, so "Abc" and "abc" count as two
            ' suppliers.
            Return GetLines().Select(Function(r) CStr(r("prdFac"))).Where(Function(s) s <> "").Distinct().ToList()
        End Function

        Private Function GetFac(ByVal parIdx As Integer) As String
            Dim objFacs = GetFacs()
            ' An index past the number of suppliers yields "", which GetFacMoney turns into 0.
            Return If(parIdx < objFacs.Count, objFacs(parIdx), "")
        End Function

        '第 parIdx 個廠商的明細金額合計
        Private Function GetFacMoney(ByVal parIdx As Integer) As Double
            Dim strFac As String = GetFac(parIdx)
            If strFac = "" Then Return 0
            ' For lines (A, 100), (B, 50) and (A, 30), GetFacMoney(0) = 130, GetFacMoney(1) = 50
            ' and GetFacMoney(2) = 0.
            Return GetLines().Where(Function(r) CStr(r("prdFac")) = strFac).Sum(Function(r) CDbl(r("prdMoney")))
        End Function
#End Region

        Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
            Dim bolEdit As Boolean = (strWorkStatus = "add" OrElse strWorkStatus = "edit")
            ' Outside editing, the cache is replaced by a fresh database read on every render. Any
            ' rows added to it during the request are therefore not shown.
            If Not bolEdit Then objGrid2DT = LoadLinesDT()

            ' All rows are bound, blank ones included, so rows just added by BtnAddRow appear
            ' empty and ready for input.
            DataGrid2.DataSource = GetLinesDT()
            DataGrid2.DataBind()
            For Each objItem As DataGridItem In DataGrid2.Items
                For Each strID As String In New String() {"CBdgDel", "TBdgPrdName", "TBdgPrdFac", "TBdgPrdQty", "TBdgPrdPrice"}
                    ' In view mode every cell control, including the delete checkbox, is disabled.
                    CType(objItem.FindControl(strID), WebControl).Enabled = bolEdit
                Next
            Next
            LBTotalMoney.Text = Format(GetProdTotalMoney, "#,0.##")

            If bolEdit Then
                Call BtnAddStatus()
            Else
                Call BtnSaveStatus()
            End If
        End Sub

        ''' <summary>
        ''' Rows are added only by LoadLinesDT, AddRow and SaveGrid2Data, and each supplies a
        ''' non-null value for every column. The CStr and CDbl casts elsewhere therefore never meet
        ''' DBNull.
        ''' </summary>
        Private Function NewLinesDT() As DataTable
            Dim objDT As New DataTable
            With objDT.Columns
                .Add("prdNo", GetType(Integer))
                .Add("prdName", GetType(String))
                .Add("prdFac", GetType(String))
                .Add("prdQty", GetType(Double))
                .Add("prdPrice", GetType(Double))
                .Add("prdMoney", GetType(Double))
            End With
            Return objDT
        End Function

        Private Function KeyParams() As DbClass.ParameterCollection
            Dim objParams As New DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", intCtrlDefYear))
            objParams.Add(New SqlParameter("@acmNo", intCtrlAcmNo))
            objParams.Add(New SqlParameter("@acmNo1", intCtrlAcmNo1))
            Return objParams
        End Function

        '讀取目前單據的明細；沒有目前單據時為空表
        Private Function LoadLinesDT() As DataTable
            Dim objDT As DataTable = NewLinesDT()
            ' With no acmNo the table stays empty, so the grid shows no lines.
            If intCtrlAcmNo <= 0 Then Return objDT

            Dim objDbDT As DataTable = MsDbFun.GetDbTable(
                "SELECT prdNo, prdName, prdFac, prdQty, prdPrice, prdMoney FROM actMainProdItem " &
                "WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1 ORDER BY prdNo", KeyParams())
            For Each objRow As DataRow In objDbDT.Rows
                ' Nulls become "" or 0, and money is taken as stored rather than recomputed from
                ' quantity and price.
                objDT.Rows.Add(Val(objRow("prdNo") & ""), objRow("prdName") & "", objRow("prdFac") & "",
                               Val(objRow("prdQty") & ""), Val(objRow("prdPrice") & ""), Val(objRow("prdMoney") & ""))
            Next
            Return objDT
        End Function

        Private Function IsBlankRow(ByVal parRow As DataRow) As Boolean
            ' prdMoney is not checked. A row with only a price, or only a name, still counts as a
            ' line.
            Return CStr(parRow("prdName")) = "" AndAlso CStr(parRow("prdFac")) = "" AndAlso CDbl(parRow("prdQty")) = 0 AndAlso CDbl(parRow("prdPrice")) = 0
        End Function

        ''' <summary>
        ''' The cache must already exist when this runs: BtnAddRow_Click builds it through
        ''' GetLinesDT, and AddData through NewLinesDT. prdNo continues from the current row count.
        ''' </summary>
        Private Sub AddRow(Optional ByVal parQty As Integer = 1)
            Dim intI As Integer
            For intI = 1 To parQty
                objGrid2DT.Rows.Add(objGrid2DT.Rows.Count + 1, "", "", 0, 0, 0)
            Next
        End Sub

        ''' <summary>把畫面上的明細讀回 objGrid2DT；勾選刪除的列略過，金額 = 數量 × 單價。</summary>
        Public Sub SaveGrid2Data()
            ' Numbering restarts here. For rows 1, 2 and 3 with row 2 ticked for deletion, the
            ' result is rows 1 and 2.
            objGrid2DT = NewLinesDT()
            For Each objItem As DataGridItem In DataGrid2.Items
                If Not CType(objItem.FindControl("CBdgDel"), CheckBox).Checked Then
                    ' Commas are stripped first, because Val stops at the first comma: "1,200"
                    ' would give 1. Non-numeric text gives 0. For example, quantity "3" and price
                    ' "1,200.5" give money 3601.5.
                    Dim dblQty As Double = Val(Replace(CType(objItem.FindControl("TBdgPrdQty"), TextBox).Text, ",", ""))
                    Dim dblPrice As Double = Val(Replace(CType(objItem.FindControl("TBdgPrdPrice"), TextBox).Text, ",", ""))
                    objGrid2DT.Rows.Add(objGrid2DT.Rows.Count + 1,
                                        Trim(CType(objItem.FindControl("TBdgPrdName"), TextBox).Text),
                                        Trim(CType(objItem.FindControl("TBdgPrdFac"), TextBox).Text),
                                        dblQty, dblPrice, dblQty * dblPrice)
                End If
            Next
        End Sub

        Private Sub BtnAddRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddRow.Click
            ' The count is clamped to 1..5. Text such as "abc" becomes 1, and "9" becomes 5.
            Dim intQty As Integer = Val(TBQty.Text)
            If intQty < 1 Then
                intQty = 1
            ElseIf intQty > 5 Then
                intQty = 5
            End If
            TBQty.Text = intQty
            ' This builds the cache from the posted grid before adding rows, so the existing edits
            ' survive alongside the new empty rows.
            Call GetLinesDT()
            Call AddRow(intQty)
        End Sub

        ''' <summary>
        ''' A new form starts with one empty line.
        ''' </summary>
        Public Sub AddData()
            TBQty.Text = "1"
            objGrid2DT = NewLinesDT()
            Call AddRow(1)
            Call BtnAddStatus()
        End Sub

        Public Sub EditData()
            ' The first render after EditData shows the stored lines. Later postbacks while
            ' editing read them back from the grid.
            objGrid2DT = LoadLinesDT()
            Call BtnAddStatus()
        End Sub

        Public Sub CancelData()
            ' Clearing the cache and setting "cancel" makes the next PreRender reload the stored
            ' lines.
            objGrid2DT = Nothing
            Call BtnSaveStatus()
            strWorkStatus = "cancel"
        End Sub

        Public Sub BtnAddStatus()
            BtnAddRow.Enabled = True
            TBQty.Enabled = True
        End Sub

        Public Sub BtnSaveStatus()
            BtnAddRow.Enabled = False
            TBQty.Enabled = False
        End Sub

        ''' <summary>新增/修改狀態時以畫面明細取代資料庫中目前單據的明細 (在頁面的交易內)。</summary>
        Public Sub SaveData(Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tran As SqlTransaction = Nothing)
            If strWorkStatus <> "add" AndAlso strWorkStatus <> "edit" Then Exit Sub
            ' With no acmNo there is no key to write under, so nothing is saved.
            If intCtrlAcmNo <= 0 Then Exit Sub

            ' The lines are captured before DeleteData so the blank-row filter runs on the cached
            ' data.
            Dim objLines = GetLines()
            Call DeleteData(cmd, tran)
            ' prdNo is reassigned from 1 on save. Cached rows 1 (blank), 2 and 3 are stored as
            ' prdNo 1 and 2.
            Dim intNo As Integer = 0
            For Each objRow As DataRow In objLines
                intNo += 1
                Dim objParams As DbClass.ParameterCollection = KeyParams()
                objParams.Add(New SqlParameter("@prdNo", intNo))
                objParams.Add(New SqlParameter("@prdName", CStr(objRow("prdName"))))
                objParams.Add(New SqlParameter("@prdFac", CStr(objRow("prdFac"))))
                objParams.Add(New SqlParameter("@prdQty", CDbl(objRow("prdQty"))))
                objParams.Add(New SqlParameter("@prdPrice", CDbl(objRow("prdPrice"))))
                objParams.Add(New SqlParameter("@prdMoney", CDbl(objRow("prdMoney"))))
                MsDbFun.GetDbExec(
                    "INSERT INTO actMainProdItem (acmYear, acmNo, acmNo1, prdNo, prdName, prdFac, prdQty, prdPrice, prdMoney) " &
                    "VALUES (@acmYear, @acmNo, @acmNo1, @prdNo, @prdName, @prdFac, @prdQty, @prdPrice, @prdMoney)",
                    objParams, Nothing, tran)
            Next
            ' After saving, the add-row controls are disabled. The "save" status makes the next
            ' render reload the stored lines.
            Call BtnSaveStatus()
            strWorkStatus = "save"
        End Sub

        ''' <summary>刪除目前單據的明細 (在頁面的交易內)；工作狀態不變，修改時頁面會接著呼叫 SaveData。</summary>
        Public Sub DeleteData(Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tran As SqlTransaction = Nothing)
            ' With no acmNo there are no lines to remove, so nothing is deleted.
            If intCtrlAcmNo <= 0 Then Exit Sub
            MsDbFun.GetDbExec("DELETE FROM actMainProdItem WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1",
                              KeyParams(), Nothing, tran)
        End Sub

    End Class

End Namespace
