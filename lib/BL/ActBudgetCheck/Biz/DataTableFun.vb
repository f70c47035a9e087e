Namespace BL.ActBudgetCheck.Biz
    Public Class DataTableFun
        ''' <summary>The rows of parDT with exact duplicates dropped (all columns compared), same columns.</summary>
        Public Shared Function GetDistinctDT(ByVal parDT As DataTable) As DataTable
            If parDT Is Nothing Then Return Nothing
            Return parDT.DefaultView.ToTable(True)
        End Function
    End Class
End Namespace
