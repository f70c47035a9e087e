Imports System.Data.SqlClient

Namespace DB.LSBAct.DAT
    ''' <summary>Budget figures: the budget of a plan's outlay code (plnPlanOutlay.pooMoney) and of the plan
    ''' (plnPlanCode.plnMoney) per code version (= budget year), against the money of every application's
    ''' budget lines (actVisa, actVisaMore) on them.</summary>
    Public Class CheckBudget

        ' the budget lines of every application: this year's (actVisa) and those on next year's budget (actVisaMore)
        Private Const SqlLines As String = "(SELECT acmYear, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney FROM actVisa UNION ALL SELECT acmYear, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney FROM actVisaMore)"

        ' the budgets of one plan and outlay code and the lines' money on them; no row = the plan is not in that code version
        Private Const SqlPlanOutlay As String =
            "SELECT P.plnMoney, O.pooMoney," &
            " (SELECT SUM(V.acvMoney) FROM " & SqlLines & " V WHERE ISNULL(V.acvOutlayYear, V.acmYear) = @codCodeVer AND V.acvPlanCode = @plnPlanCode AND V.acvOutlayCode = @oulOutlayCode) AS OulUsedMoney," &
            " (SELECT SUM(V.acvMoney) FROM " & SqlLines & " V WHERE ISNULL(V.acvOutlayYear, V.acmYear) = @codCodeVer AND V.acvPlanCode = @plnPlanCode) AS PlanUsedMoney" &
            " FROM plnPlanCode P LEFT JOIN plnPlanOutlay O ON O.codCodeVer = P.codCodeVer AND O.plnPlanCode = P.plnPlanCode AND O.oulOutlayCode = @oulOutlayCode" &
            " WHERE P.codCodeVer = @codCodeVer AND P.plnPlanCode = @plnPlanCode"

        ''' <summary>The overspends of the plans and outlay codes that parDT's budget lines (columns acvOutlayYear
        ''' or acmYear, acvPlanCode, acvOutlayCode) use, one line of text each; "" when every one is within its
        ''' budget. An outlay code without a budget under its plan has a budget of 0; a plan without plnMoney has no
        ''' limit of its own. Lines without a plan or outlay code are skipped.</summary>
        Friend Shared Function GetOverBudgetMsg(ByVal parDT As DataTable, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As String
            Dim strMsg As String = ""
            Dim objDone As New List(Of String)
            If parDT Is Nothing Then Return strMsg
            For Each objRow As DataRow In parDT.Rows
                If objRow.RowState = DataRowState.Deleted Then Continue For
                Dim intVer As Integer = CInt(Val(If(parDT.Columns.Contains("acvOutlayYear"), objRow("acvOutlayYear") & "", "")))
                If intVer = 0 Then intVer = CInt(Val(objRow("acmYear") & ""))
                Dim strPlan As String = Trim(objRow("acvPlanCode") & "")
                Dim strOul As String = Trim(objRow("acvOutlayCode") & "")
                If strPlan = "" OrElse strOul = "" OrElse objDone.Contains(intVer & ":" & strPlan & ":" & strOul) Then Continue For
                objDone.Add(intVer & ":" & strPlan & ":" & strOul)

                Dim objParams As New ToolsFun.DbClass.ParameterCollection
                objParams.Add(New SqlParameter("@codCodeVer", intVer))
                objParams.Add(New SqlParameter("@plnPlanCode", strPlan))
                objParams.Add(New SqlParameter("@oulOutlayCode", strOul))
                Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable(SqlPlanOutlay, objParams, parConn, parTrans)
                Dim strOver As String = ""
                If objDT.Rows.Count = 0 Then
                    strOver = "計畫代碼：" & strPlan & " 不在 " & intVer & " 年度的預算中"
                Else
                    With objDT.Rows(0)
                        Dim dblOulBgt As Double = Num(.Item("pooMoney"))
                        Dim dblOulUsed As Double = Num(.Item("OulUsedMoney"))
                        Dim dblPlanUsed As Double = Num(.Item("PlanUsedMoney"))
                        If dblOulUsed > dblOulBgt Then
                            strOver = "計畫代碼：" & strPlan & ";用途別：" & strOul & " 超出預算（預算 " & Format(dblOulBgt, "#,0.##") & "，已動支 " & Format(dblOulUsed, "#,0.##") & "）"
                        ElseIf Not IsDBNull(.Item("plnMoney")) AndAlso dblPlanUsed > Num(.Item("plnMoney")) Then
                            strOver = "計畫代碼：" & strPlan & " 超出計畫預算（預算 " & Format(Num(.Item("plnMoney")), "#,0.##") & "，已動支 " & Format(dblPlanUsed, "#,0.##") & "）"
                        End If
                    End With
                End If
                If strOver <> "" Then
                    If strMsg <> "" Then strMsg &= vbCrLf
                    strMsg &= strOver
                End If
            Next
            Return strMsg
        End Function

        ' a money value read back (NULL = 0), rounded to cents: sums may come back as floating point
        Private Shared Function Num(ByVal parVal As Object) As Double
            If parVal Is Nothing OrElse IsDBNull(parVal) Then Return 0
            Return Math.Round(CDbl(parVal), 2)
        End Function

        ''' <summary>Writes the budget figures of year parYear's plans and outlay codes (of unit parDepCode, or of
        ''' every unit when it is Nothing) with the lines' money on them into bgtCheckTmp, dated parDate, under a
        ''' new batch number, and returns that number. Batches of earlier dates are removed first.</summary>
        Public Shared Function SaveToTmpTable(ByVal parDate As Date, ByVal parDepCode As String, ByVal parYear As Integer, ByVal parConn As SqlConnection, Optional ByVal parTrans As SqlTransaction = Nothing) As String
            Dim strBatNo As String = Guid.NewGuid().ToString("N")
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@tmpBatNo", strBatNo))
            objParams.Add(New SqlParameter("@tmpDate", SqlDbType.DateTime) With {.Value = parDate.Date})
            objParams.Add(New SqlParameter("@codCodeVer", parYear))
            objParams.Add(New SqlParameter("@dptCode", If(parDepCode, "")))
            ToolsFun.MsDbFun.GetDbExec("DELETE FROM bgtCheckTmp WHERE tmpDate < @tmpDate", objParams, parConn, parTrans)
            ToolsFun.MsDbFun.GetDbExec(
                "INSERT INTO bgtCheckTmp (tmpBatNo, tmpDate, codCodeVer, dptCode, plnPlanCode, oulOutlayCode, pooMoney, tmpUsedMoney)" &
                " SELECT @tmpBatNo, @tmpDate, O.codCodeVer, P.dptCode, O.plnPlanCode, O.oulOutlayCode, O.pooMoney," &
                " ISNULL((SELECT SUM(V.acvMoney) FROM " & SqlLines & " V WHERE ISNULL(V.acvOutlayYear, V.acmYear) = O.codCodeVer AND V.acvPlanCode = O.plnPlanCode AND V.acvOutlayCode = O.oulOutlayCode), 0)" &
                " FROM plnPlanOutlay O JOIN plnPlanCode P ON P.codCodeVer = O.codCodeVer AND P.plnPlanCode = O.plnPlanCode" &
                " WHERE O.codCodeVer = @codCodeVer" & If(String.IsNullOrEmpty(parDepCode), "", " AND P.dptCode = @dptCode"),
                objParams, parConn, parTrans)
            Return strBatNo
        End Function

    End Class
End Namespace
