Imports DB.DbHelp

Namespace DB.DbSum.DAT
    Public Class BudgetDT
        ''' <summary>副號檢查：同一年度有多筆相同動支字號時，依 acmNo 次序給副號 0、1、2...（acmWordNumSubNo），只有一筆時為 0。
        ''' parAutoFix 為 False 時不改資料。</summary>
        Public Shared Sub ChkWordNum(ByVal parAcmWordNum As String, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, _
            Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, _
            Optional ByVal par7 As Object = Nothing, Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Object = Nothing, _
            Optional ByVal parAutoFix As Boolean = True)
            ' Nothing is written when auto-fix is off or no word number is given.
            If Not parAutoFix OrElse parAcmWordNum & "" = "" Then Exit Sub
            ' Each row's sub number is the count of rows in the same year with the same word
            ' number and a smaller acmNo. So acmNo 5, 8 and 9 get "0", "1" and "2". LTRIM removes
            ' the padding that STR adds.
            ToolsFun.MsDbFun.GetDbExec("Update actMain Set acmWordNumSubNo=LTRIM(STR((Select Count(*) From actMain X Where X.acmYear=actMain.acmYear" & _
                " And X.acmWordNum=actMain.acmWordNum And X.acmNo<actMain.acmNo))) Where acmYear=@acmYear And acmWordNum=@w", _
                Prms("@acmYear", parAcmYear, "@w", parAcmWordNum))
        End Sub
    End Class
End Namespace
