Imports System.Data.SqlClient
Imports ToolsFun
Imports Xunit

''' <summary>Rules of the helpers that need no database.</summary>
Public Class LibTests

    <Theory>
    <InlineData("115/01/05", "2026/01/05")>
    <InlineData("115-1-5", "2026/01/05")>
    <InlineData("1150105", "2026/01/05")>
    <InlineData("99/12/31", "2010/12/31")>
    <InlineData("2026/01/05", "2026/01/05")>
    <InlineData(" 20260105 ", "2026/01/05")>
    <InlineData("115/02/29", Nothing)>
    <InlineData("115/13/01", Nothing)>
    <InlineData("0/01/05", Nothing)>
    <InlineData("115/01", Nothing)>
    <InlineData("abc", Nothing)>
    <InlineData("", Nothing)>
    <InlineData(Nothing, Nothing)>
    Public Sub StrToDate_ReadsRocAndGregorian_EmptyOrMalformedGiveNothing(ByVal parText As String, ByVal parExpected As String)
        Assert.Equal(parExpected, WebDateFun.StrToDate(parText, 0))
    End Sub

    <Fact>
    Public Sub SetItems_Refill_KeepsSelectedValueAndShowsCode()
        Dim objDT As New DataTable
        objDT.Columns.Add("Code") : objDT.Columns.Add("Name")
        objDT.Rows.Add("A0001", "王小明") : objDT.Rows.Add("A0002", "李小華")
        ' as after showing a record: one item holding the stored value
        Dim objDDL As New DropDownList
        objDDL.Items.Add(New ListItem("A0002 李小華", "A0002"))
        WebDDListFun.SetItems(objDDL, objDT, , , True, False)
        Assert.Equal(2, objDDL.Items.Count)
        Assert.Equal("A0002", objDDL.SelectedValue)
        Assert.Equal("A0001 王小明", objDDL.Items(0).Text)
        ' a stored value the new list lacks: dropped, or kept when asked
        objDDL.Items.Clear() : objDDL.Items.Add(New ListItem("舊單位", "D99"))
        WebDDListFun.SetItems(objDDL, objDT, "......")
        Assert.Equal(New String() {"", "A0001", "A0002"}, objDDL.Items.Cast(Of ListItem).Select(Function(i) i.Value).ToArray())
        objDDL.Items.Clear() : objDDL.Items.Add(New ListItem("舊單位", "D99"))
        WebDDListFun.SetItems(objDDL, objDT, , , False, True)
        Assert.Equal("D99", objDDL.SelectedValue)
        Assert.Equal(3, objDDL.Items.Count)
    End Sub

End Class

''' <summary>MsDbFun on the caller's connection and transaction, against the running SQL Server stand-in.</summary>
<Collection("Stack")>
Public Class LibDbTests

    Private ReadOnly objStack As StackFixture

    Public Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    Private Shared Function KeyParams(ByVal parKey As String) As DbClass.ParameterCollection
        Dim objParams As New DbClass.ParameterCollection
        objParams.Add(New SqlParameter("@fileKey", parKey))
        objParams.Add(New SqlParameter("@fileName", "報告.txt"))
        Return objParams
    End Function

    Private Const cInsert As String = "INSERT INTO sysAttachFile (fileKey, fileName, fileSize, fileContent, createUserName, createUserNo, createDate) VALUES (@fileKey, @fileName, 3, 'YWJj', N'測試', 1, GETDATE())"
    Private Const cCount As String = "SELECT COUNT(*) FROM sysAttachFile WHERE fileKey = @fileKey AND fileName = @fileName"

    <Fact>
    Public Sub GetDbExec_InCallersTransaction_RollbackDropsCommitKeeps()
        Dim strKey As String = Guid.NewGuid().ToString("N")
        ' one collection serves several commands in a row
        Dim objParams As DbClass.ParameterCollection = KeyParams(strKey)
        Using objConn As New SqlConnection(objStack.ConnStr)
            objConn.Open()
            Dim objTrans As SqlTransaction = objConn.BeginTransaction()
            Assert.Equal(1, MsDbFun.GetDbExec(cInsert, objParams, objConn, objTrans))
            Assert.Equal(1, CInt(MsDbFun.GetDbVal(cCount, objParams, objConn, objTrans)))
            objTrans.Rollback()
            Assert.Equal(0, CInt(MsDbFun.GetDbVal(cCount, objParams, objConn)))

            objTrans = objConn.BeginTransaction()
            MsDbFun.GetDbExec(cInsert, objParams, Nothing, objTrans)
            objTrans.Commit()
        End Using
        Using objOther As New SqlConnection(objStack.ConnStr)
            Dim objDT As DataTable = MsDbFun.GetDbTable("SELECT fileName, createUserName FROM sysAttachFile WHERE fileKey = @fileKey", KeyParams(strKey), objOther)
            Assert.Equal(1, objDT.Rows.Count)
            Assert.Equal("報告.txt", objDT.Rows(0)("fileName"))
            Assert.Equal("測試", objDT.Rows(0)("createUserName"))
        End Using
    End Sub

End Class
