Imports System.Data.SqlClient
Imports Xunit
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ

''' <summary>The data layer (lib/DB) against the SQL Server stand-in. Rows use ROC years 190-199, which no
''' other data has, and are removed again.</summary>
<Collection("Stack")>
Public Class DataLayerTests

    ''' <summary>
    ''' Fixture shared through the "Stack" collection; its ConnStr names the database that every
    ''' helper here opens a fresh connection to.
    ''' </summary>
    Private ReadOnly objStack As StackFixture

    Public Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    ''' <summary>
    ''' Runs one statement on its own connection and outside any transaction, so it works only on
    ''' rows that were already committed.
    ''' </summary>
    Private Sub Exec(ByVal parSql As String)
        Using objConn As New SqlConnection(objStack.ConnStr)
            objConn.Open()
            Using objCmd As New SqlCommand(parSql, objConn)
                objCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every row of year parYear from the three tables in the listed order, actMain last,
    ''' so no detail row of the year outlives its application.
    ''' </summary>
    Private Sub CleanYear(ByVal parYear As Integer)
        For Each strTab As String In {"actVisa", "actMain1", "actMain"}
            Exec("DELETE FROM " & strTab & " WHERE acmYear = " & parYear)
        Next
    End Sub

    ' an application of year parYear with one budget line on plan P101 / outlay 511 of db/data.sql's ROC-115 codes, in parTrans
    Private Shared Sub AddApp(ByVal parYear As Integer, ByVal parAcmNo As Integer, ByVal parMonth As Integer, ByVal parMoney As Double, ByVal parTrans As SqlTransaction)
        ' The word number is year * 100000 + acmNo (191 and 1 give "19100001"), and the mark date
        ' uses the Gregorian year, 191 + 1911 = 2102, e.g. "2102/3/5".
        BaseAct.InsertActMainData(parYear, parAcmNo, "Prod", parMonth, 5, parAcmWordNum:=CStr(parYear * 100000 + parAcmNo),
            parAcmMarkDate:=(parYear + 1911) & "/" & parMonth & "/5", parAcmWorkUnitNo:="101", parAcmWorkUserNo:="王小明",
            parAcmMoney:=parMoney, parAcmMemo:="測試", parTrans:=parTrans)
        BaseAct.InsertActVisaData(parYear, parAcmNo, 1, parYear, parMonth, "P101", 115, "511", "1", "1", "B01", "0", parMoney, "line", 0, "",
            parBgtDepCode:="101", parTrans:=parTrans)
    End Sub

    <Fact>
    Public Sub NewWordNumber_And_NextAcmNo1_FollowTheSavedRows()
        ' Try/Finally removes year 191's rows even when an assert fails partway.
        Try
            ' With no year-191 rows yet, the next number is 191 * 100000 + 1.
            Assert.Equal("19100001", BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, 191, 0))
            ' Before any actMain1 row of application 1 exists, the next acmNo1 is "1".
            Assert.Equal("1", BaseBiz.GetMaxAcmNo1Val(191, 1))
            Using objConn As New SqlConnection(objStack.ConnStr)
                objConn.Open()
                ' All three inserts share one transaction and are committed before the next
                ' asserts, because those calls are made without it.
                Dim objTrans As SqlTransaction = objConn.BeginTransaction()
                AddApp(191, 1, 3, 1000, objTrans)
                ' This sub-row has acmNo1 "1", so the next value read becomes "2".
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
    Public Sub RocDates_And_GetAccountDate_ClampToTheDefaultYear()
        ' 2024 - 1911 = 113, so the text and the Date both become "113/03/05"; an empty string
        ' stays empty.
        Assert.Equal("113/03/05", BaseBiz.WDateToCDate("2024/03/05"))
        Assert.Equal("113/03/05", BaseBiz.WDateToCDate(New Date(2024, 3, 5)))
        Assert.Equal("", BaseBiz.WDateToCDate(""))
        Dim intMonth, intDay As Integer
        ' A date inside the default year 113 keeps its own month and day.
        BaseBiz.GetAccountDate("2024/03/05", 113, 7, intMonth, intDay)
        Assert.Equal({3, 5}, {intMonth, intDay})
        ' 2023 is ROC 112, before the default year 113, so month and day clamp to 1/1.
        BaseBiz.GetAccountDate("2023/12/20", 113, 7, intMonth, intDay)
        Assert.Equal({1, 1}, {intMonth, intDay})
        ' An empty date falls back to the passed month 7 and day 1.
        BaseBiz.GetAccountDate("", 113, 7, intMonth, intDay)
        Assert.Equal({7, 1}, {intMonth, intDay})
    End Sub

    <Fact>
    Public Sub CheckLockDate_DisablesButtonsOnlyUpToTheLockDate()
        Dim objEdit As New System.Web.UI.WebControls.Button With {.Enabled = True}
        ' A record dated 113/01/31 against 2024/01/31, which is also 113/01/31: on the lock date
        ' itself, a message comes back and the button is disabled.
        Assert.NotEqual("", BaseBiz.CheckLockDate("9", "113/01/31", "2024/01/31", objEdit))
        Assert.False(objEdit.Enabled)
        objEdit.Enabled = True
        ' One day after the lock date gives an empty result and leaves the button enabled.
        Assert.Equal("", BaseBiz.CheckLockDate("9", "113/02/01", "2024/01/31", objEdit))
        Assert.True(objEdit.Enabled)
    End Sub

End Class
