Namespace BL.ActBudgetCheck.Biz.EnumFun
    ''' <summary>Which save asks for the budget check (CheckOverBudget): 立稿 = edit of an application,
    ''' 表單填寫申請 = new application, Visa = edit on the flow page, OutSourceAdd = new application on the flow page.</summary>
    Public Enum ActBudgetCheckType
        立稿 = 1
        表單填寫申請 = 2
        Visa = 3
        OutSourceAdd = 4
    End Enum
End Namespace
