Imports System.Data.SqlClient

Namespace BL.ActFun.Biz
    ''' <summary>Checks of an application's budget lines against the signed-in user's department and power.
    ''' A line's budget unit is its acvBgtDepCode, else the application's budget unit, else its work unit.</summary>
    Public Class DataChecker

        Private Const SqlLineDep As String = "ISNULL(NULLIF(V.acvBgtDepCode, ''), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo))"

        ''' <summary>How many budget lines of application parAcmWordNum (its actVisa lines, or those of re-sign
        ''' parAcmNo1 in actVisa1 when it is above 0) use a budget unit that user parUsrSysNo has no power over
        ''' under power number parUsePowerNo (actPowerDep); 0 = the user may change it. parPowerKind: the power set,
        ''' of which only the default one is kept.</summary>
        Public Shared Function CheckActNotPowerCnt(ByVal parYear As Integer, ByVal parAcmWordNum As String, ByVal parAcmNo1 As Integer, ByVal parUsrSysNo As Integer, ByVal parUsePowerNo As Integer, Optional ByVal parPowerKind As String = "Default") As Integer
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmWordNum", parAcmWordNum & ""))
            objParams.Add(New SqlParameter("@acmNo1", parAcmNo1))
            objParams.Add(New SqlParameter("@usrSysNo", parUsrSysNo))
            objParams.Add(New SqlParameter("@usePowerNo", parUsePowerNo))
            Return CInt(ToolsFun.MsDbFun.GetDbVal(
                "SELECT COUNT(*) FROM " & If(parAcmNo1 > 0, "actVisa1", "actVisa") & " V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo" &
                " WHERE M.acmYear = @acmYear AND M.acmWordNum = @acmWordNum" & If(parAcmNo1 > 0, " AND V.acmNo1 = @acmNo1", "") &
                " AND " & SqlLineDep & " NOT IN (SELECT dptCode FROM actPowerDep WHERE usrSysNo = @usrSysNo AND usePowerNo = @usePowerNo)",
                objParams))
        End Function

        ''' <summary>How many budget lines of application parAcmNo use another unit's budget than parDepNo; 0 = the
        ''' department's approval may be given (and is given automatically after a save in mode 5).</summary>
        Public Shared Function CheckAutoDepPassByDepUser(ByVal parYear As Integer, ByVal parAcmNo As Object, ByVal parDepNo As String, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            Return CountOtherDepLines(parYear, parAcmNo, parDepNo, False, parConn, parTrans)
        End Function

        ''' <summary>How many budget lines of application parAcmNo use another unit's budget than parDepNo while the
        ''' application is already approved by the unit (acmUnitPassFlag 1); above 0 = it may no longer be changed there.</summary>
        Public Shared Function CheckDepPassByOtherDep(ByVal parYear As Integer, ByVal parAcmNo As Integer, ByVal parDepNo As String, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            Return CountOtherDepLines(parYear, parAcmNo, parDepNo, True, parConn, parTrans)
        End Function

        Private Shared Function CountOtherDepLines(ByVal parYear As Integer, ByVal parAcmNo As Object, ByVal parDepNo As String, ByVal parPassedOnly As Boolean, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As Integer
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmNo", CInt(Val(parAcmNo & ""))))
            objParams.Add(New SqlParameter("@dptCode", parDepNo & ""))
            Return CInt(ToolsFun.MsDbFun.GetDbVal(
                "SELECT COUNT(*) FROM actVisa V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo" &
                " WHERE M.acmYear = @acmYear AND M.acmNo = @acmNo AND " & SqlLineDep & " <> @dptCode" &
                If(parPassedOnly, " AND ISNULL(M.acmUnitPassFlag, '0') = '1'", ""),
                objParams, parConn, parTrans))
        End Function

    End Class
End Namespace
