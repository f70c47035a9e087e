Imports System.Data.SqlClient

Namespace DB.ActComFun.DAT
    ''' <summary>Search by application number, the plan/outlay check of the unit approval, and acmNoPrv of the budget lines.</summary>
    Public Module CoreFun

        ''' <summary>Finds application parAcmWordNum of year parYear as the list of the page shows it (kind parKidNum,
        ''' budget kind parBgtKind when given; parDataKind "M" = applications): returns "OK" with, ByRef, the department
        ''' to list (its work unit, or its budget unit when parLoadSortDepFlag is not 0), its month (acmMonth, also as
        ''' the month range parEMonth / parSMonth to load) and the pass state that the list of mode parModFlag filters on
        ''' (2 accounting, 3 secretary, 5 unit approval, else the menu's SortPassStage: accounting by default on the
        ''' main pages, unit approval on the re-sign pages); else the message to show: unknown number, another department's
        ''' application (outside modes 2 and 3, which list every department), or, when parShowNotUnitPass is 0 in
        ''' modes 2 and 3, not yet approved by the unit.</summary>
        Public Function ChkSearchAcmWordNumM(ByVal parYear As Integer, ByVal parAcmWordNum As String, ByVal parModFlag As String, ByVal parDepNo As String, ByVal parKidNum As String, ByVal parBgtKind As String, ByVal parDataKind As String, ByVal parLoadSortDepFlag As String, ByVal parShowNotUnitPass As String, ByRef parFindDep As String, ByRef parMonth As Integer, ByRef parEMonth As Integer, ByRef parSMonth As Integer, ByRef parPassFlag As String) As String
            Dim strMsg As String = ChkSearch(parYear, Trim(parAcmWordNum & ""), -1, parModFlag, parDepNo, parKidNum, parBgtKind, parLoadSortDepFlag, parShowNotUnitPass, parFindDep, parMonth, parPassFlag)
            If strMsg = "OK" Then parEMonth = parMonth : parSMonth = parMonth
            Return strMsg
        End Function

        ''' <summary>ChkSearchAcmWordNumM for the re-sign pages: parAcmWordNum is an application number, or
        ''' "number-n" for its re-sign n. The application's work unit also matches through its assigned units
        ''' (actMainAss) and its re-signs' work units, as in the re-sign list; the pass state is that of re-sign n
        ''' (of the last re-sign when no n is given). parBaseKidNum is not needed for the search.</summary>
        Public Function ChkSearchAcmWordNumM1(ByVal parYear As Integer, ByVal parAcmWordNum As String, ByVal parModFlag As String, ByVal parDepNo As String, ByVal parKidNum As String, ByVal parBgtKind As String, ByVal parBaseKidNum As String, ByVal parLoadSortDepFlag As String, ByVal parShowNotUnitPass As String, ByRef parFindDep As String, ByRef parMonth As Integer, ByRef parPassFlag As String) As String
            Dim aryNum() As String = Trim(parAcmWordNum & "").Split("-"c)
            Return ChkSearch(parYear, Trim(aryNum(0)), If(aryNum.Length > 1, CInt(Val(aryNum(1))), 0), parModFlag, parDepNo, parKidNum, parBgtKind, parLoadSortDepFlag, parShowNotUnitPass, parFindDep, parMonth, parPassFlag)
        End Function

        ' parAcmNo1: -1 = the application's own pass state, 0 = its last re-sign's, n = re-sign n's (which must exist)
        Private Function ChkSearch(ByVal parYear As Integer, ByVal parAcmWordNum As String, ByVal parAcmNo1 As Integer, ByVal parModFlag As String, ByVal parDepNo As String, ByVal parKidNum As String, ByVal parBgtKind As String, ByVal parLoadSortDepFlag As String, ByVal parShowNotUnitPass As String, ByRef parFindDep As String, ByRef parMonth As Integer, ByRef parPassFlag As String) As String
            Dim blnSub As Boolean = parAcmNo1 >= 0
            Dim strR As String = If(blnSub, "M1", "M") ' the row whose pass state counts
            Dim strSql As String =
                "SELECT M.acmNo, " & If(blnSub, "M1.acmNo1", "0") & " AS acmNo1, M.acmMonth, M.acmWorkUnitNo, ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo) AS BgtUnitNo," &
                " ISNULL(" & strR & ".acmUnitPassFlag, '0') AS UnitPassFlag, ISNULL(" & strR & ".acmPassFlag, '0') AS PassFlag," &
                " ISNULL((SELECT MIN(ISNULL(MP.acmProdAssFlag, '0')) FROM actMainProd MP WHERE MP.acmYear = M.acmYear AND MP.acmNo = M.acmNo), '0') AS ProdAssFlag"
            If blnSub Then
                strSql &= ", (SELECT COUNT(*) FROM actMainAss MA WHERE MA.acmYear = M.acmYear AND MA.acmNo = M.acmNo AND MA.assWorkUnitNo = @dptCode)" &
                    " + (SELECT COUNT(*) FROM actMain1 X WHERE X.acmYear = M.acmYear AND X.acmNo = M.acmNo AND X.acmWorkUnitNo = @dptCode) AS OtherWorkCnt" &
                    " FROM actMain M LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo AND M1.acmNo1 = " &
                    If(parAcmNo1 > 0, "@acmNo1", "(SELECT MAX(X.acmNo1) FROM actMain1 X WHERE X.acmYear = M.acmYear AND X.acmNo = M.acmNo)")
            Else
                strSql &= ", 0 AS OtherWorkCnt FROM actMain M"
            End If
            strSql &= " WHERE M.acmYear = @acmYear AND M.acmWordNum = @acmWordNum AND ISNULL(M.acmKidNum, '') = @acmKidNum" &
                If(Trim(parBgtKind & "") <> "", " AND ISNULL(M.acmBgtKind, '0') = @acmBgtKind", "")
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmWordNum", parAcmWordNum))
            objParams.Add(New SqlParameter("@acmNo1", parAcmNo1))
            objParams.Add(New SqlParameter("@acmKidNum", parKidNum & ""))
            objParams.Add(New SqlParameter("@acmBgtKind", Trim(parBgtKind & "")))
            objParams.Add(New SqlParameter("@dptCode", parDepNo & ""))
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable(strSql, objParams)
            If objDT.Rows.Count = 0 OrElse (parAcmNo1 > 0 AndAlso IsDBNull(objDT.Rows(0)("acmNo1"))) Then
                Return "查無動支編號：" & parAcmWordNum & If(parAcmNo1 > 0, "-" & parAcmNo1, "") & " 的資料。"
            End If
            Dim objRow As DataRow = objDT.Rows(0)
            Dim blnWorkUnit As Boolean = (Val(parLoadSortDepFlag & "") = 0)
            Dim strDep As String = objRow(If(blnWorkUnit, "acmWorkUnitNo", "BgtUnitNo")) & ""
            Dim blnAll As Boolean = (parModFlag = "2" OrElse parModFlag = "3")
            If Not blnAll AndAlso strDep <> parDepNo Then
                If Not blnWorkUnit OrElse CInt(objRow("OtherWorkCnt")) = 0 Then Return "動支編號：" & parAcmWordNum & " 不屬於本單位，無法查詢。"
                strDep = parDepNo
            End If
            If blnAll AndAlso parShowNotUnitPass = "0" AndAlso objRow("UnitPassFlag") & "" <> "1" Then
                Return "動支編號：" & parAcmWordNum & " 尚未經單位審核。"
            End If
            parFindDep = strDep
            parMonth = CInt(Val(objRow("acmMonth") & ""))
            Dim strStage As String = If(parModFlag = "2" OrElse parModFlag = "3", parModFlag, If(parModFlag = "5", "1", MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("SortPassStage")))
            If strStage = "" AndAlso Not blnSub Then strStage = "2"
            parPassFlag = objRow(If(strStage = "2", "PassFlag", If(strStage = "3", "ProdAssFlag", "UnitPassFlag"))) & ""
            Return "OK"
        End Function

        ''' <summary>The work unit of re-sign "number-n" (parAcmWordNum), "" when there is none.</summary>
        Public Function GetM1AcmWorkUnitNoData(ByVal parYear As Integer, ByVal parAcmWordNum As String) As String
            Dim aryNum() As String = Trim(parAcmWordNum & "").Split("-"c)
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmWordNum", Trim(aryNum(0))))
            objParams.Add(New SqlParameter("@acmNo1", If(aryNum.Length > 1, CInt(Val(aryNum(1))), 0)))
            Return ToolsFun.MsDbFun.GetDbVal("SELECT M1.acmWorkUnitNo FROM actMain1 M1 JOIN actMain M ON M.acmYear = M1.acmYear AND M.acmNo = M1.acmNo" &
                " WHERE M.acmYear = @acmYear AND M.acmWordNum = @acmWordNum AND M1.acmNo1 = @acmNo1", objParams) & ""
        End Function

        ''' <summary>Check of the unit approval of application parAcmNo (parAcmWordNum when parAcmNo is empty):
        ''' "OK" when every budget line (actVisa, actVisaMore) has a plan and an outlay code and no plan or outlay code it uses is
        ''' over budget (DB.LSBAct.DAT.CheckBudget), else the message to show.</summary>
        Public Function ChkPlanOulDataM(ByVal parYear As Integer, ByVal parAcmNo As Object, ByVal parAcmWordNum As String) As String
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmNo", CInt(Val(parAcmNo & ""))))
            objParams.Add(New SqlParameter("@acmWordNum", parAcmWordNum & ""))
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable(
                "SELECT V.acmYear, V.acvNo, V.acvOutlayYear, V.acvPlanCode, V.acvOutlayCode FROM (SELECT * FROM actVisa UNION ALL SELECT * FROM actVisaMore) V" &
                " JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo" &
                " WHERE M.acmYear = @acmYear AND " & If(Val(parAcmNo & "") > 0, "M.acmNo = @acmNo", "M.acmWordNum = @acmWordNum") & " ORDER BY V.acvNo", objParams)
            For intI As Integer = 0 To objDT.Rows.Count - 1
                If Trim(objDT.Rows(intI)("acvPlanCode") & "") = "" OrElse Trim(objDT.Rows(intI)("acvOutlayCode") & "") = "" Then
                    Return "第 " & (intI + 1) & " 筆動支明細未填計畫代碼或用途別，無法審核。"
                End If
            Next
            Dim strOver As String = DB.LSBAct.DAT.CheckBudget.GetOverBudgetMsg(objDT, Nothing, Nothing)
            If strOver <> "" Then Return "本筆資料超出預算，無法審核：" & vbCrLf & strOver
            Return "OK"
        End Function

        ''' <summary>Links application parAcmNo's budget lines (actVisa, actVisaMore) to the application they continue:
        ''' acmNoPrv = the acmNo of top number parAcmTopWordNum in the same year, or the application's own acmNo when it
        ''' has no top number. Runs in the caller's transaction.</summary>
        Public Sub UpdateAcmNoPrvInActVisa(ByVal parYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmTopWordNum As String, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction)
            If parTrans Is Nothing AndAlso parCmd IsNot Nothing Then parTrans = parCmd.Transaction
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@acmYear", parYear))
            objParams.Add(New SqlParameter("@acmNo", parAcmNo))
            objParams.Add(New SqlParameter("@acmTopWordNum", Trim(parAcmTopWordNum & "")))
            Dim objPrv As Object = Nothing
            If Trim(parAcmTopWordNum & "") <> "" Then
                objPrv = ToolsFun.MsDbFun.GetDbVal("SELECT MIN(acmNo) FROM actMain WHERE acmYear = @acmYear AND acmWordNum = @acmTopWordNum", objParams, parConn, parTrans)
            End If
            objParams.Add(New SqlParameter("@acmNoPrv", If(objPrv, parAcmNo)))
            For Each strTab As String In New String() {"actVisa", "actVisaMore"}
                ToolsFun.MsDbFun.GetDbExec("UPDATE " & strTab & " SET acmNoPrv = @acmNoPrv WHERE acmYear = @acmYear AND acmNo = @acmNo", objParams, parConn, parTrans)
            Next
        End Sub

    End Module
End Namespace
