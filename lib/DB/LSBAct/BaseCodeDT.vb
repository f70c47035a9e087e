Imports DB.DbHelp

Namespace DB.LSBAct.DAT
    ''' <summary>單位可用的預算代碼（版本 codCodeVer = 民國預算年度）。頁面傳入的選取欄位與 WHERE 片段以別名 A 撰寫：
    ''' 計畫 A = plnPlanCode（codCodeVer, plnPlanCode, plnCategory, dptCode...）；用途別 A = 計畫的用途別（codCodeVer, plnPlanCode, dptCode,
    ''' plnCategory, oulOutlayCode, oulOutlayName, pooMoney）。停用日在 parStopDate 之前的計畫不列。</summary>
    Public Module BaseCodeDT

        ' 頁面給的條件有的以 And 開頭（" AND (A.oulOutlayCode ...)"），有的沒有（" A.plnCategory Like '%_2'"）
        Private Function AndCond(ByVal parWhereTxt As String) As String
            Dim strW As String = Trim(parWhereTxt & "")
            If strW = "" Then Return ""
            ' Blank text, including Nothing, adds no condition. Examples: " AND (A.x=1)" trims to
            ' "AND (A.x=1)", passes the case-insensitive test and comes back as " AND (A.x=1)". "
            ' A.plnCategory Like '%_2'" becomes " And (A.plnCategory Like '%_2')".
            If strW.StartsWith("And ", StringComparison.OrdinalIgnoreCase) OrElse strW.StartsWith("And(", StringComparison.OrdinalIgnoreCase) Then Return " " & strW
            Return " And (" & strW & ")"
        End Function

        Private Function StopCond(ByVal parStopDate As Object) As String
            ' The condition is written against alias P, and GetDepPlanDT rewrites it to A. It
            ' appears only for a parsable date, while callers always pass @stop, as DBNull when it
            ' is unused.
            If DbDate(parStopDate) Is DBNull.Value Then Return ""
            Return " And (P.plnStopDate Is Null Or P.plnStopDate>=@stop)"
        End Function

        ''' <summary>單位 parDepCode 在年度 parYear 有計畫的業務：Code = "年度:業務代碼"、Name。</summary>
        Public Function GetDepBizDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal parDepCode As String = Nothing, Optional ByVal parStopDate As Object = Nothing) As DataTable
            ' STR pads the year to ten characters and LTRIM strips that padding, so year 115 with
            ' bizCode "01" gives the Code "115:01". A business is listed once however many plans
            ' it has, and only if at least one of the unit's plans passes the stop-date test.
            Return ToolsFun.MsDbFun.GetDbTable("Select LTRIM(STR(B.codCodeVer))+':'+B.bizCode As Code, B.bizCode+' '+B.bizName As Name, B.bizCode, B.bizName From codBizCode B" & _
                " Where B.codCodeVer=@year And B.bizCode In (Select P.bizCode From plnPlanCode P Where P.codCodeVer=@year And P.dptCode=@dep" & StopCond(parStopDate) & ")" & _
                " Order By B.bizCode", Prms("@year", parYear, "@dep", parDepCode & "", "@stop", DbDate(parStopDate)))
        End Function

        ''' <summary>單位 parDepCode 在年度 parYear 的計畫：Code = "年度" &amp; parSep &amp; "計畫代碼"、Name；parWhereTxt 為另加的條件（別名 A，可不以 And 開頭）。</summary>
        Public Function GetDepPlanDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal parStopDate As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal parSep As String = ":", Optional ByVal par8 As Boolean = False, Optional ByVal par9 As Integer = 1, _
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Boolean = False, _
            Optional ByVal par13 As Boolean = False) As DataTable
            ' The separator is bound as @sep, with Nothing treated as ":", so parSep "-" gives
            ' Codes like "115-P01". Replacing "P." with "A." points the stop condition at this
            ' query's alias.
            Return ToolsFun.MsDbFun.GetDbTable("Select LTRIM(STR(A.codCodeVer))+@sep+A.plnPlanCode As Code, A.plnPlanCode+' '+A.plnPlanName As Name," & _
                " A.plnPlanCode, A.plnPlanName, A.plnAliasNo, A.plnCategory, A.bizCode, A.plnMoney From plnPlanCode A" & _
                " Where A.codCodeVer=@year And A.dptCode=@dep" & StopCond(parStopDate).Replace("P.", "A.") & AndCond(parWhereTxt) & " Order By A.plnPlanCode", _
                Prms("@year", parYear, "@dep", parDepCode & "", "@sep", If(parSep, ":"), "@stop", DbDate(parStopDate)))
        End Function

        ''' <summary>單位 parDepCode 的計畫 parPlanCode 在年度 parYear 可用的用途別；parSelect 為選取欄位（頁面給 Code、Name），
        ''' parOutlayLike 有值時用途別代碼 Like 它，parWhereTxt 接在條件之後（別名 A）。</summary>
        Public Function GetDepPlanOutlayDT(Optional ByVal parSelect As String = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOutlayLike As String = Nothing, Optional ByVal parStopDate As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal parSep As String = ":", Optional ByVal par9 As Boolean = False, _
            Optional ByVal par10 As Integer = 1, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal par12 As Object = Nothing, _
            Optional ByVal par13 As Boolean = True) As DataTable
            ' A blank parSelect selects A.*, which is the seven columns of the derived table.
            ' Order By 1 sorts by whichever column is selected first, so the order depends on
            ' parSelect.
            Dim strSql As String = "Select " & If(Trim(parSelect & "") <> "", parSelect, " A.* ") & " From (" & _
                "Select PO.codCodeVer, PO.plnPlanCode, P.dptCode, P.plnCategory, PO.oulOutlayCode, O.oulOutlayName, PO.pooMoney" & _
                " From plnPlanOutlay PO Join plnPlanCode P On P.codCodeVer=PO.codCodeVer And P.plnPlanCode=PO.plnPlanCode" & _
                " Join oulOutlayCode O On O.codCodeVer=PO.codCodeVer And O.oulOutlayCode=PO.oulOutlayCode" & _
                " Where PO.codCodeVer=@year And P.dptCode=@dep And PO.plnPlanCode=@plan" & StopCond(parStopDate) & ") A" & _
                " Where 1=1" & If(parOutlayLike & "" <> "", " And A.oulOutlayCode Like @like", "") & AndCond(parWhereTxt) & " Order By 1"
            ' parOutlayLike is bound unchanged as the LIKE pattern, so the caller supplies any
            ' wildcards: "2%" keeps codes starting with 2, while "2" matches only the code "2".
            ' The stop-date test is applied to the plan inside the derived table.
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Prms("@year", parYear, "@dep", parDepCode & "", "@plan", parPlanCode & "", "@like", parOutlayLike & "", "@stop", DbDate(parStopDate)))
        End Function

    End Module
End Namespace
