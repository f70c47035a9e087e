Imports System.Data.SqlClient

Namespace DB.ActComFun.DAT
    Public Class ActDataStatus
        ''' <summary>How many payments (actPay) of application parAcmNo (found by parAcmWordNum when parAcmNo is empty),
        ''' of its re-sign parAcmNo1 only when that is above 0, accounting has approved on their own (acpPassFlag 1; the
        ''' automatic temporary payment, acpAutoFlag 1, follows the application's approval and is not counted), as text;
        ''' "0" = the accounting approval of the application may still be withdrawn.</summary>
        Public Shared Function ChkPayDataPassStatus(ByVal parYear As Integer, ByVal parAcmNo As String, ByVal parAcmWordNum As String, Optional ByVal parAcmNo1 As Integer = 0) As String
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmNo", CInt(Val(parAcmNo & ""))))
            objParams.Add(New SqlParameter("@acmWordNum", parAcmWordNum & ""))
            objParams.Add(New SqlParameter("@acmNo1", parAcmNo1))
            Return CStr(ToolsFun.MsDbFun.GetDbVal(
                "SELECT COUNT(*) FROM actPay P JOIN actMain M ON M.acmYear = P.acmYear AND M.acmNo = P.acmNo" &
                " WHERE M.acmYear = @acmYear AND " & If(Val(parAcmNo & "") > 0, "M.acmNo = @acmNo", "M.acmWordNum = @acmWordNum") &
                If(parAcmNo1 > 0, " AND ISNULL(P.acmNo1, 0) = @acmNo1", "") & " AND ISNULL(P.acpPassFlag, '0') = '1' AND ISNULL(P.acpAutoFlag, '0') <> '1'",
                objParams))
        End Function
    End Class
End Namespace
