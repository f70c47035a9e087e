Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.AppCtrls

    ''' <summary>
    ''' 產品總計控件：申請單 (acmNo1 = 0) 或再簽 (acmNo1 > 0) 的核定廠商、金額、數量、報價日期與報價審核 (秘書確認)，
    ''' 存於 actMainProd 的一列。總計值由頁面經 GetAcmProdFac 事件自產品明細控件取得，審核勾選經 GetCBStatus 取自頁面，
    ''' 顯示單據時以 SetQuotFlag 把已存的審核狀態交回頁面。存檔與刪除都在頁面的交易內進行。
    ''' </summary>
    Public Class UCActMainProd
        Inherits System.Web.UI.UserControl

        ''' <summary>
        ''' The supplier, money and quantity labels are display-only. ShowValues fills them, either
        ''' from the page's totals while editing or from the stored row otherwise.
        ''' </summary>
        Protected WithEvents LBAcmProdFac As Label
        Protected WithEvents LBAcmProdMoney As Label
        Protected WithEvents LBAcmProdQty As Label
        Protected WithEvents TBAcmQuotDate As TextBox

        '頁面在 GetAcmProdFac 事件中填入的總計值
        Public strAcmProdFac As String
        ''' <summary>
        ''' The per-supplier slots 1 to 3 and their money are never displayed. Only SaveData writes
        ''' them, after the GetAcmProdFac handler has filled them.
        ''' </summary>
        Public strAcmProdFac1 As String
        Public strAcmProdFac2 As String
        Public strAcmProdFac3 As String
        Public dblAcmProdMoney As Double
        Public dblAcmProdMoney1 As Double
        Public dblAcmProdMoney2 As Double
        Public dblAcmProdMoney3 As Double
        Public dblAcmProdQty As Double
        Public strCtrlModFlag As String        '3：秘書室，報價日期在非編輯狀態也可輸入

        ''' <summary>
        ''' "add" and "edit" switch PreRender to live totals and let SaveData write. This class
        ''' itself sets only "save" and "cancel". Any other value, including Nothing, is treated as
        ''' viewing stored data.
        ''' </summary>
        Private strWorkStatus As String
        Private intCtrlDefYear As Integer
        Private intCtrlAcmNo As Integer
        Private intCtrlAcmNo1 As Integer = 0   '主單為 0；再簽頁面在沒有目前再簽時也給 0 (未再簽)，此時顯示申請單本身的總計

        ''' <summary>
        ''' A handler must fill the public total fields before it returns. This event is raised in
        ''' PreRender while editing and again in SaveData.
        ''' </summary>
        Public Event GetAcmProdFac()
        ''' <summary>
        ''' The page writes back through the ByRef arguments: "1" for approved, the approving user
        ''' and the date text. Values it leaves untouched keep the caller's defaults.
        ''' </summary>
        Public Event GetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        Public Event SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        ''' <summary>
        ''' The event has no arguments, so a handler can change the key only through the SetDef…
        ''' properties. It is raised before SaveData reads the key.
        ''' </summary>
        Public Event GetCurrentAcmNo1Val()

        ''' <summary>
        ''' These setters only assign plain fields, which are not carried between requests, so the
        ''' page must set them on each request before PreRender or SaveData.
        ''' </summary>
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

        '報價日期 (畫面輸入的文字，頁面自行轉換)
        ReadOnly Property GetAcmQuotDate() As String
            Get
                Return TBAcmQuotDate.Text
            End Get
        End Property

        ''' <summary>
        ''' Only acmNo is checked, because acmNo1 = 0 is a valid key (the main form).
        ''' </summary>
        Private Function HasRecord() As Boolean
            Return intCtrlAcmNo > 0
        End Function

        ''' <summary>
        ''' A new collection is built on every call, so SaveData can append its own parameters
        ''' without altering the ones passed to DeleteData.
        ''' </summary>
        Private Function KeyParams() As DbClass.ParameterCollection
            Dim objParams As New DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", intCtrlDefYear))
            objParams.Add(New SqlParameter("@acmNo", intCtrlAcmNo))
            objParams.Add(New SqlParameter("@acmNo1", intCtrlAcmNo1))
            Return objParams
        End Function

        ''' <summary>
        ''' PreRender runs after the page's event handlers, so the totals shown while editing
        ''' include changes made in this postback. In other states the values are reread from
        ''' actMainProd.
        ''' </summary>
        Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
            If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                '編輯中：顯示產品明細目前的總計
                RaiseEvent GetAcmProdFac()
                Call ShowValues(strAcmProdFac, dblAcmProdMoney, dblAcmProdQty)
                TBAcmQuotDate.Enabled = True
            Else
                Call ShowCurrentData()
                TBAcmQuotDate.Enabled = (strCtrlModFlag = "3")
            End If
        End Sub

        ''' <summary>
        ''' Nothing becomes "" through the concatenation. With "#,0.##", 1234.5 shows as "1,234.5",
        ''' 1000 as "1,000" and 0 as "0".
        ''' </summary>
        Private Sub ShowValues(ByVal parFac As String, ByVal parMoney As Double, ByVal parQty As Double)
            LBAcmProdFac.Text = parFac & ""
            LBAcmProdMoney.Text = Format(parMoney, "#,0.##")
            LBAcmProdQty.Text = Format(parQty, "#,0.##")
        End Sub

        '顯示目前單據已存的總計，並把已存的報價審核狀態交回頁面 (沒有總計列時頁面的勾選不變)
        Private Sub ShowCurrentData()
            Dim objDT As DataTable = Nothing
            If HasRecord() Then
                objDT = MsDbFun.GetDbTable(
                    "SELECT acmProdFac, acmProdMoney, acmProdQty, acmQuotDate, acmProdAssFlag, acmProdAssDate, acmProdAssUser " &
                    "FROM actMainProd WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1", KeyParams())
            End If
            ' With no acmNo, or no stored row, the labels show an empty supplier and 0 totals, and
            ' the quote date is cleared.
            If objDT Is Nothing OrElse objDT.Rows.Count = 0 Then
                Call ShowValues("", 0, 0)
                TBAcmQuotDate.Text = ""
                Exit Sub
            End If

            With objDT.Rows(0)
                ' Concatenating "" turns DBNull into "", and Val("") is 0, so null money or
                ' quantity displays as 0.
                Call ShowValues(.Item("acmProdFac") & "", Val(.Item("acmProdMoney") & ""), Val(.Item("acmProdQty") & ""))
                TBAcmQuotDate.Text = .Item("acmQuotDate") & ""

                Dim strDate As String = ""
                ' A DBNull or non-date value leaves the date text empty.
                If IsDate(.Item("acmProdAssDate")) Then strDate = Format(CDate(.Item("acmProdAssDate")), "yyyy/MM/dd HH:mm:ss")
                ' Any flag other than "1", including null, is sent to the page as "0".
                Dim strQuot As String = If(.Item("acmProdAssFlag") & "" = "1", "1", "0")
                Dim strUser As String = .Item("acmProdAssUser") & ""
                Dim dblMoney As Double = Val(.Item("acmProdMoney") & "")
                ' The ByRef arguments are locals, so any changes the handler makes to them are
                ' discarded here.
                RaiseEvent SetQuotFlag(strQuot, strUser, strDate, "", dblMoney)
            End With
        End Sub

        Public Sub AddData()
            Call ShowValues("", 0, 0)
            TBAcmQuotDate.Text = ""
            Call BtnAddStatus()
        End Sub

        Public Sub EditData()
            Call BtnAddStatus()
        End Sub

        ''' <summary>
        ''' Setting the status to "cancel" makes the next PreRender reload the stored row instead of
        ''' asking the page for totals.
        ''' </summary>
        Public Sub CancelData()
            Call BtnSaveStatus()
            strWorkStatus = "cancel"
        End Sub

        Public Sub BtnAddStatus()
            TBAcmQuotDate.Enabled = True
        End Sub

        Public Sub BtnSaveStatus()
            TBAcmQuotDate.Enabled = (strCtrlModFlag = "3")
        End Sub

        ''' <summary>新增/修改狀態時寫入目前單據的總計與報價審核 (在頁面的交易內)。</summary>
        Public Sub SaveData(Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tran As SqlTransaction = Nothing)
            ' In any other status this returns without touching the database.
            If strWorkStatus <> "add" AndAlso strWorkStatus <> "edit" Then Exit Sub
            '再簽頁面：取得 (新增時才產生的) 再簽序號
            RaiseEvent GetCurrentAcmNo1Val()
            If Not HasRecord() Then Exit Sub

            ' The event is raised again so the stored totals match the detail grid as it stands at
            ' save time.
            RaiseEvent GetAcmProdFac()
            Dim strQuot As String = "0", strUser As String = "", strDate As String = ""
            RaiseEvent GetCBStatus(strQuot, strUser, strDate)

            ' Delete-then-insert keeps at most one row per key. Because both use the page's
            ' transaction, the page can undo them together.
            Call DeleteData(cmd, tran)

            Dim objParams As DbClass.ParameterCollection = KeyParams()
            objParams.Add(New SqlParameter("@acmProdFac", strAcmProdFac & ""))
            objParams.Add(New SqlParameter("@acmProdFac1", strAcmProdFac1 & ""))
            objParams.Add(New SqlParameter("@acmProdFac2", strAcmProdFac2 & ""))
            objParams.Add(New SqlParameter("@acmProdFac3", strAcmProdFac3 & ""))
            objParams.Add(New SqlParameter("@acmProdMoney", dblAcmProdMoney))
            objParams.Add(New SqlParameter("@acmProdMoney1", dblAcmProdMoney1))
            objParams.Add(New SqlParameter("@acmProdMoney2", dblAcmProdMoney2))
            objParams.Add(New SqlParameter("@acmProdMoney3", dblAcmProdMoney3))
            objParams.Add(New SqlParameter("@acmProdQty", dblAcmProdQty))
            objParams.Add(New SqlParameter("@acmQuotDate", Trim(TBAcmQuotDate.Text)))
            ' When not approved, the row stores flag "0", a NULL date and an empty user. When
            ' approved with date text that IsDate rejects, the row stores flag "1" with a NULL
            ' date.
            objParams.Add(New SqlParameter("@acmProdAssFlag", If(strQuot = "1", "1", "0")))
            Dim objDate As New SqlParameter("@acmProdAssDate", SqlDbType.DateTime)
            objDate.Value = If(strQuot = "1" AndAlso IsDate(strDate), CType(CDate(strDate), Object), DBNull.Value)
            objParams.Add(objDate)
            objParams.Add(New SqlParameter("@acmProdAssUser", If(strQuot = "1", strUser & "", "")))
            MsDbFun.GetDbExec(
                "INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmProdFac, acmProdFac1, acmProdFac2, acmProdFac3, " &
                "acmProdMoney, acmProdMoney1, acmProdMoney2, acmProdMoney3, acmProdQty, acmQuotDate, acmProdAssFlag, acmProdAssDate, acmProdAssUser) " &
                "VALUES (@acmYear, @acmNo, @acmNo1, @acmProdFac, @acmProdFac1, @acmProdFac2, @acmProdFac3, " &
                "@acmProdMoney, @acmProdMoney1, @acmProdMoney2, @acmProdMoney3, @acmProdQty, @acmQuotDate, @acmProdAssFlag, @acmProdAssDate, @acmProdAssUser)",
                objParams, Nothing, tran)

            ' After saving, the quote date becomes read-only again unless the flag is "3". The
            ' "save" status makes the next PreRender show the stored row.
            Call BtnSaveStatus()
            strWorkStatus = "save"
        End Sub

        ''' <summary>刪除目前單據的總計列 (在頁面的交易內)；工作狀態不變，修改時頁面會接著呼叫 SaveData。</summary>
        Public Sub DeleteData(Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tran As SqlTransaction = Nothing)
            ' With no acmNo there is no row to remove, so nothing is deleted.
            If Not HasRecord() Then Exit Sub
            MsDbFun.GetDbExec("DELETE FROM actMainProd WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1", KeyParams(), Nothing, tran)
        End Sub

    End Class

End Namespace
