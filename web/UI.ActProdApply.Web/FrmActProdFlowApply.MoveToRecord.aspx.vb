Imports ToolsFun.ComFun
Imports MyDBTools.DBFun
Imports MyClassLibrary.DBUtility
Imports MyClassLibrary
Imports DB.ActComFun.DAT
Imports TM.Controller

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reloads the whole list for the month range and selects the record found either by number
    ''' within the default year or by word number. The grid is then paged so that row is visible.
    ''' The number takes precedence whenever it is above zero.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0)
        Dim DTb As New DataTable
        Dim intNum As Integer

        ' A month of 0 means none was given, so both ends of the range fall back to the selected
        ' sort month.
        If parSMonth = 0 Then parSMonth = DDLSortMonth.SelectedValue
        If parEMonth = 0 Then parEMonth = DDLSortMonth.SelectedValue

        ' The flag picks which LoadGrid1Data parameter receives the selected department.
        If CDbl(strLoadSortDepFlag) = 0 Then
            DTb = LoadGrid1Data(-1, Nothing, parSMonth, parEMonth, DDLSortDep.SelectedValue, Nothing, Nothing, parWhereTxt, TBOrderTxt.Value)
        Else
            DTb = LoadGrid1Data(-1, Nothing, parSMonth, parEMonth, Nothing, DDLSortDep.SelectedValue, Nothing, parWhereTxt, TBOrderTxt.Value)
        End If

        With DTb
            If .Rows.Count > 0 Then
                For intNum = 0 To .Rows.Count - 1
                    ' When neither a number above zero nor a word number is given, no row can
                    ' match, and the message is shown after the last row.
                    If parAcmNo > 0 Then
                        If .Rows(intNum).Item("acmYear") = intDefYear And .Rows(intNum).Item("acmNo") = parAcmNo Then
                            DataGrid1.DataSource = DTb
                            ' Example: with PageSize 10, row 23 gives page 2 and selected index 3.
                            DataGrid1.SelectedIndex = intNum Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intNum \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intNum))
                            objCtrl2.SetDefAcmNo = .Rows(intNum).Item("acmNo")
                            Exit For
                        End If
                    ElseIf parAcmWordNum <> Nothing Then
                        If .Rows(intNum).Item("acmWordNum") = parAcmWordNum Then
                            DataGrid1.DataSource = DTb
                            DataGrid1.SelectedIndex = intNum Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intNum \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(intNum))
                            objCtrl2.SetDefAcmNo = .Rows(intNum).Item("acmNo")
                            Exit For
                        End If
                    End If
                    ' Reached only when no earlier row matched, because a match exits the loop
                    ' first.
                    If intNum = .Rows.Count - 1 Then
                        ToolsFun.WebMsgFun.Show("無法移動到該筆資料。")
                    End If
                Next
            Else
                ToolsFun.WebMsgFun.Show("無法移動到該筆資料。")
            End If
        End With

        DTb.Dispose() : DTb = Nothing
    End Sub

End Class
