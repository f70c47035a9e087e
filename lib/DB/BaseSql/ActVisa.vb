Imports System.Data.SqlClient
Imports DB.DbHelp

Namespace DB.BaseSql.DAT
    ''' <summary>動支明細的寫入：parWorkTab = actVisa（本年度）或 actVisaMore（跨年度）。</summary>
    Public Class ActVisa

        ''' <summary>新增一筆動支明細；parAcmNoPrv 為 0 或空白時存 NULL（表示就是本筆動支）。</summary>
        Public Shared Sub InsertData(ByVal parAcmYear As Object, ByVal parAcmNo As Object, ByVal parAcvNo As Object, Optional ByVal parBgtYear As Object = Nothing, _
            Optional ByVal parBgtMonth As Object = Nothing, Optional ByVal parPlanCode As Object = Nothing, Optional ByVal parOutlayYear As Object = Nothing, _
            Optional ByVal parOutlayCode As Object = Nothing, Optional ByVal parBgtSourceCode As Object = Nothing, Optional ByVal parAccKind As Object = Nothing, _
            Optional ByVal parBizCode As Object = Nothing, Optional ByVal parPrePayFlag As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parMemo As Object = Nothing, Optional ByVal parAcmNoPrv As Object = Nothing, Optional ByVal parInspect As Object = Nothing, _
            Optional ByVal parDateMemo As Object = Nothing, Optional ByVal parNextYearFlag As Object = Nothing, Optional ByVal parBgtDepCode As Object = Nothing, _
            Optional ByVal parPlanCate As Object = Nothing, Optional ByVal parCostKind As Object = Nothing, Optional ByVal parWorkTab As String = "actVisa", _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            ' Only a positive whole number is kept as the previous acmNo. Val turns Nothing, "" or
            ' "abc" into 0, so those values and any negative value store NULL. The queries in
            ' BaseAct read a NULL through IsNull(acmNoPrv, acmNo) as the row's own acmNo. For
            ' example, "7" stores 7 and "0" stores NULL.
            Dim objNoPrv As Object = If(Val(parAcmNoPrv & "") > 0, CInt(Val(parAcmNoPrv & "")), DBNull.Value)
            ' Column names and values are matched by position, 21 of each, so an added column
            ' needs its value at the same index. The three key arguments go through CInt.
            ' parWorkTab is placed in the SQL text as the table name.
            InsertRow(parWorkTab, _
                New String() {"acmYear", "acmNo", "acvNo", "acvBgtYear", "acvBgtMonth", "acvPlanCode", "acvOutlayYear", "acvOutlayCode", "acvBgtSourceCode", _
                              "acvAccKind", "acvBizCode", "acvPrePayFlag", "acvMoney", "acvMemo", "acmNoPrv", "Inspect", "acvDateMemo", "acvNextYearFlag", _
                              "acvBgtDepCode", "acvPlanCateCode", "acvCostKind"}, _
                New Object() {CInt(parAcmYear), CInt(parAcmNo), CInt(parAcvNo), DbNum(parBgtYear), DbNum(parBgtMonth), DbStr(parPlanCode), DbNum(parOutlayYear), _
                              DbStr(parOutlayCode), DbStr(parBgtSourceCode), DbStr(parAccKind), DbStr(parBizCode), DbStr(parPrePayFlag), DbNum(parMoney), DbStr(parMemo), _
                              objNoPrv, DbStr(parInspect), DbStr(parDateMemo), DbStr(parNextYearFlag), DbStr(parBgtDepCode), DbStr(parPlanCate), DbStr(parCostKind)}, _
                ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>刪除一筆動支在 parWorkTab 的明細（parAcvNo &gt; 0 時只刪該行）。</summary>
        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcvNo As Integer = -1, _
            Optional ByVal parWorkTab As String = "actVisa", Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing)
            ToolsFun.MsDbFun.GetDbExec("Delete From " & parWorkTab & " Where acmYear=@acmYear And acmNo=@acmNo" & _
                If(parAcvNo > 0, " And acvNo=@acvNo", ""), Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acvNo", parAcvNo), _
                ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

    End Class
End Namespace
