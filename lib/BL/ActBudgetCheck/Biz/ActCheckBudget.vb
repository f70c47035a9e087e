Imports System.Data.SqlClient

Namespace BL.ActBudgetCheck.Biz
    Public Class ActCheckBudget
        ''' <summary>Budget check of a save, run in its transaction after the lines are written: throws, with one
        ''' line per overspent plan / outlay code, when the lines of every application on the plans and outlay
        ''' codes of parDT's rows (the lines before and after the save) exceed their budget (DB.LSBAct.DAT.CheckBudget);
        ''' the caller then shows the message and rolls back. parCheckType names the save; the rule is the same for all.</summary>
        Public Shared Sub CheckOverBudget(ByVal parDT As DataTable, ByVal parCheckType As EnumFun.ActBudgetCheckType, ByVal parConn As SqlConnection, Optional ByVal parCmd As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            If parTrans Is Nothing AndAlso parCmd IsNot Nothing Then parTrans = parCmd.Transaction
            Dim strMsg As String = DB.LSBAct.DAT.CheckBudget.GetOverBudgetMsg(parDT, parConn, parTrans)
            If strMsg <> "" Then Throw New Exception("預算不足，無法儲存：" & vbCrLf & strMsg)
        End Sub
    End Class
End Namespace
