Imports System.Data.SqlClient
Imports Xunit
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ

''' <summary>The data layer (lib/DB) against the SQL Server stand-in. Rows use ROC years 190-199, which no
''' other data has, and are removed again.</summary>
<Collection("Stack")>
Public Class DataLayerTests

    Private ReadOnly objStack As StackFixture

    Public Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    Private Sub Exec(ByVal parSql As String)
        Using objConn As New SqlConnection(objStack.ConnStr)
            objConn.Open()
            Using objCmd As New SqlCommand(parSql, objConn)
                objCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub CleanYear(ByVal parYear As Integer)
        For Each strTab As String In {"actVisa", "actMain1", "actMain"}
            Exec("DELETE FROM " & strTab & " WHERE acmYear = " & parYear)
        Next
    End Sub

    ' an application of year parYear with one budget line on plan P101 / outlay 511 of db/data.sql's ROC-115 codes, in parTrans
    Private Shared Sub AddApp(ByVal parYear As Integer, ByVal parAcmNo As Integer, ByVal parMonth As Integer, ByVal parMoney As Double, ByVal parTrans As SqlTransaction)
        BaseAct.InsertActMainData(parYear, parAcmNo, "Prod", parMonth, 5, parAcmWordNum:=CStr(parYear * 100000 + parAcmNo),
            parAcmMarkDate:=(parYear + 1911) & "/" & parMonth & "/5", parAcmWorkUnitNo:="101", parAcmWorkUserNo:="王小明",
            parAcmMoney:=parMoney, parAcmMemo:="測試", parTrans:=parTrans)
        BaseAct.InsertActVisaData(parYear, parAcmNo, 1, parYear, parMonth, "P101", 115, "511", "1", "1", "B01", "0", parMoney, "line", 0, "",
            parBgtDepCode:="101", parTrans:=parTrans)
    End Sub

    <Fact>
    Public Sub InsertEditDelete_InCallersTransaction_RollbackDropsCommitKeeps()
        Try
            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                AddApp(190, 1, 3, 1500, objTrans)
                objTrans.Rollback()
                Assert.Equal(0, BaseAct.GetAllActMainDT(190, parAcmNo:=1).Rows.Count)
                Assert.Equal(0, BaseAct.GetActVisaDT(190, 1).Rows.Count)

                objTrans = objConn.BeginTransaction()
                AddApp(190, 1, 3, 1500, objTrans)
                objTrans.Commit()
                objTrans = objConn.BeginTransaction()
                BaseAct.EditActMainData(190, "1", "Prod", 4, 6, parAcmWordNum:="19000001", parAcmMarkDate:="2101/04/06", parAcmWorkUnitNo:="102",
                                        parAcmMoney:=2000, parAcmMemo:="改", parTrans:=objTrans)
                objTrans.Commit()
            End Using
            Dim objRow As DataRow = BaseAct.GetAllActMainDT(190, parAcmNo:=1).Rows(0)
            Assert.Equal(2000D, CDec(objRow("acmMoney")))
            Assert.Equal("資訊中心", objRow("DepName"))
            Assert.Equal("190/04/06", BaseBiz.WDateToCDate(objRow("acmMarkDate")))
            Dim objLine As DataRow = BaseAct.GetActVisaDT(190, 1).Rows(0)
            Assert.Equal("總務行政計畫", objLine("PlanName") & "")
            Assert.Equal(1500D, CDec(objLine("acvMoney")))

            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                BaseAct.DeleteActMainData(190, "1", "測試", 0, Nothing, objTrans)
                objTrans.Commit()
            End Using
            Assert.Equal(0, BaseAct.GetAllActMainDT(190, parAcmNo:=1).Rows.Count)
            Assert.Equal(0, BaseAct.GetActVisaDT(190, 1).Rows.Count)
        Finally
            CleanYear(190)
        End Try
    End Sub

    <Fact>
    Public Sub NewWordNumber_And_NextAcmNo1_FollowTheSavedRows()
        Try
            Assert.Equal("19100001", BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, 191, 0))
            Assert.Equal("1", BaseBiz.GetMaxAcmNo1Val(191, 1))
            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                AddApp(191, 1, 3, 1000, objTrans)
                BaseBiz.InsertActMain1Data(191, 1, "1", 3, 9, "2102/3/9", "Prod", parAcmWorkUnitNo:="101", parAcmMoney:=400, parTrans:=objTrans)
                objTrans.Commit()
            End Using
            Assert.Equal("19100002", BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, 191, 0))
            Assert.Equal("2", BaseBiz.GetMaxAcmNo1Val(191, 1))
        Finally
            CleanYear(191)
        End Try
    End Sub

    <Fact>
    Public Sub ApprovalFlags_SetWithDateAndUser_ClearedAgain()
        Try
            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                AddApp(192, 1, 3, 1000, objTrans)
                BaseBiz.InsertActMain1Data(192, 1, "1", 3, 9, "2103/3/9", "Prod", parAcmWorkUnitNo:="101", parAcmMoney:=400, parTrans:=objTrans)
                BaseAct.UpdateAcmUnitPassFlag("actMain", 192, 1, "1", "2103/03/10", "主管", 900, -1, -1, Nothing, objConn, Nothing, objTrans, Nothing)
                BaseAct.UpdateAccPassFlag("actMain1", 192, 1, "1", "2103/03/11", "會計", Nothing, 1, -1, "同意", objConn, Nothing, objTrans, Nothing)
                BaseAct.UpdateSecrearyFlag(192, 1, 0, "1", "秘書", Nothing, -1, Nothing, objConn, Nothing, objTrans, Nothing)
                objTrans.Commit()
            End Using
            Dim objM As DataRow = BaseAct.GetAllActMainDT(192, parAcmNo:=1).Rows(0)
            Assert.Equal("1", objM("acmUnitPassFlag") & "")
            Assert.Equal("主管", objM("acmUnitPassUser") & "")
            Assert.Equal(900D, CDec(objM("acmUnitPassMoney")))
            Assert.Equal("1", objM("acmSecrearyFlag") & "")
            Dim objM1 As DataRow = BaseAct.GetAllVisaDT(192, 1, -1, 1, parKind:=2).Rows(0)
            Assert.Equal("1", objM1("acmPassFlag") & "")
            Assert.Equal("同意", objM1("acmPassMemo") & "")
            Assert.Equal("192/03/11", BaseBiz.WDateToCDate(objM1("acmPassDate")))

            BaseAct.UpdateAcmUnitPassFlag("actMain", 192, 1, "0", "", "主管", 0, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
            objM = BaseAct.GetAllActMainDT(192, parAcmNo:=1).Rows(0)
            Assert.Equal("0", objM("acmUnitPassFlag") & "")
            Assert.Equal("", objM("acmUnitPassUser") & "")
        Finally
            CleanYear(192)
        End Try
    End Sub

    <Fact>
    Public Sub GetAllActMainDT_PageWhereFragment_MonthRange_Sort()
        Try
            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                AddApp(193, 1, 2, 100, objTrans)
                AddApp(193, 2, 4, 200, objTrans)
                AddApp(193, 3, 6, 300, objTrans)
                AddApp(193, 4, 5, 400, objTrans)
                BaseAct.UpdateAcmUnitPassFlag("actMain", 193, 4, "1", "2104/05/06", "主管", -1, -1, -1, Nothing, objConn, Nothing, objTrans, Nothing)
                objTrans.Commit()
            End Using
            Dim objDT As DataTable = BaseAct.GetAllActMainDT(193, "Prod", 0, -1, Nothing, "-1", 3, 6, Nothing, "101", Nothing, -1, 0, 0, -1, Nothing,
                                                            " And IsNull(M.acmUnitPassFlag,'0')='0'", "M.acmMoney Desc", "0", Nothing, Nothing, Nothing, "1")
            Assert.Equal({3, 2}, objDT.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acmNo"))).ToArray())
            Assert.Equal(0, CInt(objDT.Rows(0)("acmProdBQNum")))
        Finally
            CleanYear(193)
        End Try
    End Sub

    <Fact>
    Public Sub RocDates_And_GetAccountDate_ClampToTheDefaultYear()
        Assert.Equal("113/03/05", BaseBiz.WDateToCDate("2024/03/05"))
        Assert.Equal("113/03/05", BaseBiz.WDateToCDate(New Date(2024, 3, 5)))
        Assert.Equal("", BaseBiz.WDateToCDate(""))
        Dim intMonth, intDay As Integer
        BaseBiz.GetAccountDate("2024/03/05", 113, 7, intMonth, intDay)
        Assert.Equal({3, 5}, {intMonth, intDay})
        BaseBiz.GetAccountDate("2023/12/20", 113, 7, intMonth, intDay)
        Assert.Equal({1, 1}, {intMonth, intDay})
        BaseBiz.GetAccountDate("", 113, 7, intMonth, intDay)
        Assert.Equal({7, 1}, {intMonth, intDay})
    End Sub

    <Fact>
    Public Sub CheckLockDate_DisablesButtonsOnlyUpToTheLockDate()
        Dim objEdit As New System.Web.UI.WebControls.Button With {.Enabled = True}
        Assert.NotEqual("", BaseBiz.CheckLockDate("9", "113/01/31", "2024/01/31", objEdit))
        Assert.False(objEdit.Enabled)
        objEdit.Enabled = True
        Assert.Equal("", BaseBiz.CheckLockDate("9", "113/02/01", "2024/01/31", objEdit))
        Assert.True(objEdit.Enabled)
    End Sub

    <Fact>
    Public Sub GetMenuModeDT_KnownAndUnknownMenuID()
        Exec("INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (9901, N'測試', 'T', 'x.aspx', 'mod=2&AcmKidNum=Prod', 9901)")
        Try
            Dim objSL As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT("9901", Nothing)
            Assert.Equal("9901", objSL("PK_MnuNo"))
            Assert.Equal("mod=2&AcmKidNum=Prod", objSL("mnuMode"))
            Assert.Equal("測試", objSL("mnuName"))
            Assert.Equal("", DB.SystemData.DAT.SysDataDT.GetMenuModeDT("9902")("PK_MnuNo") & "")
        Finally
            Exec("DELETE FROM sysMenu WHERE PK_MnuNo = 9901")
        End Try
    End Sub

End Class
