Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports Xunit

''' <summary>What FrmActProdFlowApply adds to the main pages: sending an application to the
''' approval system (stand-in stubs/FlowWebService), the R9 lock, the approval account list and attachments.
''' Signed in on the start page, opened through the menu entries of db/data.sql ("flow menus": 125 has FlowMod=1);
''' each test adds its own application (department 101, plan P101, outlay 511).</summary>
<Collection("Stack")>
Public Class FlowPageTests
    Inherits PageTest

    Private Const FlowPath As String = "UI.ActProdApply.Web/FrmActProdFlowApply.aspx"
    Private Const FlowPage As String = FlowPath & "?MenuID=125"

    Public Sub New(ByVal parStack As StackFixture)
        MyBase.New(parStack)
    End Sub

    <Fact>
    Public Sub Send_PostsTheApplicationOnceWithPrefixB_SetsBPMFlag_AndRefusesTheSecondSend()
        Using objB As Browser = SignedIn("admin", "admin123")
            Dim strHtml As String = AddApplication(objB, "送簽核", "120")
            Dim strNum As String = Value(strHtml, "TBAcmWordNum")
            strHtml = objB.PostBack(strHtml, "BtnSend")
            Assert.Contains("寫入簽核系統成功", strHtml)
            Assert.Equal("1", DbVal("SELECT BPMFlag FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum) & "")
            ' the local connection string has no PRODHOST: the document goes with prefix B, as the staff's account
            Assert.Equal({"admin", "請購單", "B" & strNum, strNum}, Posts(strNum).Single().Skip(2).ToArray())

            strHtml = objB.PostBack(strHtml, "BtnSend")
            Assert.Contains("alert(""此筆資料已寫入簽核系統"")", strHtml)
            Assert.Single(Posts(strNum))
            ' a sent application is no longer edited here, nor listed for sending
            Assert.Contains("此筆資料已寫入簽核系統,禁止修改。", objB.PostBack(strHtml, "BtnEdit"))
            Assert.DoesNotContain(">" & strNum & "<", objB.Get(FlowPage))
        End Using
    End Sub

    <Fact>
    Public Sub Send_OfAnApplicationDeletedMeanwhile_SaysItDoesNotExist()
        Using objA As Browser = SignedIn("admin", "admin123"), objOther As Browser = SignedIn("admin", "admin123")
            Dim strHtml As String = AddApplication(objA, "送出前刪除", "80")
            Dim strNum As String = Value(strHtml, "TBAcmWordNum")
            Dim strOther As String = Find(objOther, strNum)
            objOther.PostBack(strOther, "BtnDelete")
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum)))

            strHtml = objA.PostBack(strHtml, "BtnSend")
            Assert.Contains("此筆資料不存在", strHtml)
            Assert.Empty(Posts(strNum))
        End Using
    End Sub

    <Fact>
    Public Sub Send_RefusedByTheApprovalSystem_SaysSoAndLeavesBPMFlag()
        Using objB As Browser = SignedIn("admin", "admin123")
            Dim strNum As String = Value(AddApplication(objB, "無簽核帳號", "60"), "TBAcmWordNum")
            ' filed for 王小明 (A0003, as accounting may do), who has no sign-in account and so none in the approval system
            DbExec("UPDATE actMain SET acmEmpNo='A0003' WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum)
            Dim strHtml As String = objB.PostBack(Find(objB, strNum), "BtnSend")
            Assert.Contains("寫入簽核系統失敗", strHtml)
            Assert.Equal("0", DbVal("SELECT ISNULL(BPMFlag,'0') FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum) & "")
            Assert.Empty(Posts(strNum))
        End Using
    End Sub

    <Fact>
    Public Sub FormTypeR9_DisablesEditing()
        Using objB As Browser = SignedIn("admin", "admin123")
            Dim strNum As String = Value(AddApplication(objB, "作廢單", "40"), "TBAcmWordNum")
            Assert.False(Disabled(Find(objB, strNum, "&FormType=R1"), "BtnEdit"))
            Dim strHtml As String = Find(objB, strNum, "&FormType=R9")
            Assert.True(Disabled(strHtml, "BtnEdit"))
            ' a browser posts no disabled button: the page stays out of edit mode
            Assert.True(Disabled(objB.PostBack(strHtml, "BtnEdit"), "BtnSave"))
        End Using
    End Sub

    <Fact>
    Public Sub BPMAccountList_ComesFromTheApprovalSystemForTheSignedInUser_AndIsSavedWithTheApplication()
        Using objAdmin As Browser = SignedIn("admin", "admin123")
            Assert.Equal({":......", "admin:系統管理者", "staff:一般使用者"}, OptionTexts(objAdmin.PostBack(objAdmin.Get(FlowPage), "BtnAdd"), "DDLBPMAccount"))
        End Using
        Using objStaff As Browser = SignedIn("staff", "staff123")
            Assert.Equal({":......", "staff:一般使用者"}, OptionTexts(objStaff.PostBack(objStaff.Get(FlowPage), "BtnAdd"), "DDLBPMAccount"))
            Dim strNum As String = Value(AddApplication(objStaff, "簽核帳號", "30"), "TBAcmWordNum")
            Assert.Equal("staff", DbVal("SELECT BPMAccount FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum) & "")
            Assert.Matches("id=""LBNowBPMAccount"">staff<", Find(objStaff, strNum))
        End Using
    End Sub

    <Fact>
    Public Sub Attachments_AreSavedWithTheApplication_AndListedWhenItIsSelected()
        Using objB As Browser = SignedIn("admin", "admin123")
            Dim strFile As String = "quote" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".txt"
            Dim strHtml As String = AddApplication(objB, "附件", "70", New String(" "c, 1500) & "報價", strFile, Fields("TBAcmMarkDate", intYear & "/03/05"))
            Dim strNum As String = Value(strHtml, "TBAcmWordNum")
            ' the list moves to the month of the application's date and shows it
            Assert.Equal("3", Selected(strHtml, "DDLSortMonth"))
            Assert.Contains(">" & strNum & "<", strHtml)
            Dim strKey As String = DbVal("SELECT acmFimPK FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum) & ""
            Assert.Equal(strFile, DbVal("SELECT fileName FROM sysAttachFile WHERE fileKey=@p0", strKey))
            Assert.Contains(strFile & " (2 KB, 系統管理者)", Find(objB, strNum))
        End Using
    End Sub

    <Fact>
    Public Sub Add_InCheckMode9_SavesTheAmountOfTBAcmMoney1()
        ' 補請款 (CheckMod=9) on a menu of this test's own: the checks and an edit take TBAcmMoney1, and so does an add
        DbExec("DELETE FROM sysMenu WHERE PK_MnuNo=126")
        DbExec("INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode, mnuSort) VALUES (126, N'補請款', @p0, 'mod=1&AcmKidNum=Prod&AllowAdd=1&FormNameFlag=1&CheckMod=9', 126)", FlowPath)
        Using objB As Browser = SignedIn("admin", "admin123")
            Dim strNum As String = Value(AddApplication(objB, "補請款", "120", parFields:=Fields("TBAcmMoney", "3000"), parMenu:=126), "TBAcmWordNum")
            Assert.Equal(120D, CDec(DbVal("SELECT acmMoney FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNum)))
        End Using
    End Sub

#Region "helpers"

    ''' <summary>Adds an application on the flow page (menu parMenu, 125 unless given) with one product line and one budget line of
    ''' parMoney, form 請購單 and the first approval account offered; parFileName (with parFileText) is uploaded
    ''' with the save, and parFields over the rest. Returns the page after the save.</summary>
    Private Function AddApplication(ByVal objB As Browser, ByVal parMemo As String, ByVal parMoney As String,
                                    Optional ByVal parFileText As String = Nothing, Optional ByVal parFileName As String = Nothing,
                                    Optional ByVal parFields As Dictionary(Of String, String) = Nothing, Optional ByVal parMenu As Integer = 125) As String
        Dim strHtml As String = objB.PostBack(objB.Get(FlowPath & "?MenuID=" & parMenu), "BtnAdd")
        Dim strBgtDep As String = NameOf_(strHtml, "$DDLdgBgtDepCode")
        strHtml = objB.PostBack(strHtml, strBgtDep, New Dictionary(Of String, String) From {{strBgtDep, "101"}})
        Dim strPlan As String = NameOf_(strHtml, "$DDLdgPlan")
        strHtml = objB.PostBack(strHtml, strPlan, New Dictionary(Of String, String) From {{strPlan, intYear & ":P101"}})
        Dim objFields As New Dictionary(Of String, String) From {
            {"TBAcmSubMemo", parMemo}, {"TBAcmMemo", parMemo}, {"TBAcmMoney", parMoney}, {"TBAcmMoney1", parMoney},
            {"DDLAcmFormName", "請購單"}, {"DDLBPMAccount", OptionTexts(strHtml, "DDLBPMAccount")(1).Split(":"c)(0)},
            {NameOf_(strHtml, "$DDLdgOul"), intYear & ":511"}, {NameOf_(strHtml, "$TBdgAcvMoney"), parMoney},
            {NameOf_(strHtml, "$TBdgPrdName"), "筆"}, {NameOf_(strHtml, "$TBdgPrdFac"), "廠商甲"},
            {NameOf_(strHtml, "$TBdgPrdQty"), "1"}, {NameOf_(strHtml, "$TBdgPrdPrice"), parMoney}}
        If parFields IsNot Nothing Then Merge(objFields, parFields)
        Dim objFiles As Dictionary(Of String, KeyValuePair(Of String, Byte())) = Nothing
        If parFileName IsNot Nothing Then
            objFiles = New Dictionary(Of String, KeyValuePair(Of String, Byte())) From {
                {"FileUploadManagerX1", New KeyValuePair(Of String, Byte())(parFileName, Encoding.UTF8.GetBytes(parFileText))}}
        End If
        Return objB.PostBack(strHtml, "BtnSave", objFields, "", objFiles)
    End Function

    ''' <summary>The flow page (menu 125, plus parQuery) moved to application parNum with TBSearchSql.</summary>
    Private Function Find(ByVal objB As Browser, ByVal parNum As String, Optional ByVal parQuery As String = "") As String
        Dim strHtml As String = objB.PostBack(objB.Get(FlowPage & parQuery), "TBSearchSql", New Dictionary(Of String, String) From {{"TBSearchSql", parNum}})
        Assert.Equal(parNum, Value(strHtml, "TBAcmWordNum"))
        Return strHtml
    End Function

    ''' <summary>The lines the approval-system stand-in recorded for document "B" &amp; parNum, split at tabs.</summary>
    Private Function Posts(ByVal parNum As String) As List(Of String())
        Dim strSetting As String = XDocument.Load(Path.Combine(objStack.RootDir, "web", "web.config")).Descendants("add").
            First(Function(x) CStr(x.Attribute("key")) = "FlowWebServicePosts").Attribute("value").Value
        Dim strPath As String = Path.GetFullPath(Path.Combine(objStack.RootDir, "web", strSetting))
        If Not File.Exists(strPath) Then Return New List(Of String())
        Return File.ReadAllLines(strPath, Encoding.UTF8).Select(Function(l) l.Split(ControlChars.Tab)).
            Where(Function(p) p.Length > 4 AndAlso p(4) = "B" & parNum).ToList()
    End Function

    ''' <summary>The name of the first input or list whose name ends with parEnd.</summary>
    Private Shared Function NameOf_(ByVal parHtml As String, ByVal parEnd As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(parHtml, "<(?:input|select)\b[^>]*\sname=""([^""]*" & Regex.Escape(parEnd) & ")""").Groups(1).Value)
    End Function

    ''' <summary>The options of list parName as "value:text".</summary>
    Private Shared Function OptionTexts(ByVal parHtml As String, ByVal parName As String) As String()
        Return Options(parHtml, parName).Select(Function(o) o(0) & ":" & o(1).Trim()).ToArray()
    End Function

#End Region

End Class
