Imports DB.DbHelp

Namespace DB.BasicData.DAT
    ' 下拉選單用的代碼表：第 0 欄 Code（值）、第 1 欄 Name（顯示文字），再加原欄位

    Public Class BasicData
        ''' <summary>單位 parDepNo 的職員（basPayName.payKind = parPayKind）。</summary>
        Public Shared Function GetStaffDataForDDL(ByVal parPayKind As Integer, ByVal parDepNo As String) As DataTable
            ' The dept condition is added only when parDepNo is non-empty, and & "" turns Nothing
            ' into "", so an empty unit returns staff of every unit with that pay kind. The @dept
            ' pair is added to the collection either way. Example: parPayKind 2 and parDepNo "A01"
            ' give Where payKind=@kind And dept=@dept, with @kind "2", ordered by payCode.
            Return ToolsFun.MsDbFun.GetDbTable("Select payCode As Code, payName As Name, payCode, payName, payTel1, payTel2, dept From basPayName" & _
                " Where payKind=@kind" & If(parDepNo & "" <> "", " And dept=@dept", "") & " Order By payCode", _
                Prms("@kind", CStr(parPayKind), "@dept", parDepNo & ""))
        End Function
    End Class

    ''' <summary>
    ''' Shared lookups that return DataTables led by Code and Name columns. The parameters named par
    ''' with a number are not read by any method in this class.
    ''' </summary>
    Public Class BasicDataDT
        ''' <summary>單位（parDepNo 有值時只取該單位），排除停用日在 parStopDate 之前者；含 dptCode、dptName。</summary>
        Public Shared Function GetDepDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parDepNo As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal parStopDate As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing) As DataTable
            ' A Nothing, blank or unparsable stop date comes back as DBNull, and that turns the
            ' stop-date filter off, so units already stopped are then listed too.
            Dim objStop As Object = DbDate(parStopDate)
            ' Where 1=1 lets both optional filters start with And. With a stop date, a unit whose
            ' dptStopDate equals it is kept because the test is >=. Rows are ordered by dptSort,
            ' with dptCode breaking ties.
            Return ToolsFun.MsDbFun.GetDbTable("Select dptCode As Code, dptName As Name, dptCode, dptName From codDepartName Where 1=1" & _
                If(objStop Is DBNull.Value, "", " And (dptStopDate Is Null Or dptStopDate>=@stop)") & _
                If(parDepNo & "" <> "", " And dptCode=@dep", "") & " Order By dptSort, dptCode", _
                Prms("@stop", objStop, "@dep", parDepNo & ""))
        End Function

        ''' <summary>
        ''' Returns every account kind ordered by ackCode; none of its five parameters is read.
        ''' </summary>
        Public Shared Function GetAccKindDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing) As DataTable
            Return ToolsFun.MsDbFun.GetDbTable("Select ackCode As Code, ackName As Name, ackCode, ackName From codAccKind Order By ackCode")
        End Function

        ''' <summary>使用者 parUsrSysNo 以權限 parUsePowerNo 可動支預算的單位（actPowerDep），排除已停用者。</summary>
        Public Shared Function GetActPowerDepDT(ByVal parUsrSysNo As Integer, ByVal parUsePowerNo As Integer, Optional ByVal parStopDate As Object = Nothing) As DataTable
            Dim objStop As Object = DbDate(parStopDate)
            ' The inner join keeps only units that have an actPowerDep row for this user and power
            ' number. @stop is always passed, but the SQL refers to it only when objStop holds a
            ' date.
            Return ToolsFun.MsDbFun.GetDbTable("Select D.dptCode As Code, D.dptName As Name, D.dptCode, D.dptName From actPowerDep P" & _
                " Join codDepartName D On D.dptCode=P.dptCode Where P.usrSysNo=@usr And P.usePowerNo=@power" & _
                If(objStop Is DBNull.Value, "", " And (D.dptStopDate Is Null Or D.dptStopDate>=@stop)") & " Order By D.dptCode", _
                Prms("@usr", parUsrSysNo, "@power", parUsePowerNo, "@stop", objStop))
        End Function

        Public Shared Function GetBgtSourceDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing) As DataTable
            ' There is no filter: every budget source is returned, ordered by orgCode, whatever is
            ' passed in.
            Return ToolsFun.MsDbFun.GetDbTable("Select orgCode As Code, orgName As Name, orgCode, orgName From codBgtSource Order By orgCode")
        End Function
    End Class

    Public Class codBaseItems
        ''' <summary>基本項目類別 parKind（如 "01"）的項目。</summary>
        Public Shared Function GetBaseItemsDT(ByVal parKind As String, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing) As DataTable
            ' Unlike the other lookups, the kind filter is never dropped: a Nothing parKind
            ' becomes "" and then matches only rows whose baiKind is empty.
            Return ToolsFun.MsDbFun.GetDbTable("Select baiCode As Code, baiName As Name, baiCode, baiName From codBaseItems Where baiKind=@kind Order By baiCode", _
                Prms("@kind", parKind & ""))
        End Function
    End Class

    Public Class codProdMethod
        Public Shared Function GetProdMethodDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing) As DataTable
            ' Every production method, ordered by pcmCode; the parameters are ignored.
            Return ToolsFun.MsDbFun.GetDbTable("Select pcmCode As Code, pcmName As Name, pcmCode, pcmName From codProdMethod Order By pcmCode")
        End Function
    End Class

    Public Class codVisaKind
        ''' <summary>簽辦類別；parProdFlag = "1" 只取採購案可用者。</summary>
        Public Shared Function GetVisaKindDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal parProdFlag As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing) As DataTable
            ' Any non-empty parProdFlag, not only "1", is compared with vskProdFlag. Nothing or ""
            ' lists every visa kind.
            Return ToolsFun.MsDbFun.GetDbTable("Select vskCode As Code, vskName As Name, vskCode, vskName From codVisaKind" & _
                If(parProdFlag & "" <> "", " Where vskProdFlag=@flag", "") & " Order By vskCode", Prms("@flag", parProdFlag & ""))
        End Function
    End Class

End Namespace

Namespace DB.BasicData.DAT.DAL
    Public Class CodLocalAuditName
        ''' <summary>查核（稽核）單位選項。</summary>
        Public Shared Function GetSelectDTForDDL(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing) As DataTable
            ' Every audit unit, ordered by lanCode; the eight parameters are not read.
            Return ToolsFun.MsDbFun.GetDbTable("Select lanCode As Code, lanName As Name, lanCode, lanName From codLocalAuditName Order By lanCode")
        End Function
    End Class
End Namespace
