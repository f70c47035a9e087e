Imports System.Data.SqlClient
Imports ToolsFun.DbClass
Imports DB.DbHelp

Namespace DB.BaseSql.DAT
    ''' <summary>動支主檔 actMain、再簽 actMain1 與其明細（actVisa/actVisa1）的讀寫及審核旗標。
    ''' 頁面傳入的 WHERE 片段以別名 M（actMain）、M1（actMain1）、MA（actMainAss）撰寫。</summary>
    Public Module BaseAct

        ' 清單的計數欄：AP = 請款明細筆數、BQ = 自動陪同核定筆數、Tmp = 暫付筆數（頁面以 BaseBiz.CellDefine 的格位讀取）
        Private Const SqlMainCounts As String = _
            ", (Select Count(*) From actPayVisa PV Where PV.acmYear=M.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=M.acmNo) As acmProdAPNum" & _
            ", (Select Count(*) From actMain2 M2 Where M2.acmYear=M.acmYear And M2.acmNo=M.acmNo) As acmProdBQNum" & _
            ", (Select Count(*) From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) As acmProdTmpNum "

        ' 代碼名稱：工作單位、基本項目、簽辦類別、採購方式、需求單位（X = actMain 或 actMain1 的別名）
        Private Function SqlNameJoins(ByVal X As String) As String
            ' Each lookup is a Left Join, so a row whose code is blank or unknown is still
            ' returned, with a NULL name. codDepartName is joined twice, as D for the work unit
            ' and RD for the requiring unit, which is why SqlNameCols renames them DepName and
            ' acmRequireDepName. X must be the alias the caller gave actMain or actMain1 in its
            ' From clause.
            Return " Left Join codDepartName D On D.dptCode=" & X & ".acmWorkUnitNo" & _
                   " Left Join codBaseItems BI On BI.baiKind='01' And BI.baiCode=" & X & ".acmBaseItemsKindCode" & _
                   " Left Join codVisaKind VK On VK.vskCode=" & X & ".acmVisaKindCode" & _
                   " Left Join codProdMethod PM On PM.pcmCode=" & X & ".acmProdMethodCode" & _
                   " Left Join codDepartName RD On RD.dptCode=" & X & ".acmRequireDepCode "
        End Function
        ''' <summary>
        ''' These columns depend on the aliases D, BI, VK, PM and RD from SqlNameJoins. They can
        ''' only follow a From clause built with SqlNameJoins, and the two must change together.
        ''' </summary>
        Private Const SqlNameCols As String = ", D.dptName As DepName, BI.baiName, VK.vskName, PM.pcmName, RD.dptName As acmRequireDepName"

        ''' <summary>動支清單（parLevel "1" = 再簽頁面：另連 actMain1 M1（及 M1D）與 actMainAss MA，一筆動支一列）。
        ''' parSMonth/parEMonth：依 acmMonth 篩選（0 或空白 = 不篩）；parWhereTxt 接在所有條件之後；parOrderTxt 空白時依 acmNo 遞減。</summary>
        Public Function GetAllActMainDT(ByVal parAcmYear As Integer, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal parAcmNo As Object = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parLevel As Object = "-1", _
            Optional ByVal parSMonth As Object = Nothing, Optional ByVal parEMonth As Object = Nothing, Optional ByVal par9 As Object = Nothing, _
            Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal par12 As Object = Nothing, _
            Optional ByVal par13 As Object = Nothing, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing, _
            Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
            Optional ByVal par19 As Object = Nothing, Optional ByVal parBaseKidNum As String = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal par22 As Object = Nothing, Optional ByVal par23 As Object = Nothing) As DataTable

            ' Both the string "1" and the number 1 turn on resign mode, because the value is made
            ' into text first. The default "-1", Nothing or any other value keeps the plain
            ' actMain list.
            Dim blnSub As Boolean = (CStr(parLevel & "") = "1")
            ' The year parameter is always present. Each optional filter below appends its SQL
            ' condition and its parameter in the same step, so the text and the parameters stay in
            ' step.
            Dim objPC As ParameterCollection = Prms("@acmYear", parAcmYear)
            ' In resign mode the extra Left Joins to actMain1 and actMainAss can repeat an actMain
            ' row once per resign or assisting row. Distinct folds those copies into one because
            ' the select list draws only on M, the name lookups and the count subqueries. Columns
            ' added through parField are pasted in as written; if they come from M1 or MA, the
            ' rows may no longer fold.
            Dim strSql As String = "Select " & If(blnSub, "Distinct ", "") & "M.*" & SqlNameCols & SqlMainCounts & _
                If(parField & "" <> "", ", " & parField, "") & _
                " From actMain M" & SqlNameJoins("M")
            ' The aliases M1, M1D and MA exist only in this branch. Any parWhereTxt or parField
            ' that names them needs parLevel "1", or the query fails on an unknown alias.
            If blnSub Then
                ' M1D：頁面片段也在 actMainProd 的子查詢裡用到 M1D（同 M1 那一筆）
                strSql &= " Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo" & _
                          " Left Join actMain1 M1D On M1D.acmYear=M1.acmYear And M1D.acmNo=M1.acmNo And M1D.acmNo1=M1.acmNo1" & _
                          " Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo "
            End If
            ' The year filter is unconditional, so the list never mixes fiscal years.
            strSql &= " Where M.acmYear=@acmYear"
            ' Only a positive number filters; the default -1, 0, Nothing or "" lists every acmNo
            ' of the year. Val reads leading digits, so "0012" filters on 12.
            If Val(parAcmNo & "") > 0 Then
                strSql &= " And M.acmNo=@acmNo" : objPC.Add(Prm("@acmNo", CInt(Val(parAcmNo & ""))))
            End If
            ' Only the part before the first hyphen is compared: "A123-2" looks for acmWordNum
            ' "A123". A value without a hyphen is used whole.
            If parAcmWordNum & "" <> "" Then
                strSql &= " And M.acmWordNum=@acmWordNum" : objPC.Add(Prm("@acmWordNum", parAcmWordNum.Split("-"c)(0)))
            End If
            ' The parameter is non-empty here, so IsNull(M.acmKidNum,'') means rows with a NULL
            ' acmKidNum never match. GetAllVisaDT behaves the opposite way: there a NULL matches
            ' any value.
            If parAcmKidNum & "" <> "" Then
                strSql &= " And IsNull(M.acmKidNum,'')=@acmKidNum" : objPC.Add(Prm("@acmKidNum", parAcmKidNum))
            End If
            ' The month bounds are inclusive and independent. A start of 3 with an end of 6 keeps
            ' months 3 to 6, a start of 3 alone keeps month 3 onward, and 0 or blank drops that
            ' side.
            If Val(parSMonth & "") > 0 Then
                strSql &= " And M.acmMonth>=@sMonth" : objPC.Add(Prm("@sMonth", CInt(Val(parSMonth & ""))))
            End If
            If Val(parEMonth & "") > 0 Then
                strSql &= " And M.acmMonth<=@eMonth" : objPC.Add(Prm("@eMonth", CInt(Val(parEMonth & ""))))
            End If
            ' In resign mode a unit also sees documents where it is only the assisting unit (MA)
            ' or the unit of one of the resign rows (M1). This is one more source of repeated rows
            ' that the Distinct folds.
            If parWorkUnitNo & "" <> "" Then
                If blnSub Then
                    strSql &= " And (M.acmWorkUnitNo=@workUnitNo Or MA.assWorkUnitNo=@workUnitNo Or M1.acmWorkUnitNo=@workUnitNo)"
                Else
                    strSql &= " And M.acmWorkUnitNo=@workUnitNo"
                End If
                ' The parameter is added once for both branches; the resign condition refers to
                ' the same @workUnitNo three times.
                objPC.Add(Prm("@workUnitNo", parWorkUnitNo))
            End If
            If parBgtUnitNo & "" <> "" Then
                ' A main row with no budget unit is treated as budgeted by its work unit.
                ' Filtering on unit U therefore returns rows whose acmBgtUnitNo is U, plus rows
                ' whose acmBgtUnitNo is NULL and whose acmWorkUnitNo is U.
                strSql &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)=@bgtUnitNo" : objPC.Add(Prm("@bgtUnitNo", parBgtUnitNo))
            End If
            ' parWhereTxt is pasted after every built condition and before Order By. It must start
            ' with a connective such as " And " and use the aliases M, M1 and MA. A blank or
            ' whitespace-only parOrderTxt falls back to newest acmNo first.
            strSql &= " " & parWhereTxt & " Order By " & If(Trim(parOrderTxt & "") <> "", parOrderTxt, "M.acmNo Desc")
            ' Only the values collected in objPC go as parameters; parField, parWhereTxt and
            ' parOrderTxt travel inside the SQL text itself.
            Return ToolsFun.MsDbFun.GetDbTable(strSql, objPC)
        End Function

        ' 動支明細 V（actVisa 或 actVisaMore）的欄位與代碼名稱
        Private Const SqlVisaCols As String = _
            " V.acmYear, V.acmNo, V.acvNo, V.acmNoPrv, V.acvNextYearFlag, V.acvBgtYear, V.acvBgtMonth, V.acvAccKind, AK.ackName As AccKindName," & _
            " V.acvBgtSourceCode, BS.orgName, V.acvBgtDepCode, BD.dptName As acvBgtDepName, BD.dptName As BgtDepName, M.acmBgtUnitNo, M.acmWorkUnitNo," & _
            " V.acvOutlayYear, V.acvBizCode, BZ.bizName As BizName, V.acvPlanCateCode, PC.plnCateName, V.acvPlanCode, PL.plnPlanName As PlanName," & _
            " PL.plnAliasNo, V.acvOutlayCode, OU.oulOutlayName As OulName, V.acvMemo, V.acvPrePayFlag, V.Inspect, LA.lanName As inspectName," & _
            " V.acvCostKind, CK.plnCateName As CostKindName "
        ''' <summary>
        ''' Every join is Left, so a detail line with blank or unknown codes is still listed.
        ''' Business, plan and outlay names are matched on codCodeVer = acvOutlayYear, so they come
        ''' from the code version of the line's outlay year. codPlanCategory appears twice, as PC
        ''' for the plan category and CK for the cost kind. The actMain join supplies acmBgtUnitNo
        ''' and acmWorkUnitNo, and SqlVisaCols relies on all of these aliases.
        ''' </summary>
        Private Const SqlVisaJoins As String = _
            " Left Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo" & _
            " Left Join codAccKind AK On AK.ackCode=V.acvAccKind" & _
            " Left Join codBgtSource BS On BS.orgCode=V.acvBgtSourceCode" & _
            " Left Join codDepartName BD On BD.dptCode=V.acvBgtDepCode" & _
            " Left Join codBizCode BZ On BZ.codCodeVer=V.acvOutlayYear And BZ.bizCode=V.acvBizCode" & _
            " Left Join codPlanCategory PC On PC.plnCateCode=V.acvPlanCateCode" & _
            " Left Join plnPlanCode PL On PL.codCodeVer=V.acvOutlayYear And PL.plnPlanCode=V.acvPlanCode" & _
            " Left Join oulOutlayCode OU On OU.codCodeVer=V.acvOutlayYear And OU.oulOutlayCode=V.acvOutlayCode" & _
            " Left Join codLocalAuditName LA On LA.lanCode=V.Inspect" & _
            " Left Join codPlanCategory CK On CK.plnCateCode=V.acvCostKind "

        ''' <summary>一筆動支的明細（actVisa 與 actVisaMore），依 acvNo；parWhereTxt 以別名 V 撰寫（" And 1=2 " 取空表）。</summary>
        Public Function GetActVisaDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, _
            Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing, _
            Optional ByVal parAcmWordNum As Object = Nothing, Optional ByVal parStageFlag As Object = Nothing, Optional ByVal par15 As Object = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal par17 As Object = Nothing, Optional ByVal par18 As Object = Nothing, _
            Optional ByVal par19 As Object = Nothing) As DataTable
            ' Select * with Union All stacks the current-year and cross-year tables into one set
            ' V. This only works while actVisa and actVisaMore keep the same columns in the same
            ' order. Each line is read from whichever table holds it, and the result is ordered by
            ' acvNo across both tables.
            Dim strSql As String = "Select" & SqlVisaCols & ", V.acvMoney, V.acvDateMemo" & _
                " From (Select * From actVisa Union All Select * From actVisaMore) V" & SqlVisaJoins & _
                " Where V.acmYear=@acmYear And V.acmNo=@acmNo " & parWhereTxt & " Order By V.acvNo"
            ' Only the year and acmNo are bound as parameters. parWhereTxt sits in the SQL text
            ' between the key filter and Order By, so it must begin with a connective.
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo))
        End Function

        ''' <summary>再簽資料。parKind 2 = 再簽主檔一列（acmYear, parAcmNo, parAcmNo1）加 M2Counter/PCounter；
        ''' 31 = 原動支明細（含 VisaMoneyLeft 尚餘金額、TotalPayThisTime 本次再簽金額）；32 = 本次再簽明細（actVisa1 與 actVisa1More）。
        ''' parWhereTxt（第 30 個）接在條件之後。</summary>
        Public Function GetAllVisaDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal parAcmNo1 As Object = 0, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal parAcmKidNum As String = Nothing, _
            Optional ByVal par10 As Object = Nothing, Optional ByVal parAcmWordNum As Object = Nothing, Optional ByVal par12 As Object = Nothing, _
            Optional ByVal par13 As Object = Nothing, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing, _
            Optional ByVal parSortWorkDep As Object = Nothing, Optional ByVal parSortBgtDep As Object = Nothing, Optional ByVal par18 As Object = Nothing, _
            Optional ByVal par19 As Object = Nothing, Optional ByVal par20 As Object = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal par22 As Object = Nothing, Optional ByVal par23 As Object = Nothing, Optional ByVal par24 As Object = Nothing, _
            Optional ByVal par25 As Object = Nothing, Optional ByVal par26 As Object = Nothing, Optional ByVal par27 As Object = Nothing, _
            Optional ByVal par28 As Object = Nothing, Optional ByVal par29 As Object = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal par31 As Object = Nothing, Optional ByVal parKind As Integer = 2, Optional ByVal parBaseKidNum As String = Nothing, _
            Optional ByVal par34 As Object = Nothing, Optional ByVal par35 As Object = Nothing) As DataTable
            ' @acmNo1 is built once for every kind, and a Nothing or blank parAcmNo1 becomes 0.
            ' Kind 31 uses it only in the TotalPayThisTime subquery; kinds 2 and 32 use it to
            ' select the resign.
            Dim objPC As ParameterCollection = Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", CInt(Val(parAcmNo1 & "")))
            ' Only kinds 2, 31 and 32 assign the query text below.
            Dim strSql As String
            ' 原動支明細 V 已被所有再簽用掉的金額（{0} 為空），或本次再簽（@acmNo1）的金額；編輯時頁面把本次金額加回剩餘金額
            Dim strUsed As String = "(Select IsNull(Sum(V1.acvMoney),0) From actVisa1 V1 Where V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo{0})" & _
                                    " + (Select IsNull(Sum(V1.acvMoney),0) From actVisa1More V1 Where V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo{0})"
            ' Filling {0} with this condition limits the used-amount sums to the current resign;
            ' filling it with "" sums every resign. Example: an original line holds 1000, resign 1
            ' used 300 and resign 2 used 200. For @acmNo1 = 2, VisaMoneyLeft is 1000 − 500 = 500
            ' and TotalPayThisTime is 200, and adding the 200 back gives 700 available while
            ' editing resign 2.
            Const SqlThisTime As String = " And V1.acmNo1=@acmNo1"
            Select Case parKind
                Case 2
                    ' M2Counter counts the actMain2 rows and PCounter counts the actPay rows of
                    ' this exact resign. An actPay row with a NULL acmNo1 is treated as resign 0,
                    ' so it is counted only when acmNo1 is 0. Names come from SqlNameJoins under
                    ' the alias M1.
                    strSql = "Select M1.*" & SqlNameCols & _
                        ", (Select Count(*) From actMain2 M2 Where M2.acmYear=M1.acmYear And M2.acmNo=M1.acmNo And M2.acmNo1=M1.acmNo1) As M2Counter" & _
                        ", (Select Count(*) From actPay P Where P.acmYear=M1.acmYear And P.acmNo=M1.acmNo And IsNull(P.acmNo1,0)=M1.acmNo1) As PCounter" & _
                        " From actMain1 M1" & SqlNameJoins("M1") & _
                        " Where M1.acmYear=@acmYear And M1.acmNo=@acmNo And M1.acmNo1=@acmNo1"
                    ' IsNull(M1.acmKidNum,@acmKidNum) lets a resign row with no acmKidNum pass any
                    ' given value; only a different non-NULL value excludes the row.
                    If parAcmKidNum & "" <> "" Then
                        strSql &= " And IsNull(M1.acmKidNum,@acmKidNum)=@acmKidNum" : objPC.Add(Prm("@acmKidNum", parAcmKidNum))
                    End If
                ' The rows are the original detail lines that belong to this acmNo. These are
                ' lines stored under it with a NULL acmNoPrv, plus lines stored under another
                ' acmNo whose acmNoPrv points to it. The used-amount subqueries still correlate on
                ' each line's own acmNo and acvNo.
                Case 31
                    strSql = "Select" & SqlVisaCols & ", V.acvMoney, V.acvMoney - (" & String.Format(strUsed, "") & ") As VisaMoneyLeft" & _
                        ", " & String.Format(strUsed, SqlThisTime) & " As TotalPayThisTime" & _
                        " From (Select * From actVisa Union All Select * From actVisaMore) V" & SqlVisaJoins & _
                        " Where V.acmYear=@acmYear And IsNull(V.acmNoPrv, V.acmNo)=@acmNo"
                ' The inner Join to VO keeps only resign lines whose original line still exists.
                ' VisaMoneyLeft is VO's amount less the usage of every resign, this one included.
                ' SqlVisaJoins and SqlVisaCols read their codes from V, the resign line, not from
                ' VO.
                Case 32
                    ' V = 本次再簽的明細行，VO = 它所屬的原動支明細
                    strSql = "Select" & SqlVisaCols & ", V.acmNo1, V.acvNo1, V.acvMoney, V.acvAdjustMoney, V.acvFinalKind, V.acvFinalDate" & _
                        ", VO.acvMoney - (" & String.Format(strUsed, "") & ") As VisaMoneyLeft, V.acvMoney As TotalPayThisTime" & _
                        " From (Select * From actVisa1 Union All Select * From actVisa1More) V" & _
                        " Join (Select * From actVisa Union All Select * From actVisaMore) VO On VO.acmYear=V.acmYear And VO.acmNo=V.acmNo And VO.acvNo=V.acvNo" & _
                        SqlVisaJoins & _
                        " Where V.acmYear=@acmYear And IsNull(V.acmNoPrv, V.acmNo)=@acmNo And V.acmNo1=@acmNo1"
            End Select
            ' Kind 2 has no V alias and selects a single resign row, so it gets no Order By. Kind
            ' 32 adds acvNo1 to order the resign lines under each original line. parWhereTxt lands
            ' between the conditions and the ordering.
            strSql &= " " & parWhereTxt & If(parKind = 2, "", " Order By V.acvNo" & If(parKind = 32, ", V.acvNo1", ""))
            Return ToolsFun.MsDbFun.GetDbTable(strSql, objPC)
        End Function

        ''' <summary>新增動支主檔（參數位置依頁面的呼叫；parXX 為頁面固定傳 0/Nothing 的位置）。</summary>
        Public Sub InsertActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, Optional ByVal parAcmKidNum As Object = Nothing, _
            Optional ByVal parAcmMonth As Object = Nothing, Optional ByVal parAcmDay As Object = Nothing, _
            Optional ByVal parAcmOulDate As Object = Nothing, Optional ByVal parAcmDataKind As Object = Nothing, _
            Optional ByVal par08 As Object = Nothing, Optional ByVal par09 As Object = Nothing, Optional ByVal par10 As Object = Nothing, _
            Optional ByVal parAcmBgtUnitNo As Object = Nothing, Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Object = Nothing, _
            Optional ByVal parAcmWordNum As Object = Nothing, Optional ByVal parAcmWordNumSubNo As Object = Nothing, _
            Optional ByVal parAcmTopWordNum As Object = Nothing, Optional ByVal parAcmSourWordNum As Object = Nothing, _
            Optional ByVal parAcmMarkDate As Object = Nothing, Optional ByVal parAcmTeaCode As Object = Nothing, _
            Optional ByVal parAcmLoginDepNo As Object = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal parAcmEmpNo As Object = Nothing, Optional ByVal parAcmWorkUnitNo As Object = Nothing, _
            Optional ByVal par24 As Object = Nothing, Optional ByVal parAcmWorkUserNo As Object = Nothing, Optional ByVal par26 As Object = Nothing, _
            Optional ByVal par27 As Object = Nothing, Optional ByVal par28 As Object = Nothing, Optional ByVal par29 As Object = Nothing, _
            Optional ByVal par30 As Object = Nothing, Optional ByVal par31 As Object = Nothing, Optional ByVal parAcmMoney As Object = Nothing, _
            Optional ByVal parAcmMemo As Object = Nothing, Optional ByVal parAcmSubMemo As Object = Nothing, _
            Optional ByVal par35 As Object = Nothing, Optional ByVal par36 As Object = Nothing, Optional ByVal par37 As Object = Nothing, _
            Optional ByVal parAcmDocFlag As Object = Nothing, Optional ByVal parAcmAllowanceFlag As Object = Nothing, _
            Optional ByVal parAcmSeparateFlag As Object = Nothing, Optional ByVal parAcmPayName As Object = Nothing, _
            Optional ByVal par42 As Object = Nothing, Optional ByVal par43 As Object = Nothing, Optional ByVal parCreateDate As Object = Nothing, _
            Optional ByVal parCreateUser As Object = Nothing, Optional ByVal parUpdateDate As Object = Nothing, _
            Optional ByVal parUpdateUser As Object = Nothing, Optional ByVal parAcmReturnFlag As Object = Nothing, _
            Optional ByVal par49 As Object = Nothing, Optional ByVal par50 As Object = Nothing, Optional ByVal par51 As Object = Nothing, _
            Optional ByVal par52 As Object = Nothing, Optional ByVal par53 As Object = Nothing, Optional ByVal par54 As Object = Nothing, _
            Optional ByVal par55 As Object = Nothing, Optional ByVal par56 As Object = Nothing, _
            Optional ByVal parAcmCaseManagerNo As Object = Nothing, Optional ByVal par58 As Object = Nothing, _
            Optional ByVal par59 As Object = Nothing, Optional ByVal par60 As Object = Nothing, Optional ByVal par61 As Object = Nothing, _
            Optional ByVal par62 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parAcmEtcPayment As Object = Nothing, Optional ByVal parAcmAutoPrePayFlag As Object = Nothing, _
            Optional ByVal par68 As Object = Nothing, Optional ByVal parAcmProdDepCode As Object = Nothing, _
            Optional ByVal parAcmVisaKindCode As Object = Nothing, Optional ByVal parAcmProdMethodCode As Object = Nothing, _
            Optional ByVal parUpdateStamp As Object = Nothing, Optional ByVal parAcmAutoBidFlag As Object = Nothing, _
            Optional ByVal parAcpPayHour As Object = Nothing, Optional ByVal parAcpReturnDate As Object = Nothing, _
            Optional ByVal parAcmProdDepName As Object = Nothing, Optional ByVal parAcpPrePayDate As Object = Nothing, _
            Optional ByVal parAcmRequireDepCode As Object = Nothing, Optional ByVal parAcmRequireUserName As Object = Nothing, _
            Optional ByVal parAcmCateGrpFlag As Object = Nothing, Optional ByVal parAcmRequireDate As Object = Nothing, _
            Optional ByVal parAcmSelfProdFlag As Object = Nothing, Optional ByVal parAcmReserveFlag As Object = Nothing, _
            Optional ByVal parAcmReserveWordNum As Object = Nothing, Optional ByVal parAcmActKind As Object = Nothing, _
            Optional ByVal par86 As Object = Nothing, Optional ByVal parAcmExt As Object = Nothing, Optional ByVal parAcmFimPK As Object = Nothing, _
            Optional ByVal parAcmFormName As Object = Nothing, Optional ByVal parAcmAddInMisFlag As Object = Nothing, _
            Optional ByVal parBPMAccount As Object = Nothing, Optional ByVal parBPMDisplayName As Object = Nothing)
            ' strCols and objVals are parallel arrays: the value at each index is written to the
            ' column at the same index, so a new field needs an entry at the same position in
            ' both. Only the mark, create and update dates go through DbDate. Other date-like
            ' fields such as acpReturnDate and acmRequireDate go through DbStr. Arguments named
            ' only by position (par08, par09 and so on) are not stored.
            Dim strCols() As String = {"acmKidNum", "acmMonth", "acmDay", "acmOulDate", "acmDataKind", "acmBgtUnitNo", "acmWordNum", "acmWordNumSubNo", "acmTopWordNum", "acmSourWordNum", "acmMarkDate", "acmTeaCode", "acmLoginDepNo", "acmEmpNo", "acmWorkUnitNo", "acmWorkUserNo", "acmMoney", "acmMemo", "acmSubMemo", "acmDocFlag", "acmAllowanceFlag", "acmSeparateFlag", "acmPayName", "acmCreateDate", "acmCreateUser", "acmUpdateDate", "acmUpdateUser", "acmReturnFlag", "acmCaseManagerNo", "acmEtcPayment", "acmAutoPrePayFlag", "acmProdDepCode", "acmVisaKindCode", "acmProdMethodCode", "acmUpdateStamp", "acmAutoBidFlag", "acpPayHour", "acpReturnDate", "acmProdDepName", "acpPrePayDate", "acmRequireDepCode", "acmRequireUserName", "acmCateGrpFlag", "acmRequireDate", "acmSelfProdFlag", "acmReserveFlag", "acmReserveWordNum", "acmActKind", "acmExt", "acmFimPK", "acmFormName", "acmAddInMisFlag", "BPMAccount", "BPMDisplayName"}
            Dim objVals() As Object = {DbStr(parAcmKidNum), DbNum(parAcmMonth), DbNum(parAcmDay), DbStr(parAcmOulDate), DbStr(parAcmDataKind), DbStr(parAcmBgtUnitNo), DbStr(parAcmWordNum), DbStr(parAcmWordNumSubNo), DbStr(parAcmTopWordNum), DbStr(parAcmSourWordNum), DbDate(parAcmMarkDate), DbStr(parAcmTeaCode), DbStr(parAcmLoginDepNo), DbStr(parAcmEmpNo), DbStr(parAcmWorkUnitNo), DbStr(parAcmWorkUserNo), DbNum(parAcmMoney), DbStr(parAcmMemo), DbStr(parAcmSubMemo), DbStr(parAcmDocFlag), DbStr(parAcmAllowanceFlag), DbStr(parAcmSeparateFlag), DbStr(parAcmPayName), DbDate(parCreateDate), DbStr(parCreateUser), DbDate(parUpdateDate), DbStr(parUpdateUser), DbStr(parAcmReturnFlag), DbStr(parAcmCaseManagerNo), DbStr(parAcmEtcPayment), DbStr(parAcmAutoPrePayFlag), DbStr(parAcmProdDepCode), DbStr(parAcmVisaKindCode), DbStr(parAcmProdMethodCode), DbStr(parUpdateStamp), DbStr(parAcmAutoBidFlag), DbStr(parAcpPayHour), DbStr(parAcpReturnDate), DbStr(parAcmProdDepName), DbStr(parAcpPrePayDate), DbStr(parAcmRequireDepCode), DbStr(parAcmRequireUserName), DbStr(parAcmCateGrpFlag), DbStr(parAcmRequireDate), DbStr(parAcmSelfProdFlag), DbStr(parAcmReserveFlag), DbStr(parAcmReserveWordNum), DbStr(parAcmActKind), DbStr(parAcmExt), DbStr(parAcmFimPK), DbStr(parAcmFormName), DbStr(parAcmAddInMisFlag), DbStr(parBPMAccount), DbStr(parBPMDisplayName)}
            ' The keys are prepended to both arrays in one step, so the arrays still line up, with
            ' acmYear and acmNo as the first two columns.
            strCols = {"acmYear", "acmNo"}.Concat(strCols).ToArray()
            ' parAcmNo goes through Val, so a blank or Nothing key becomes 0 and "15" becomes 15.
            ' parAcmYear is already an Integer.
            objVals = New Object() {parAcmYear, CInt(Val(parAcmNo & ""))}.Concat(objVals).ToArray()
            ' The caller's connection, command and transaction arguments are handed on through
            ' ConnOf and TransOf, the same as in every write in this module.
            InsertRow("actMain", strCols, objVals, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>修改動支主檔（位置同 InsertActMainData；建檔者、副號不改，第 87-92 個只在有傳值時更新）。</summary>
        Public Sub EditActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, Optional ByVal parAcmKidNum As Object = Nothing, _
            Optional ByVal parAcmMonth As Object = Nothing, Optional ByVal parAcmDay As Object = Nothing, _
            Optional ByVal parAcmOulDate As Object = Nothing, Optional ByVal parAcmDataKind As Object = Nothing, _
            Optional ByVal par08 As Object = Nothing, Optional ByVal par09 As Object = Nothing, Optional ByVal par10 As Object = Nothing, _
            Optional ByVal parAcmBgtUnitNo As Object = Nothing, Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Object = Nothing, _
            Optional ByVal parAcmWordNum As Object = Nothing, Optional ByVal parAcmWordNumSubNo As Object = Nothing, _
            Optional ByVal parAcmTopWordNum As Object = Nothing, Optional ByVal parAcmSourWordNum As Object = Nothing, _
            Optional ByVal parAcmMarkDate As Object = Nothing, Optional ByVal parAcmTeaCode As Object = Nothing, _
            Optional ByVal parAcmLoginDepNo As Object = Nothing, Optional ByVal par21 As Object = Nothing, _
            Optional ByVal parAcmEmpNo As Object = Nothing, Optional ByVal parAcmWorkUnitNo As Object = Nothing, _
            Optional ByVal par24 As Object = Nothing, Optional ByVal parAcmWorkUserNo As Object = Nothing, Optional ByVal par26 As Object = Nothing, _
            Optional ByVal par27 As Object = Nothing, Optional ByVal par28 As Object = Nothing, Optional ByVal par29 As Object = Nothing, _
            Optional ByVal par30 As Object = Nothing, Optional ByVal par31 As Object = Nothing, Optional ByVal parAcmMoney As Object = Nothing, _
            Optional ByVal parAcmMemo As Object = Nothing, Optional ByVal parAcmSubMemo As Object = Nothing, _
            Optional ByVal par35 As Object = Nothing, Optional ByVal par36 As Object = Nothing, Optional ByVal par37 As Object = Nothing, _
            Optional ByVal parAcmDocFlag As Object = Nothing, Optional ByVal parAcmAllowanceFlag As Object = Nothing, _
            Optional ByVal parAcmSeparateFlag As Object = Nothing, Optional ByVal parAcmPayName As Object = Nothing, _
            Optional ByVal par42 As Object = Nothing, Optional ByVal par43 As Object = Nothing, Optional ByVal parCreateDate As Object = Nothing, _
            Optional ByVal parCreateUser As Object = Nothing, Optional ByVal parUpdateDate As Object = Nothing, _
            Optional ByVal parUpdateUser As Object = Nothing, Optional ByVal parAcmReturnFlag As Object = Nothing, _
            Optional ByVal par49 As Object = Nothing, Optional ByVal par50 As Object = Nothing, Optional ByVal par51 As Object = Nothing, _
            Optional ByVal par52 As Object = Nothing, Optional ByVal par53 As Object = Nothing, Optional ByVal par54 As Object = Nothing, _
            Optional ByVal par55 As Object = Nothing, Optional ByVal par56 As Object = Nothing, _
            Optional ByVal parAcmCaseManagerNo As Object = Nothing, Optional ByVal par58 As Object = Nothing, _
            Optional ByVal par59 As Object = Nothing, Optional ByVal par60 As Object = Nothing, Optional ByVal par61 As Object = Nothing, _
            Optional ByVal par62 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parAcmEtcPayment As Object = Nothing, Optional ByVal parAcmAutoPrePayFlag As Object = Nothing, _
            Optional ByVal par68 As Object = Nothing, Optional ByVal parAcmProdDepCode As Object = Nothing, _
            Optional ByVal parAcmVisaKindCode As Object = Nothing, Optional ByVal parAcmProdMethodCode As Object = Nothing, _
            Optional ByVal parUpdateStamp As Object = Nothing, Optional ByVal parAcmAutoBidFlag As Object = Nothing, _
            Optional ByVal parAcpPayHour As Object = Nothing, Optional ByVal parAcpReturnDate As Object = Nothing, _
            Optional ByVal parAcmProdDepName As Object = Nothing, Optional ByVal parAcpPrePayDate As Object = Nothing, _
            Optional ByVal parAcmRequireDepCode As Object = Nothing, Optional ByVal parAcmRequireUserName As Object = Nothing, _
            Optional ByVal parAcmCateGrpFlag As Object = Nothing, Optional ByVal parAcmRequireDate As Object = Nothing, _
            Optional ByVal parAcmSelfProdFlag As Object = Nothing, Optional ByVal parAcmReserveFlag As Object = Nothing, _
            Optional ByVal parAcmReserveWordNum As Object = Nothing, Optional ByVal parAcmActKind As Object = Nothing, _
            Optional ByVal par86 As Object = Nothing, Optional ByVal parAcmExt As Object = Nothing, Optional ByVal parAcmFimPK As Object = Nothing, _
            Optional ByVal parAcmFormName As Object = Nothing, Optional ByVal parAcmAddInMisFlag As Object = Nothing, _
            Optional ByVal parBPMAccount As Object = Nothing, Optional ByVal parBPMDisplayName As Object = Nothing)
            ' Every column in this list is written on each call. A caller that leaves an argument
            ' at Nothing overwrites that column with whatever DbStr, DbNum or DbDate give for
            ' Nothing, so current values must be passed for fields that should stay. acmKidNum and
            ' acmCreateDate are absent and keep their stored values.
            Dim strCols As New List(Of String)({"acmMonth", "acmDay", "acmOulDate", "acmDataKind", "acmBgtUnitNo", "acmWordNum", "acmTopWordNum", "acmSourWordNum", "acmMarkDate", "acmTeaCode", "acmLoginDepNo", "acmEmpNo", "acmWorkUnitNo", "acmWorkUserNo", "acmMoney", "acmMemo", "acmSubMemo", "acmDocFlag", "acmAllowanceFlag", "acmSeparateFlag", "acmPayName", "acmUpdateDate", "acmUpdateUser", "acmReturnFlag", "acmCaseManagerNo", "acmEtcPayment", "acmAutoPrePayFlag", "acmProdDepCode", "acmVisaKindCode", "acmProdMethodCode", "acmUpdateStamp", "acmAutoBidFlag", "acpPayHour", "acpReturnDate", "acmProdDepName", "acpPrePayDate", "acmRequireDepCode", "acmRequireUserName", "acmCateGrpFlag", "acmRequireDate", "acmSelfProdFlag", "acmReserveFlag", "acmReserveWordNum", "acmActKind"})
            ' The values match strCols by index, 44 entries each; a column added to one list needs
            ' its value at the same place in the other.
            Dim objVals As New List(Of Object)({DbNum(parAcmMonth), DbNum(parAcmDay), DbStr(parAcmOulDate), DbStr(parAcmDataKind), DbStr(parAcmBgtUnitNo), DbStr(parAcmWordNum), DbStr(parAcmTopWordNum), DbStr(parAcmSourWordNum), DbDate(parAcmMarkDate), DbStr(parAcmTeaCode), DbStr(parAcmLoginDepNo), DbStr(parAcmEmpNo), DbStr(parAcmWorkUnitNo), DbStr(parAcmWorkUserNo), DbNum(parAcmMoney), DbStr(parAcmMemo), DbStr(parAcmSubMemo), DbStr(parAcmDocFlag), DbStr(parAcmAllowanceFlag), DbStr(parAcmSeparateFlag), DbStr(parAcmPayName), DbDate(parUpdateDate), DbStr(parUpdateUser), DbStr(parAcmReturnFlag), DbStr(parAcmCaseManagerNo), DbStr(parAcmEtcPayment), DbStr(parAcmAutoPrePayFlag), DbStr(parAcmProdDepCode), DbStr(parAcmVisaKindCode), DbStr(parAcmProdMethodCode), DbStr(parUpdateStamp), DbStr(parAcmAutoBidFlag), DbStr(parAcpPayHour), DbStr(parAcpReturnDate), DbStr(parAcmProdDepName), DbStr(parAcpPrePayDate), DbStr(parAcmRequireDepCode), DbStr(parAcmRequireUserName), DbStr(parAcmCateGrpFlag), DbStr(parAcmRequireDate), DbStr(parAcmSelfProdFlag), DbStr(parAcmReserveFlag), DbStr(parAcmReserveWordNum), DbStr(parAcmActKind)})
            ' The last six fields follow a different rule: they are written only when the argument
            ' is not Nothing. A call that stops before them leaves acmExt through BPMDisplayName
            ' untouched, while an empty string is still written.
            Dim objTail() As Object = {parAcmExt, parAcmFimPK, parAcmFormName, parAcmAddInMisFlag, parBPMAccount, parBPMDisplayName}
            Dim strTail() As String = {"acmExt", "acmFimPK", "acmFormName", "acmAddInMisFlag", "BPMAccount", "BPMDisplayName"}
            ' objTail and strTail are read by the same index, so both arrays must keep the same
            ' order and length.
            For intI As Integer = 0 To strTail.Length - 1
                If objTail(intI) IsNot Nothing Then strCols.Add(strTail(intI)) : objVals.Add(DbStr(objTail(intI)))
            Next
            ' The key comes from parameters, not from the column list, so acmYear and acmNo
            ' themselves are never changed. A blank parAcmNo becomes 0 and then matches only a row
            ' with acmNo 0.
            UpdateRow("actMain", strCols.ToArray(), objVals.ToArray(), "acmYear=@acmYear And acmNo=@acmNo", _
                      Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & ""))), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>刪除動支主檔與其明細、階段資料。</summary>
        Public Sub DeleteActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, Optional ByVal parUserName As String = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' One parameter set serves all four statements, since each table is filtered by the
            ' same acmYear and acmNo.
            Dim objPC As ParameterCollection = Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")))
            ' Detail lines and stage rows are deleted before the actMain row. All four statements
            ' receive the same ConnOf and TransOf results, so they share one connection and
            ' transaction context.
            For Each strTab As String In New String() {"actVisa", "actVisaMore", "actMainStage", "actMain"}
                ToolsFun.MsDbFun.GetDbExec("Delete From " & strTab & " Where acmYear=@acmYear And acmNo=@acmNo", objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            Next
        End Sub

        ''' <summary>新增一筆動支明細到 actVisa（參數同 ActVisa.InsertData）。</summary>
        Public Sub InsertActVisaData(ByVal parAcmYear As Object, ByVal parAcmNo As Object, ByVal parAcvNo As Object, Optional ByVal parBgtYear As Object = Nothing, _
            Optional ByVal parBgtMonth As Object = Nothing, Optional ByVal parPlanCode As Object = Nothing, Optional ByVal parOutlayYear As Object = Nothing, _
            Optional ByVal parOutlayCode As Object = Nothing, Optional ByVal parBgtSourceCode As Object = Nothing, Optional ByVal parAccKind As Object = Nothing, _
            Optional ByVal parBizCode As Object = Nothing, Optional ByVal parPrePayFlag As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parMemo As Object = Nothing, Optional ByVal parAcmNoPrv As Object = Nothing, Optional ByVal parInspect As Object = Nothing, _
            Optional ByVal parDateMemo As Object = Nothing, Optional ByVal parNextYearFlag As Object = Nothing, Optional ByVal parBgtDepCode As Object = Nothing, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parPlanCate As Object = Nothing, Optional ByVal parCostKind As Object = Nothing)
            ' The first eighteen arguments line up by position with ActVisa.InsertData. The rest
            ' are passed by name because this method puts parSqlCm, parTrans and parSqlCn before
            ' parPlanCate and parCostKind, while InsertData orders them differently.
            ActVisa.InsertData(parAcmYear, parAcmNo, parAcvNo, parBgtYear, parBgtMonth, parPlanCode, parOutlayYear, parOutlayCode, parBgtSourceCode, parAccKind, _
                parBizCode, parPrePayFlag, parMoney, parMemo, parAcmNoPrv, parInspect, parDateMemo, parNextYearFlag, parBgtDepCode:=parBgtDepCode, _
                parPlanCate:=parPlanCate, parCostKind:=parCostKind, parWorkTab:="actVisa", parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parTrans:=parTrans)
        End Sub

        ''' <summary>刪除一筆動支的 actVisa 明細（parAcvNo &gt; 0 時只刪該行）。</summary>
        Public Sub DeleteActVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcvNo As Integer = -1, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' The table is fixed to actVisa, so actVisaMore is not affected. A parAcvNo of 0 or
            ' below deletes every actVisa line of the acmNo.
            ActVisa.DeleteData(parAcmYear, parAcmNo, parAcvNo, "actVisa", parSqlCm, parTrans, parSqlCn)
        End Sub

        ''' <summary>新增一筆再簽明細到 actVisa1 或 actVisa1More（parWorkTab）。</summary>
        Public Sub InsertActVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, _
            ByVal parAcvNo1 As Integer, Optional ByVal parBgtYear As Object = Nothing, Optional ByVal parBgtMonth As Object = Nothing, _
            Optional ByVal parPlanCode As Object = Nothing, Optional ByVal parOutlayYear As Object = Nothing, Optional ByVal parOutlayCode As Object = Nothing, _
            Optional ByVal parBgtSourceCode As Object = Nothing, Optional ByVal parAccKind As Object = Nothing, Optional ByVal parBizCode As Object = Nothing, _
            Optional ByVal parPrePayFlag As Object = Nothing, Optional ByVal par15 As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parMemo As Object = Nothing, Optional ByVal parFinalKind As Object = Nothing, Optional ByVal parFinalDate As Object = Nothing, _
            Optional ByVal parAdjustMoney As Object = Nothing, Optional ByVal parAcmNoPrv As Object = Nothing, Optional ByVal parInspect As Object = Nothing, _
            Optional ByVal par23 As Object = Nothing, Optional ByVal par24 As Object = Nothing, Optional ByVal parBgtDepCode As Object = Nothing, _
            Optional ByVal par26 As Object = Nothing, Optional ByVal parCostKind As Object = Nothing, Optional ByVal parNextYearFlag As Object = Nothing, _
            Optional ByVal parPlanCate As Object = Nothing, Optional ByVal parWorkTab As String = "actVisa1", Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' The rule is the same as in ActVisa.InsertData: only a positive acmNoPrv is stored
            ' and anything else becomes NULL. IsNull(acmNoPrv, acmNo) in GetAllVisaDT and
            ' DeleteActVisa1Data then falls back to the row's own acmNo.
            Dim objNoPrv As Object = If(Val(parAcmNoPrv & "") > 0, CInt(Val(parAcmNoPrv & "")), DBNull.Value)
            ' There are 25 columns and 25 values, matched by position. The five keys are already
            ' Integers and go in unconverted, and acvFinalDate is stored through DbStr.
            ' parWorkTab, placed in the SQL text as the table name, picks actVisa1 or
            ' actVisa1More.
            InsertRow(parWorkTab, _
                New String() {"acmYear", "acmNo", "acvNo", "acmNo1", "acvNo1", "acvBgtYear", "acvBgtMonth", "acvPlanCode", "acvOutlayYear", "acvOutlayCode", _
                              "acvBgtSourceCode", "acvAccKind", "acvBizCode", "acvPrePayFlag", "acvMoney", "acvMemo", "acvFinalKind", "acvFinalDate", _
                              "acvAdjustMoney", "acmNoPrv", "Inspect", "acvBgtDepCode", "acvCostKind", "acvNextYearFlag", "acvPlanCateCode"}, _
                New Object() {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, DbNum(parBgtYear), DbNum(parBgtMonth), DbStr(parPlanCode), DbNum(parOutlayYear), _
                              DbStr(parOutlayCode), DbStr(parBgtSourceCode), DbStr(parAccKind), DbStr(parBizCode), DbStr(parPrePayFlag), DbNum(parMoney), DbStr(parMemo), _
                              DbStr(parFinalKind), DbStr(parFinalDate), DbNum(parAdjustMoney), objNoPrv, DbStr(parInspect), DbStr(parBgtDepCode), DbStr(parCostKind), _
                              DbStr(parNextYearFlag), DbStr(parPlanCate)}, _
                ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>刪除一筆再簽（動支 parAcmNo 的 parAcmNo1）在 parWorkTab 的明細。</summary>
        Public Sub DeleteActVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, Optional ByVal par4 As Object = Nothing, _
            Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal parWorkTab As String = "actVisa1", _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' The filter mirrors how GetAllVisaDT kind 32 reads a resign. It removes lines stored
            ' under parAcmNo and lines under another acmNo whose acmNoPrv is parAcmNo, but only in
            ' parWorkTab. Clearing a resign from both tables takes one call with actVisa1 and one
            ' with actVisa1More.
            ToolsFun.MsDbFun.GetDbExec("Delete From " & parWorkTab & _
                " Where acmYear=@acmYear And IsNull(acmNoPrv, acmNo)=@acmNo And acmNo1=@acmNo1", _
                Prms("@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ' actMain 以 acmYear+acmNo；actMain1 再加 acmNo1；actMain2 的 acmNo1 未給（-1）時為 0
        Private Function FlagWhere(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Object, ByRef parPC As ParameterCollection) As String
            ' parPC is replaced, not appended to, so any collection the caller passed in is
            ' discarded. The returned text and the new collection always name the same parameters.
            parPC = Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")))
            ' Any table name other than actMain, such as actMain1 or actMain2, gets the acmNo1
            ' condition below.
            If parTable = "actMain" Then Return "acmYear=@acmYear And acmNo=@acmNo"
            ' Math.Max maps the default -1, Nothing or any negative number to 0, so the rows with
            ' acmNo1 0 are found; an acmNo1 of 3 stays 3.
            parPC.Add(Prm("@acmNo1", Math.Max(0, CInt(Val(parAcmNo1 & "")))))
            Return "acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1"
        End Function

        ' 審核旗標：旗標、日期、人員；金額 &gt;= 0 才寫；備註有給才寫
        Private Sub UpdatePassCols(ByVal parPrefix As String, ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parFlag As Object, _
            ByVal parDate As Object, ByVal parUser As Object, ByVal parMoney As Object, ByVal parAcmNo1 As Object, ByVal parMemo As Object, _
            ByVal parConn As SqlConnection, ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction)
            ' Only the text "1" switches the flag on; 0, "", Nothing or any other value switches
            ' it off. Switching off writes "0" and sets the date and user to NULL, so a revoked
            ' approval keeps no stamp.
            Dim blnOn As Boolean = (parFlag & "" = "1")
            ' Column names are built from parPrefix: "acmPass" gives acmPassFlag, acmPassDate and
            ' acmPassUser. The target table needs all three, plus the Money and Memo columns when
            ' those are sent.
            Dim strCols As New List(Of String)({parPrefix & "Flag", parPrefix & "Date", parPrefix & "User"})
            Dim objVals As New List(Of Object)({If(blnOn, "1", "0"), If(blnOn, DbDate(parDate), DBNull.Value), If(blnOn, DbStr(parUser), DBNull.Value)})
            ' Money is written only when it is supplied and not negative: Nothing or -1 keeps the
            ' stored amount, 0 writes 0 and 1500 writes 1500. This happens whether the flag is on
            ' or off.
            If parMoney IsNot Nothing AndAlso Val(parMoney & "") >= 0 Then strCols.Add(parPrefix & "Money") : objVals.Add(DbNum(parMoney))
            ' The memo is written whenever it is not Nothing, so "" overwrites an existing memo.
            If parMemo IsNot Nothing Then strCols.Add(parPrefix & "Memo") : objVals.Add(DbStr(parMemo))
            Dim objPC As ParameterCollection = Nothing
            ' FlagWhere picks the key from the table name and creates objPC, which is why objPC
            ' starts as Nothing.
            Dim strWhere As String = FlagWhere(parTable, parAcmYear, parAcmNo, parAcmNo1, objPC)
            UpdateRow(parTable, strCols.ToArray(), objVals.ToArray(), strWhere, objPC, ConnOf(parConn, parCmd), TransOf(parTrans, parCmd))
        End Sub

        ''' <summary>主計審核（核定）：acmPassFlag/Date/User（/Money/Memo），parTable = actMain、actMain1 或 actMain2。</summary>
        Public Sub UpdateAccPassFlag(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parFlag As Object, _
            Optional ByVal parPassDate As Object = Nothing, Optional ByVal parPassUser As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parAcmNo1 As Object = -1, Optional ByVal par9 As Object = Nothing, Optional ByVal parMemo As Object = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal par14 As Object = Nothing)
            ' The parAcmNo1 argument matters only for actMain1 and actMain2, where the default -1
            ' selects acmNo1 0.
            UpdatePassCols("acmPass", parTable, parAcmYear, parAcmNo, parFlag, parPassDate, parPassUser, parMoney, parAcmNo1, parMemo, parSqlCn, parSqlCm, parTrans)
        End Sub

        ''' <summary>單位確認：acmUnitPassFlag/Date/User（/Money/Memo），parTable = actMain、actMain1 或 actMain2。</summary>
        Public Sub UpdateAcmUnitPassFlag(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parFlag As Object, _
            Optional ByVal parPassDate As Object = Nothing, Optional ByVal parPassUser As Object = Nothing, Optional ByVal parMoney As Object = Nothing, _
            Optional ByVal parAcmNo1 As Object = -1, Optional ByVal par9 As Object = Nothing, Optional ByVal parMemo As Object = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
            Optional ByVal par14 As Object = Nothing)
            ' This takes the same path with the prefix acmUnitPass. A confirmation sent without
            ' money leaves acmUnitPassMoney as stored.
            UpdatePassCols("acmUnitPass", parTable, parAcmYear, parAcmNo, parFlag, parPassDate, parPassUser, parMoney, parAcmNo1, parMemo, parSqlCn, parSqlCm, parTrans)
        End Sub

        ''' <summary>生產編號（actMain.acmProdNum）；沒有時 ""。</summary>
        Public Function GetAcmProdNum(ByVal parAcmYear As Integer, ByVal parAcmNo As Object) As String
            ' The & "" turns a Nothing or DBNull result, such as a missing row or an unset number,
            ' into "", which is what SetAcmProdNum tests for.
            Return ToolsFun.MsDbFun.GetDbVal("Select acmProdNum From actMain Where acmYear=@acmYear And acmNo=@acmNo", _
                Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")))) & ""
        End Function

        ''' <summary>秘書確認前設定生產編號：沒有編號的動支以今天的民國日期 yyyMMdd 加當日三碼流水號產生並存入，已有者保留；傳回該筆的編號。</summary>
        Public Function SetAcmProdNum(ByVal parAcmYear As Integer, ByVal parAcmNo As Object) As String
            ' An existing number is never replaced, so a repeated call for the same document
            ' returns the same number.
            If GetAcmProdNum(parAcmYear, parAcmNo) = "" Then
                ' The prefix is the ROC year (the Gregorian year minus 1911) followed by MMdd.
                ' InvariantCulture keeps the month and day as Gregorian digits whatever the thread
                ' culture is. From 2011 on the year part has three digits, which makes a
                ' seven-character prefix.
                Dim strPrefix As String = (Today.Year - 1911) & Today.ToString("MMdd", Globalization.CultureInfo.InvariantCulture)
                ' Each _ in LIKE matches exactly one character, so only numbers made of the prefix
                ' plus three characters count. Because they share a length, the text Max is also
                ' the numeric max. With none found, strMax is "", Val gives 0 and the day's first
                ' number ends in 001. A max ending in 007 gives 008.
                Dim strMax As String = ToolsFun.MsDbFun.GetDbVal("Select Max(acmProdNum) From actMain Where acmProdNum Like @like", Prms("@like", strPrefix & "___")) & ""
                ' The IsNull(acmProdNum,'')='' condition keeps this update from overwriting a
                ' number stored after the check above. These statements are issued without the
                ' caller's connection or transaction arguments.
                ToolsFun.MsDbFun.GetDbExec("Update actMain Set acmProdNum=@num Where acmYear=@acmYear And acmNo=@acmNo And IsNull(acmProdNum,'')=''", _
                    Prms("@num", strPrefix & (CInt(Val(Right(strMax, 3))) + 1).ToString("000"), "@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & ""))))
            End If
            ' Reading again returns what is actually stored: either the number just written or the
            ' one already there when the guarded update changed nothing.
            Return GetAcmProdNum(parAcmYear, parAcmNo)
        End Function

        ''' <summary>秘書確認：parAcmNo1 = 0 寫 actMain，否則寫該筆 actMain1；日期為今天。</summary>
        Public Sub UpdateSecrearyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, ByVal parAcmNo1 As Integer, ByVal parFlag As Object, _
            Optional ByVal parUser As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal par7 As Object = Nothing, _
            Optional ByVal par8 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal par12 As Object = Nothing)
            ' A parAcmNo1 above 0 targets that actMain1 row; 0 or less targets actMain, where
            ' FlagWhere ignores acmNo1. The date is always today. Money and memo are sent as
            ' Nothing, so they stay unchanged, and the secretary date and user are cleared when
            ' the flag is off.
            UpdatePassCols("acmSecreary", If(parAcmNo1 > 0, "actMain1", "actMain"), parAcmYear, parAcmNo, parFlag, Date.Today, parUser, Nothing, parAcmNo1, Nothing, parSqlCn, parSqlCm, parTrans)
            ' 秘書室複核的核章在 actMainProd.acmProdAssFlag（清單篩選、審核狀態檢查與 UCActMainProd 都讀它）：旗標改變時一併更新（已蓋章者保留原核章人）
            Dim blnOn As Boolean = (parFlag & "" = "1")
            ' IsNull treats a NULL stamp as '0', so switching off a row that was never stamped
            ' changes nothing. This stamp takes Date.Now with the time of day, unlike the
            ' date-only main flag. parAcmNo1 is used as given, so the main document matches
            ' actMainProd rows with acmNo1 0.
            ToolsFun.MsDbFun.GetDbExec("Update actMainProd Set acmProdAssFlag=@flag, acmProdAssDate=@date, acmProdAssUser=@user Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1 And IsNull(acmProdAssFlag,'0')<>@flag", _
                Prms("@flag", If(blnOn, "1", "0"), "@date", If(blnOn, DbDate(Date.Now), DBNull.Value), "@user", If(blnOn, DbStr(parUser), DBNull.Value), _
                     "@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", parAcmNo1), ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>階段資料：把主檔（actMain/actMain1）目前的主計審核旗標寫入階段表（actMainStage/actMain1Stage）的 stgReadyFlag。</summary>
        Public Sub UpdateActReadyFlag(ByVal parStageTable As String, ByVal parMainTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Object, _
            Optional ByVal parAcmNo1 As Object = 0, Optional ByVal par6 As Object = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            Dim objPC As ParameterCollection = Nothing
            ' The key is chosen by the main table name: actMain uses acmYear and acmNo, and any
            ' other table adds acmNo1, with a negative or blank value becoming 0.
            Dim strWhere As String = FlagWhere(parMainTable, parAcmYear, parAcmNo, parAcmNo1, objPC)
            ' @stgDate is added after FlagWhere because that call replaces the collection; the
            ' same collection then serves both statements.
            objPC.Add(Prm("@stgDate", Date.Now))
            ' strKeys must list the same key columns as strWhere, and both decide by the same test
            ' on parMainTable. The stage table must therefore use the same key column names as its
            ' main table.
            Dim strKeys As String = If(parMainTable = "actMain", "acmYear, acmNo", "acmYear, acmNo, acmNo1")
            ' Deleting first leaves one fresh snapshot per key, so repeated calls do not add extra
            ' stage rows.
            ToolsFun.MsDbFun.GetDbExec("Delete From " & parStageTable & " Where " & strWhere, objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            ' The flag is copied from the main row as it stands now, with NULL read as '0'. If the
            ' main row does not exist, the delete still runs and no stage row remains.
            ToolsFun.MsDbFun.GetDbExec("Insert Into " & parStageTable & " (" & strKeys & ", stgReadyFlag, stgDate) Select " & strKeys & ", IsNull(acmPassFlag,'0'), @stgDate From " & parMainTable & " Where " & strWhere, _
                objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

        ''' <summary>自動產生的陪同核定（actMain2）與自動暫付（actPay, acpAutoFlag=1）跟著主檔的主計審核旗標。</summary>
        Public Sub UpdateAutoSaveDataReadyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Object, Optional ByVal parAcmNo1 As Object = 0, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            ' Unlike FlagWhere there is no Math.Max here; the default 0, Nothing or blank all
            ' become 0 and select the main document.
            Dim intAcmNo1 As Integer = CInt(Val(parAcmNo1 & ""))
            Dim objPC As ParameterCollection = Prms("@acmYear", parAcmYear, "@acmNo", CInt(Val(parAcmNo & "")), "@acmNo1", intAcmNo1)
            ' The subquery reads the pass flag from actMain1 for a resign (acmNo1 above 0) and
            ' from actMain otherwise, with NULL read as '0'. If that master row is missing, the
            ' subquery yields NULL and the targets are set to NULL.
            Dim strFlag As String = If(intAcmNo1 > 0, _
                "(Select IsNull(acmPassFlag,'0') From actMain1 X Where X.acmYear=@acmYear And X.acmNo=@acmNo And X.acmNo1=@acmNo1)", _
                "(Select IsNull(acmPassFlag,'0') From actMain X Where X.acmYear=@acmYear And X.acmNo=@acmNo)")
            ' actMain2 rows are matched on acmNo1 directly, so the main document's rows are those
            ' with acmNo1 0.
            ToolsFun.MsDbFun.GetDbExec("Update actMain2 Set acmReadyFlag=" & strFlag & " Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1", objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
            ' Only automatically created payments (acpAutoFlag '1') follow the flag, and manual
            ' payments stay as they are. A NULL acmNo1 on actPay counts as 0, so such a row
            ' follows the main document.
            ToolsFun.MsDbFun.GetDbExec("Update actPay Set acpReadyFlag=" & strFlag & " Where acmYear=@acmYear And acmNo=@acmNo And IsNull(acmNo1,0)=@acmNo1 And acpAutoFlag='1'", objPC, ConnOf(parSqlCn, parSqlCm), TransOf(parTrans, parSqlCm))
        End Sub

    End Module
End Namespace
