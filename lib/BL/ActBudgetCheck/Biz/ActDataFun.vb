Imports System.Data.SqlClient

Namespace BL.ActBudgetCheck.Biz
    Public Class ActDataFun
        ''' <summary>The budget lines of application parAcmNo of year parYear, as DB.BaseSql.DAT.BaseAct.GetActVisaDT
        ''' lists them (actVisa and actVisaMore, by acvNo), with the columns the budget check needs, read in the
        ''' caller's transaction so that it sees the lines the save has written.</summary>
        Public Shared Function GetActVisaDT(ByVal parYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmNo", parAcmNo))
            Return ToolsFun.MsDbFun.GetDbTable(
                "SELECT V.acmYear, V.acmNo, V.acvNo, V.acmNoPrv, V.acvNextYearFlag, V.acvBgtYear, V.acvBgtDepCode, V.acvOutlayYear, V.acvBizCode, V.acvPlanCode, V.acvOutlayCode, V.acvMoney" &
                " FROM (SELECT * FROM actVisa UNION ALL SELECT * FROM actVisaMore) V WHERE V.acmYear = @acmYear AND V.acmNo = @acmNo ORDER BY V.acvNo",
                objParams, parConn, parTrans)
        End Function
    End Class
End Namespace
