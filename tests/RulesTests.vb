Imports System.Data.SqlClient
Imports Xunit

''' <summary>Budget and approval rules (lib/BL, lib/DB/ActComFun, lib/DB/LSBAct/CheckBudget.vb) against the SQL
''' Server stand-in: the ROC-114 applications of db/data.sql's "budget" section, and rows added in transactions
''' that are rolled back.</summary>
<Collection("Stack")>
Public Class RulesTests

    ''' <summary>
    ''' The shared stack fixture. Only its ConnStr is used here, to open the connections the rule
    ''' checks run on.
    ''' </summary>
    Private ReadOnly objStack As StackFixture

    ''' <summary>
    ''' xUnit passes in the one StackFixture of the "Stack" collection. Every test class in that
    ''' collection gets the same instance, so the program is started at most once.
    ''' </summary>
    Public Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    ''' <summary>Runs parWork in a transaction that is rolled back afterwards.</summary>
    Private Sub InRolledBackTrans(ByVal parWork As Action(Of SqlConnection, SqlTransaction))
        ' Each call opens its own connection. The Finally rolls back whatever parWork wrote even
        ' when an assertion inside it throws, so the seeded data is unchanged for other tests.
        ' Using then closes the connection.
        Using objConn As New SqlConnection(objStack.ConnStr)
            objConn.Open()
            ' While this local transaction is pending, SqlClient refuses commands on objConn that
            ' do not carry objTrans. That is why Exec and every rule call below are handed
            ' objTrans along with the connection.
            Dim objTrans As SqlTransaction = objConn.BeginTransaction()
            Try
                parWork(objConn, objTrans)
            Finally
                ' A rollback is all this helper ever ends with. Nothing done through
                ' InRolledBackTrans can be committed.
                objTrans.Rollback()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The command is built from parTrans.Connection and parTrans, so it joins the caller's
    ''' transaction and its changes disappear at the rollback.
    ''' </summary>
    Private Shared Sub Exec(ByVal parSql As String, ByVal parTrans As SqlTransaction)
        Using objCmd As New SqlCommand(parSql, parTrans.Connection, parTrans)
            objCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The three calls trace one plan/outlay total across the budget of 1,200. Adding 100, then
    ''' 200, then 201 to the 1,000 already used gives 1,100 (passes), 1,200 (passes) and 1,201
    ''' (throws).
    ''' </summary>
    <Fact>
    Public Sub CheckOverBudget_PassesWithinAndAtBudget_ThrowsOverIt()
        ' plan P101 / outlay 511 has a budget of 1,200, of which application 114/1 uses 1,000
        InRolledBackTrans(
            Sub(objConn, objTrans)
                Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 2, 3, '101', 114, 'P101', '511', 100)", objTrans)
                ' objDT is read only once, while the line still holds 100. The later pass/fail
                ' results follow the UPDATEs, so CheckOverBudget must total the used amount from
                ' the database through objConn/objTrans. It therefore sees these uncommitted rows.
                Dim objDT As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActVisaDT(114, 2, objConn, objTrans)
                ' Within budget, so no exception. Each call uses a different check type, and the
                ' fourth argument is Nothing here but omitted at the next calls, so it is
                ' optional.
                BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(objDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.立稿, objConn, Nothing, objTrans)
                ' 1,000 + 200 = 1,200 equals the budget exactly. The next call still passes, so
                ' the limit includes the budget amount itself.
                Exec("UPDATE actVisa SET acvMoney = 200 WHERE acmYear = 114 AND acmNo = 2 AND acvNo = 3", objTrans)
                BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(objDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.Visa, objConn, , objTrans)
                ' 1,000 + 201 = 1,201, one above the budget, so the next check must throw.
                Exec("UPDATE actVisa SET acvMoney = 201 WHERE acmYear = 114 AND acmNo = 2 AND acvNo = 3", objTrans)
                ' ThrowsAny accepts any exception type. The test pins down the message rather than
                ' the class.
                Dim objEx As Exception = Assert.ThrowsAny(Of Exception)(
                    Sub() BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(objDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.OutSourceAdd, objConn, , objTrans))
                ' The message names the plan and outlay and shows both amounts with thousands
                ' separators, here 1,200 and 1,201.
                Assert.Contains("計畫代碼：P101;用途別：511 超出預算（預算 1,200，已動支 1,201）", objEx.Message)
                ' Only the exceeded plan/outlay pair may be reported. A mention of P102 fails the
                ' test.
                Assert.DoesNotContain("P102", objEx.Message)
            End Sub)
    End Sub

    ''' <summary>
    ''' The result is a count of lines, not a yes/no. The same application gives 0 for a user with
    ''' power over both units and 1 for a user missing one.
    ''' </summary>
    <Fact>
    Public Sub CheckActNotPowerCnt_CountsLinesOfUnitsWithoutPower()
        ' 114/2 has lines of 102 and 101; user 1 has power over both, user 2 over 101 only
        Assert.Equal(0, BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(114, "R114002", 0, 1, 1, "Default"))
        ' User 2 has no power over unit 102, so the single 102 line is counted.
        Assert.Equal(1, BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(114, "R114002", 0, 2, 1, "Default"))
    End Sub

    ''' <summary>
    ''' CheckAutoDepPassByDepUser and CheckDepPassByOtherDep are called with the application number
    ''' both as a String ("1") and as an Integer (2), and with and without connection arguments.
    ''' </summary>
    <Fact>
    Public Sub DepPassChecks_OwnDepartmentLines_OtherDepartmentLines()
        ' 114/1: 101 lines only; 114/2 (work unit 102, unit-approved): a 102 line and a 101 line
        Assert.Equal(0, BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(114, "1", "101", Nothing, Nothing))
        ' Application 114/2 belongs to work unit 102 and has one 102 line, so the count is 1. Here
        ' the connection and transaction arguments are left out entirely.
        Assert.Equal(1, BL.ActFun.Biz.DataChecker.CheckAutoDepPassByDepUser(114, 2, "102"))
        Assert.Equal(0, BL.ActFun.Biz.DataChecker.CheckDepPassByOtherDep(114, 1, "101", Nothing, Nothing))
        ' The 101 line of 114/2 belongs to a department other than 102. With 114/2 unit-approved
        ' it is counted.
        Assert.Equal(1, BL.ActFun.Biz.DataChecker.CheckDepPassByOtherDep(114, 2, "102", Nothing, Nothing))
        InRolledBackTrans(
            Sub(objConn, objTrans)
                ' Clearing the unit pass flag inside the transaction tests that
                ' CheckDepPassByOtherDep depends on it. The check is given objConn/objTrans so it
                ' reads this uncommitted change.
                Exec("UPDATE actMain SET acmUnitPassFlag = '0' WHERE acmYear = 114 AND acmNo = 2", objTrans)
                ' Without unit approval the other department's line no longer counts, so 1 drops
                ' to 0.
                Assert.Equal(0, BL.ActFun.Biz.DataChecker.CheckDepPassByOtherDep(114, 2, "102", objConn, objTrans))
            End Sub)
    End Sub

    <Fact>
    Public Sub ChkSearchAcmWordNumM_Found_Unknown_OtherDepartment()
        ' These locals are ByRef outputs of ChkSearchAcmWordNumM. They are reused across calls, so
        ' each assertion reads what the latest call left in them.
        Dim strDep As String = Nothing, strPass As String = Nothing
        Dim intMonth, intEMonth, intSMonth As Integer
        ' The result is "OK" on success and a message otherwise. Mode "5" with department 102
        ' finds R114002, whose work unit is 102.
        Assert.Equal("OK", DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM(114, "R114002", "5", "102", "Prod", "", "M", "0", "1", strDep, intMonth, intEMonth, intSMonth, strPass))
        ' For R114002 the month outputs all come back 5, and strPass is "1" under mode "5". Under
        ' mode "2" it is "0", so which pass flag is reported depends on the mode.
        Assert.Equal({"102", "5", "5", "5", "1"}, {strDep, CStr(intMonth), CStr(intEMonth), CStr(intSMonth), strPass})
        ' For an unknown number the message carries the number that was searched for.
        Assert.Contains("查無動支編號：R114999", DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM(114, "R114999", "5", "102", "Prod", "", "M", "0", "1", strDep, intMonth, intEMonth, intSMonth, strPass))
        ' Under mode "5" the caller's department must own the application. Department 101 is
        ' refused for R114002.
        Assert.Contains("不屬於本單位", DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM(114, "R114002", "5", "101", "Prod", "", "M", "0", "1", strDep, intMonth, intEMonth, intSMonth, strPass))
        ' accounting (mode 2) finds every department's application, with its accounting pass state
        Assert.Equal("OK", DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumM(114, "R114002", "2", "101", "Prod", "", "M", "0", "1", strDep, intMonth, intEMonth, intSMonth, strPass))
        ' strDep is the application's department, 102, not the 101 the caller passed in.
        Assert.Equal({"102", "0"}, {strDep, strPass})
    End Sub

    <Fact>
    Public Sub ChkPayDataPassStatus_CountsPaymentsApprovedByAccounting()
        ' The status is returned as the string "1" or "0". Passing "1" or "" as the second
        ' argument gives the same answer for R114001, and the last argument is optional.
        Assert.Equal("1", DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(114, "1", "R114001", 0))
        Assert.Equal("1", DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(114, "", "R114001"))
        ' R114002 yields "0", unlike R114001.
        Assert.Equal("0", DB.ActComFun.DAT.ActDataStatus.ChkPayDataPassStatus(114, "2", "R114002", 0))
    End Sub

End Class
