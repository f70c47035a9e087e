Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>The jobs of the re-sign pages on FrmActSubApply and FrmActProdFlowSubApply: signed in on
''' the start page, opened through the menu entries of db/data.sql ("sub menus": 201 normal, 202 department mod=5, 203 secretary
''' mod=3, 204 accounting mod=2; the flow page 211-214 and 215 with FlowMod=1), asserting on the page and on actMain1/actVisa1.
''' Each test puts the application it re-signs (actMain, actVisa lines on plan P101) and, where the job needs them, earlier
''' re-signs into the database itself; admin's applications are in department 101, other people's elsewhere.</summary>
<Collection("Stack")>
Public Class SubPageTests
    Inherits PageTest

    ''' <summary>
    ''' The re-sign page itself. The flow variant below shares the same jobs and adds sending to the
    ''' approval system.
    ''' </summary>
    Private Const SubPage As String = "UI.ActProdApply.Web/FrmActSubApply.aspx"
    Private Const FlowPage As String = "UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx"
    ''' <summary>
    ''' The page text expected when the MenuID is not granted to the signed-in user.
    ''' </summary>
    Private Const NoRight As String = "您沒有權限進入此單元。"

    ''' <summary>
    ''' The fixture is handed to PageTest, which keeps it in objStack and offers the data and page
    ''' helpers used here.
    ''' </summary>
    Public Sub New(ByVal parStack As StackFixture)
        MyBase.New(parStack)
    End Sub

#Region "FrmActSubApply"

    <Fact>
    Public Sub Open_GoesThroughTheGates_AndListsTheApplicationsWithTheirCount()
        Using objB As New Browser(objStack)
            ' Not signed in, the page redirects to the start page before any menu check.
            objB.Get(SubPage & "?MenuID=201")
            Assert.Equal("/Default.aspx", objB.LastUrl.AbsolutePath)
        End Using
        Using objB As Browser = SignedIn()
            ' Signed in but on a menu that is not granted, the page shows the refusal text instead
            ' of the list.
            Assert.Contains(NoRight, objB.Get(SubPage & "?MenuID=999"))
            ' Two lines of 6,000 and 4,000 on plan P101, giving an application of 10,000.
            Dim strNo As String = NewApplication("A0001", "101", 6000, 4000)
            Dim strHtml As String = objB.Get(SubPage & "?MenuID=201")
            ' Rebuilds the page's list filter in SQL: this year, kind Prod, employee A0001, month
            ' up to now, no form name, and department 101. The department may be the work unit, an
            ' assignment in actMainAss or the work unit of a re-sign in actMain1. @p0 serves the
            ' sub-queries too.
            Dim intCnt As Integer = CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND IsNull(acmKidNum,'')='Prod' AND acmEmpNo='A0001' AND acmMonth<=@p1 AND IsNull(acmFormName,'')='' AND (acmWorkUnitNo='101'" &
                                               " OR acmNo IN (SELECT acmNo FROM actMainAss WHERE acmYear=@p0 AND assWorkUnitNo='101') OR acmNo IN (SELECT acmNo FROM actMain1 WHERE acmYear=@p0 AND acmWorkUnitNo='101'))", intYear, intMonth))
            ' The record count is shown with separators, so 1234 rows read "1,234".
            Assert.Equal(Format(intCnt, "#,0"), RecordCount(strHtml))
            ' On opening, the form holds the application just added, which has the highest acmNo.
            Assert.Equal(strNo, Value(strHtml, "TBAcmWordNum"))
            ' One money box per original line, in line order, with thousands separators.
            Assert.Equal({"6,000", "4,000"}, Values(strHtml, "TBdgAcvMoney"))
        End Using
    End Sub

    <Fact>
    Public Sub Filter_ByApprovalStateAndMonth_ReloadsTheList()
        Using objB As Browser = SignedIn()
            ' Committed rows outlive the test, so later changes to this application must be undone
            ' at the end.
            Dim strNo As String = NewApplication("A0001", "101", 1000)
            ' an application of February: listed up to February, not up to January
            DbExec("UPDATE actMain SET acmMonth=2 WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo)
            ' Each PostBack posts the page returned by the one before, so the month chosen here
            ' stays in force for the pass-flag filter.
            Dim strHtml As String = objB.PostBack(objB.Get(SubPage & "?MenuID=201"), "DDLSortMonth", Fields("DDLSortMonth", "2"))
            ' Pass flag "1" lists approved applications only. The new, unapproved one disappears.
            strHtml = objB.PostBack(strHtml, "DDLSortPassFlag", Fields("DDLSortPassFlag", "1"))
            Assert.DoesNotContain(strNo, GridWordNums(strHtml))
            strHtml = objB.PostBack(strHtml, "DDLSortPassFlag", Fields("DDLSortPassFlag", "0"))
            Assert.Contains(strNo, GridWordNums(strHtml))
            ' Month 1 leaves out applications of month 2 even with the pass flag at "0".
            strHtml = objB.PostBack(strHtml, "DDLSortMonth", Fields("DDLSortMonth", "1"))
            Assert.DoesNotContain(strNo, GridWordNums(strHtml))
            ' back in this month, as the main pages' lists of this month count it
            DbExec("UPDATE actMain SET acmMonth=@p2 WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo, intMonth)
        End Using
    End Sub

    <Fact>
    Public Sub FindByNumber_AndChoosingTheSubNumber_ShowThatReSign()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000, 4000)
            ' Two earlier re-signs, numbers 1 and 2, each with one line on the first budget line.
            AddReSign(strNo, 1, 300)
            AddReSign(strNo, 2, 500)
            ' "number-1" asks for re-sign 1 directly. Open also checks that the base number was
            ' found.
            Dim strHtml As String = Open(objB, SubPage, 201, strNo & "-1")
            Assert.Equal(strNo, Value(strHtml, "TBAcmWordNum"))
            ' Names resolves a control id to its posted name. Single asserts that there is exactly
            ' one sub-number list.
            Assert.Equal("1", Selected(strHtml, Names(strHtml, "DDLAcmNo1").Single()))
            Assert.Equal("300", Value(strHtml, Names(strHtml, "TBAcmMoney1").Single()))
            ' Picking 2 in the sub-number list posts back and loads re-sign 2. Its total and its
            ' first line now both read 500.
            strHtml = objB.PostBack(strHtml, Names(strHtml, "DDLAcmNo1").Single(), Fields(Names(strHtml, "DDLAcmNo1").Single(), "2"))
            Assert.Equal("500", Value(strHtml, Names(strHtml, "TBAcmMoney1").Single()))
            Assert.Equal("500", Values(strHtml, "TBdlAcvMoney").First())
            Assert.Empty(Alerts(strHtml))
            ' An unknown number does not clear the form. The page answers with a message naming
            ' that number.
            strHtml = objB.PostBack(strHtml, "TBSearchSql", Fields("TBSearchSql", "NOSUCH01"))
            Assert.Contains("查無動支編號：NOSUCH01", strHtml)
        End Using
    End Sub

    <Fact>
    Public Sub SelectAndPage_ShowTheChosenRowsOfDataGrid1()
        ' another department's applications, listed by accounting (mod=2, every department)
        For intI As Integer = 1 To 11
            NewApplication("A0003", "102", 100)
        Next
        Using objB As Browser = SignedIn()
            ' Menu 204 is the accounting mode, which lists every department's applications. The
            ' department filter then narrows the list to 102.
            Dim strHtml As String = objB.Get(SubPage & "?MenuID=204")
            strHtml = objB.PostBack(strHtml, "DDLSortDep", Fields("DDLSortDep", "102"))
            ' Same filter as the page's list but without an employee, ordered by acmNo DESC, as
            ' the grid is expected to be.
            Dim lstNos As List(Of String) = DbList("SELECT acmWordNum FROM actMain WHERE acmYear=@p0 AND IsNull(acmKidNum,'')='Prod' AND acmMonth<=@p1 AND IsNull(acmFormName,'')='' AND (acmWorkUnitNo='102'" &
                                                   " OR acmNo IN (SELECT acmNo FROM actMainAss WHERE acmYear=@p0 AND assWorkUnitNo='102') OR acmNo IN (SELECT acmNo FROM actMain1 WHERE acmYear=@p0 AND acmWorkUnitNo='102')) ORDER BY acmNo DESC", intYear, intMonth)
            Assert.Equal(Format(lstNos.Count, "#,0"), RecordCount(strHtml))
            ' The first page holds the first 10 applications of that order.
            Assert.Equal(lstNos.Take(10).ToList(), GridWordNums(strHtml))
            ' The pager link "2" shows the rows after the first 10. The 11 extra applications
            ' guarantee that it exists.
            strHtml = objB.PostBack(strHtml, LinkByText(strHtml, "2"))
            Assert.Equal(lstNos.Skip(10).Take(10).ToList(), GridWordNums(strHtml))
            ' The last row of page 2 is picked, so choosing a row also has to work after paging.
            Dim strPicked As String = GridWordNums(strHtml).Last()
            strHtml = objB.PostBack(strHtml, GridLink(strHtml, strPicked))
            Assert.Equal(strPicked, Value(strHtml, "TBAcmWordNum"))
        End Using
    End Sub

    <Fact>
    Public Sub Add_SavesTheReSignAndItsLines()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000, 4000)
            ' BtnAdd starts a new re-sign with one money box per original line. Here there are
            ' two, for 6,000 and 4,000.
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo), "BtnAdd")
            Dim lstMoney As List(Of String) = Names(strHtml, "TBdlAcvMoney")
            ' 3,000 + 1,000 = 4,000 becomes the re-sign's acmMoney checked below.
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields(lstMoney(0), "3000", lstMoney(1), "1000"))
            Assert.Empty(Alerts(strHtml))
            ' The first re-sign of an application gets number 1, and the page selects it after
            ' saving.
            Assert.Equal("1", Selected(strHtml, Names(strHtml, "DDLAcmNo1").Single()))
            Dim objM1 As DataRow = Db("SELECT * FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo)).Rows.Cast(Of DataRow).Single()
            Assert.Equal(1, CInt(objM1("acmNo1")))
            Assert.Equal(4000D, CDec(objM1("acmMoney")))
            ' Summary and employee are taken over from the application, which NewApplication
            ' created with this summary for A0001.
            Assert.Equal("辦公用品", objM1("acmSubMemo") & "")
            Assert.Equal("A0001", objM1("acmEmpNo") & "")
            ' each original line sums its own re-sign lines: neither is used up, so neither is closed
            Assert.Equal({"1:1:3000.00:0", "2:1:1000.00:0"}, VisaLines(strNo, 1))
        End Using
    End Sub

    <Fact>
    Public Sub Add_OfAnApplicationSavedOnAMainPage_SavesTheReSignAndItsLines_AndSelectingItShowsItsProducts()
        Using objB As Browser = SignedIn()
            ' Each pair is a main page with its menu, then the re-sign page and menu that go with
            ' it: normal pages 101/201 and flow pages 121/211.
            For Each objPages In {Tuple.Create("UI.ActProdApply.Web/FrmActApply.aspx", 101, SubPage, 201), Tuple.Create("UI.ActProdApply.Web/FrmActProdFlowApply.aspx", 121, FlowPage, 211)}
                ' two budget lines, the second on department 102, and a product line of their total, added on the main page
                Dim objFields As Dictionary(Of String, String) = Nothing
                ' AddProductLine fills objFields, through its ByRef argument, with the product
                ' line of 1 × 1,000 posted at save time.
                Dim strHtml As String = AddProductLine(objB, objB.PostBack(objB.Get(objPages.Item1 & "?MenuID=" & objPages.Item2), "BtnAdd"), "1", "1000", objFields)
                ' VisaPrefix is the id prefix of the budget-line controls. BtnAddRow adds the
                ' second budget line.
                strHtml = objB.PostBack(strHtml, VisaPrefix(strHtml) & "BtnAddRow", Fields(VisaPrefix(strHtml) & "TBQty", "1"))
                Dim strLineDep As String = Names(strHtml, "DDLdgBgtDepCode")(1)
                strHtml = objB.PostBack(strHtml, strLineDep, Fields(strLineDep, "102"))
                strHtml = ChoosePlan(objB, ChoosePlan(objB, strHtml, 0, "P101"), 1, "P102")
                Merge(objFields, LineFields(strHtml, 0, "511", "600"))
                ' The 600 + 400 lines match the product line and TBAcmMoney of 1,000.
                Merge(objFields, LineFields(strHtml, 1, "746", "400"))
                Merge(objFields, Fields("TBAcmSubMemo", "主頁新增", "TBAcmMemo", "主頁新增", "TBAcmMoney", "1000", "TBAcmMoney1", "1000", "DDLAcmFormName", "請購單"))
                ' WordNum reads the new application's number from the page shown after saving.
                Dim strNo As String = WordNum(objB.PostBack(strHtml, "BtnSave", objFields))
                strHtml = objB.PostBack(Open(objB, objPages.Item3, objPages.Item4, strNo), "BtnAdd")
                Dim lstMoney As List(Of String) = Names(strHtml, "TBdlAcvMoney")
                ' the flow page also takes the re-sign's total (TBAcmMoney2) and its product line
                Dim objReSign As Dictionary(Of String, String) = Fields(lstMoney(0), "600", lstMoney(1), "400", "DDLAcmFormName", "請購單")
                ' TBAcmMoney2 exists only on the flow page. On the normal page Names finds nothing
                ' and the empty dictionary adds no field.
                Merge(objReSign, Names(strHtml, "TBAcmMoney2").ToDictionary(Function(n) n, Function(n) "1000"))
                Merge(objReSign, Fields(Names(strHtml, "TBdgPrdName")(0), "再簽品", Names(strHtml, "TBdgPrdFac")(0), "乙廠商", Names(strHtml, "TBdgPrdQty")(0), "1", Names(strHtml, "TBdgPrdPrice")(0), "1000"))
                strHtml = objB.PostBack(strHtml, "BtnSave", objReSign)
                Assert.Empty(Alerts(strHtml))
                Assert.Equal({"1:1:600.00:1", "2:1:400.00:1"}, VisaLines(strNo, 1))
                ' each re-sign line takes a business of its original line's department
                Assert.Equal({"B01", "B02"}, DbList("SELECT acvBizCode FROM actVisa1 WHERE acmYear=@p0 AND acmNo=@p1 ORDER BY acvNo", intYear, AcmNo(strNo)))
                Assert.Equal(1000D, CDec(DbVal("SELECT acmMoney FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=1", intYear, AcmNo(strNo))))
                ' selected in the list after another application, it shows the products of its re-sign at once
                strHtml = objB.Get(objPages.Item3 & "?MenuID=" & objPages.Item4)
                ' Another application is selected first, so choosing strNo next is a real change
                ' of selection.
                strHtml = objB.PostBack(strHtml, GridLink(strHtml, GridWordNums(strHtml).First(Function(n) n <> strNo)))
                strHtml = objB.PostBack(strHtml, GridLink(strHtml, strNo))
                ' The product names expected on the page are read from actMainProdItem for re-sign
                ' 1, in the order the query returns them.
                Assert.Equal(DbList("SELECT prdName FROM actMainProdItem WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=1", intYear, AcmNo(strNo)), Values(strHtml, "TBdgPrdName").ToList())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Add_WhileBidOrPaymentRowsExist_IsRefused()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 1000)
            ' A row in actVisa2 for the application, with acmNo1 0, is enough to block a new
            ' re-sign.
            DbExec("INSERT INTO actVisa2 (acmYear, acmNo, acmNo1, acvNo, av2Money) VALUES (@p0, @p1, 0, 1, 500)", intYear, AcmNo(strNo))
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo), "BtnAdd")
            Assert.Contains("此筆動支不可進行再簽。原因為決標或報支階段已經有資料存在。", Alerts(strHtml))
            ' Besides the alert, the save button is disabled and no actMain1 row is written.
            Assert.True(Disabled(strHtml, "BtnSave"))
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))))
        End Using
    End Sub

    <Fact>
    Public Sub Add_ReSignTotalAboveTheOriginalAmount_IsRefused()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000, 4000)
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo), "BtnAdd")
            ' Only the first line's box is posted, with 7,000 against its original 6,000. That
            ' exceeds the original amount.
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields(Names(strHtml, "TBdlAcvMoney")(0), "7000"))
            ' The alert numbers the offending line, here 1.
            Assert.Contains("第 1 筆 再簽總額超過原動支金額。", Alerts(strHtml))
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))))
        End Using
    End Sub

    <Fact>
    Public Sub Lines_SplitBudgetDepartmentAndClose_AreSavedWithTheReSign()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000, 4000)
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo), "BtnAdd")
            ' each original line's split is judged by its own lines: 3,000 of line 2's 4,000 leaves it open
            strHtml = objB.PostBack(strHtml, Names(strHtml, "BtnSplit")(1), Fields(Names(strHtml, "TBdlAcvMoney")(0), "1000", Names(strHtml, "TBdlAcvMoney")(1), "3000"))
            ' The split adds a third money box after the two original lines.
            Assert.Equal(3, Names(strHtml, "TBdlAcvMoney").Count)
            Assert.False(Disabled(strHtml, Names(strHtml, "BtnSplit")(1)))
            ' After the split exactly one department list exists, and choosing 102 in it is kept
            ' through the postback.
            Dim strDep As String = Names(strHtml, "DDLBgtDep").Single()
            strHtml = objB.PostBack(strHtml, strDep, Fields(strDep, "102"))
            Assert.Equal("102", Selected(strHtml, strDep))
            Dim lstMoney As List(Of String) = Names(strHtml, "TBdlAcvMoney")
            Dim objFields As Dictionary(Of String, String) = Fields(lstMoney(0), "1000", lstMoney(1), "1000", lstMoney(2), "500",
                                                                    Names(strHtml, "TBdgAdjustMoney")(0), "5000", Names(strHtml, "CBdgClose")(0), "on")
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.Empty(Alerts(strHtml))
            Assert.Equal({"1:1:1000.00:1", "2:1:1000.00:0", "2:2:500.00:0"}, VisaLines(strNo, 1))
            Assert.Equal(5000D, CDec(DbVal("SELECT acvAdjustMoney FROM actVisa1 WHERE acmYear=@p0 AND acmNo=@p1 AND acvNo=1", intYear, AcmNo(strNo))))
        End Using
    End Sub

    <Fact>
    Public Sub EditAndCancel_ChangeTheReSignOnlyWhenSaved()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000)
            AddReSign(strNo, 1, 300)
            ' Opening "number-1" and pressing BtnEdit puts the existing re-sign of 300 into edit
            ' mode.
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo & "-1"), "BtnEdit")
            ' what this re-sign may take: the line's amount less every re-sign, plus this one's own
            Assert.Equal({"6,000"}, Values(strHtml, "TBdgAcvMoney"))
            ' a split line ticked 刪除 counts neither in the check nor in the re-sign's total
            strHtml = objB.PostBack(strHtml, Names(strHtml, "BtnSplit")(0))
            ' The second box of 7,000 would exceed 6,000, but its delete tick drops it. Only 400
            ' is checked and saved.
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields(Names(strHtml, "TBdlAcvMoney")(0), "400", Names(strHtml, "TBdlAcvMoney")(1), "7000", Names(strHtml, "CBDel")(1), "on"))
            Assert.Empty(Alerts(strHtml))
            Assert.Equal({"1:1:400.00:0"}, VisaLines(strNo, 1))
            Assert.Equal(400D, CDec(DbVal("SELECT acmMoney FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))))
            strHtml = objB.PostBack(strHtml, "BtnEdit")
            ' a refused edit leaves the re-sign as it was
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields(Names(strHtml, "TBdlAcvMoney")(0), "7000", Names(strHtml, "TBAcmSubMemo").Single(), "退回"))
            Assert.Contains("第 1 筆 再簽總額超過原動支金額。", Alerts(strHtml))
            ' CAST to int makes the amount join as "400". The memo is still the one AddReSign
            ' wrote, because the refused save kept nothing.
            Assert.Equal("再簽|400", String.Join("|", Db("SELECT acmSubMemo, CAST(acmMoney AS int) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo)).Rows(0).ItemArray))
            ' Cancel ignores the posted 999 and shows the saved amount again.
            strHtml = objB.PostBack(strHtml, "BtnCancel", Fields(Names(strHtml, "TBdlAcvMoney")(0), "999"))
            Assert.Equal("400", Values(strHtml, "TBdlAcvMoney").Single())
            Assert.Equal({"1:1:400.00:0"}, VisaLines(strNo, 1))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheReSignAndItsLines()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000)
            AddReSign(strNo, 1, 300)
            ' Deleting re-sign 1 removes its actMain1 row and its actVisa1 lines.
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 201, strNo & "-1"), "BtnDelete")
            Assert.Empty(Alerts(strHtml))
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))))
            Assert.Empty(VisaLines(strNo, 1))
            ' With no re-sign left, the sub-number list has no selected value.
            Assert.Equal("", Selected(strHtml, Names(strHtml, "DDLAcmNo1").Single()))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_OfAnApprovedReSign_IsRefused()
        ' staff's application of department 102, assigned to staff's department 101; its re-sign has an automatic bid
        ' (so staff may edit or delete it) and was approved by accounting
        Dim strNo As String = NewApplication("A0002", "102", 2000)
        ' The assignment to department 101 is what lists the 102 application for staff.
        DbExec("INSERT INTO actMainAss (acmYear, acmNo, assWorkUnitNo) VALUES (@p0, @p1, '101')", intYear, AcmNo(strNo))
        AddReSign(strNo, 1, 700)
        DbExec("UPDATE actMain1 SET acmAutoBidFlag='1', acmPassFlag='1' WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))
        ' An actMain2 row for re-sign 1 is added alongside its automatic bid flag.
        DbExec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmMoney) VALUES (@p0, @p1, 1, 700)", intYear, AcmNo(strNo))
        ' Signed in as staff rather than through SignedIn, so the department and the rights are
        ' staff's.
        Using objB As New Browser(objStack)
            objB.SignIn("staff", "staff123")
            Dim strHtml As String = Open(objB, SubPage, 201, strNo & "-1")
            ' The button is enabled, so the refusal below comes from the server-side check at
            ' delete time.
            Assert.False(Disabled(strHtml, "BtnDelete"))
            strHtml = objB.PostBack(strHtml, "BtnDelete")
            Assert.Contains("本筆資料已經主計審核，無法修改或刪除。", Alerts(strHtml))
            ' The refused delete leaves the re-sign line as it was.
            Assert.Equal({"1:1:700.00:0"}, VisaLines(strNo, 1))
        End Using
    End Sub

    <Fact>
    Public Sub Approvals_ByDepartmentSecretaryAndAccounting_SetTheReSignsFlags()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000)
            AddReSign(strNo, 1, 300)
            ' with its automatic temporary payment, which the department approval approves too
            DbExec("UPDATE actMain1 SET acmAutoPrePayFlag='1' WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))
            ' Payment 2 is the re-sign's automatic temporary payment, whose department approval is
            ' read below.
            DbExec("INSERT INTO actPay (acmYear, acmNo, acpPayNo, acmNo1, acpAutoFlag, acpMoney) VALUES (@p0, @p1, 2, 1, '1', 300)", intYear, AcmNo(strNo))
            ' The three flags, each read as '0' when NULL, are joined in the order unit,
            ' secretary, accounting. "100" means only the unit approval is set.
            Const SqlFlags As String = "SELECT IsNull(acmUnitPassFlag,'0') + IsNull(acmSecrearyFlag,'0') + IsNull(acmPassFlag,'0') FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=1"
            ' Menu 202 opens the department mode. Ticking the box posts back and saves at once.
            Dim strHtml As String = objB.PostBack(Open(objB, SubPage, 202, strNo & "-1"), "CBAcmUnitPassFlag", Fields("CBAcmUnitPassFlag", "on"))
            Assert.True(Checked(strHtml, "CBAcmUnitPassFlag"))
            Assert.Equal("100", DbVal(SqlFlags, intYear, AcmNo(strNo)))
            ' The department approval sets acpUnitPassFlag on the automatic payment as well.
            Assert.Equal("1", DbVal("SELECT acpUnitPassFlag FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayNo=2", intYear, AcmNo(strNo)) & "")
            strHtml = objB.PostBack(Open(objB, SubPage, 203, strNo & "-1"), "CBSecrearyFlag", Fields("CBSecrearyFlag", "on"))
            Assert.Equal("110", DbVal(SqlFlags, intYear, AcmNo(strNo)))
            ' Opening the page again shows the box ticked, so its state is read back from the
            ' database.
            Assert.True(Checked(Open(objB, SubPage, 203, strNo & "-1"), "CBSecrearyFlag"))
            strHtml = objB.PostBack(Open(objB, SubPage, 204, strNo & "-1"), "CBAccPassFlag", Fields("CBAccPassFlag", "on"))
            Assert.Equal("111", DbVal(SqlFlags, intYear, AcmNo(strNo)))
            ' The approver is saved by the signed-in user's display name.
            Assert.Equal("系統管理者", DbVal("SELECT acmPassUser FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo)))
            ' A Nothing value leaves the checkbox out of the post, which unticks it and clears the
            ' accounting flag.
            strHtml = objB.PostBack(strHtml, "CBAccPassFlag", Fields("CBAccPassFlag", Nothing))
            Assert.Equal("110", DbVal(SqlFlags, intYear, AcmNo(strNo)))
            ' a payment of the re-sign approved by accounting: its approval is no longer changed
            DbExec("INSERT INTO actPay (acmYear, acmNo, acpPayNo, acmNo1, acpMoney, acpPassFlag) VALUES (@p0, @p1, 1, 1, 300, '1')", intYear, AcmNo(strNo))
            strHtml = objB.PostBack(strHtml, "CBAccPassFlag", Fields("CBAccPassFlag", "on"))
            Assert.Contains("本筆資料已有核銷資料被會計室審核，無法取消審核。", Alerts(strHtml))
            ' Both the alert and the unchanged "110" show that the posted change was not applied.
            Assert.Equal("110", DbVal(SqlFlags, intYear, AcmNo(strNo)))
        End Using
    End Sub

    <Fact>
    Public Sub Search_ResetsTheFiltersAndListsAgain()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 1000)
            Dim strHtml As String = objB.Get(SubPage & "?MenuID=201")
            ' The pass-flag filter "1" hides the new, unapproved application.
            strHtml = objB.PostBack(strHtml, "DDLSortPassFlag", Fields("DDLSortPassFlag", "1"))
            Assert.DoesNotContain(strNo, GridWordNums(strHtml))
            ' BtnSearch puts the month back to "0" and the pass flag to "" and lists again.
            strHtml = objB.PostBack(strHtml, "BtnSearch")
            Assert.Equal("0", Selected(strHtml, "DDLSortMonth"))
            Assert.Equal("", Selected(strHtml, "DDLSortPassFlag"))
            Assert.Contains(strNo, GridWordNums(strHtml))
            ' opened with a document number, the page lists that application alone
            NewApplication("A0001", "101", 500)
            Assert.Equal({strNo}, GridWordNums(objB.Get(SubPage & "?MenuID=201&acmwordnum=" & strNo)).ToArray())
        End Using
    End Sub

#End Region

#Region "FrmActProdFlowSubApply"

    <Fact>
    Public Sub Flow_Send_PostsTheReSignOnce_AndASentReSignIsNoLongerChanged()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000)
            ' The re-sign is given a form name, as the flow page would have saved it.
            AddReSign(strNo, 1, 300, "請購單")
            ' Menu 215 opens the flow page in the mode that offers BtnSend.
            Dim strHtml As String = objB.PostBack(Open(objB, FlowPage, 215, strNo & "-1"), "BtnSend")
            Assert.Contains("寫入簽核系統成功", Alerts(strHtml))
            Assert.Equal("1", DbVal("SELECT BPMFlag FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=1", intYear, AcmNo(strNo)))
            ' Each post is recorded as a tab-separated line in run/FlowWebServicePosts.txt, with
            ' the user, the form name, "B" plus "number-1", then "number-1".
            Dim strPosts As String = File.ReadAllText(Path.Combine(objStack.RootDir, "run", "FlowWebServicePosts.txt"))
            Assert.Contains(vbTab & "admin" & vbTab & "請購單" & vbTab & "B" & strNo & "-1" & vbTab & strNo & "-1", strPosts)
            ' A second send is refused, and the file still holds exactly one post for this
            ' re-sign.
            strHtml = objB.PostBack(strHtml, "BtnSend")
            Assert.Contains("此筆資料已寫入簽核系統", Alerts(strHtml))
            Assert.Single(Regex.Matches(File.ReadAllText(Path.Combine(objStack.RootDir, "run", "FlowWebServicePosts.txt")), "\tB" & strNo & "-1\t"))
            ' Once sent, edit and delete are refused with their own alerts and the lines stay as
            ' they were.
            strHtml = objB.PostBack(strHtml, "BtnEdit")
            Assert.Contains("此筆資料已寫入簽核系統,禁止修改。", Alerts(strHtml))
            strHtml = objB.PostBack(strHtml, "BtnDelete")
            Assert.Contains("此筆資料已寫入簽核系統,禁止刪除。", Alerts(strHtml))
            Assert.Equal({"1:1:300.00:0"}, VisaLines(strNo, 1))
        End Using
    End Sub

    <Fact>
    Public Sub Flow_FormChoice_DecidesTheChecksAndIsSavedWithTheReSign()
        Using objB As Browser = SignedIn()
            Dim strNo As String = NewApplication("A0001", "101", 6000)
            Dim strHtml As String = objB.PostBack(Open(objB, FlowPage, 215, strNo), "BtnAdd")
            Assert.Equal({"請購單", "請修單", "費用申請單"}, Options(strHtml, "DDLAcmFormName").Select(Function(o) o(0)))
            ' objFields sets no form name, so the page's own selected form is posted.
            Dim objFields As Dictionary(Of String, String) = Fields(Names(strHtml, "TBdlAcvMoney")(0), "300", Names(strHtml, "TBAcmMoney2").Single(), "300")
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            ' Saved under that form with no product line, the re-sign is refused with that single
            ' alert and nothing is written.
            Assert.Contains("請購金額不得為零。", Alerts(strHtml).Single())
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intYear, AcmNo(strNo))))
            ' Changing only the form name turns the refused save into a successful one.
            objFields("DDLAcmFormName") = "請修單"
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.Empty(Alerts(strHtml))
            Assert.Equal("請修單", DbVal("SELECT acmFormName FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=1", intYear, AcmNo(strNo)))
            ' After saving, the list offers only the saved form, and the hidden field holds its
            ' name.
            Assert.Equal({"請修單"}, Options(strHtml, "DDLAcmFormName").Select(Function(o) o(0)))
            Assert.Equal("請修單", Value(strHtml, "txtFormNameForSubApply"))
        End Using
    End Sub

#End Region

#Region "Data, steps and readings"

    ''' <summary>Opens parPage on menu parMenu and finds parNumber ("number" or "number-re-sign") with TBSearchSql.</summary>
    Private Function Open(ByVal parB As Browser, ByVal parPage As String, ByVal parMenu As Integer, ByVal parNumber As String) As String
        ' The number is searched through TBSearchSql, as a user would type it.
        Dim strHtml As String = parB.PostBack(parB.Get(parPage & "?MenuID=" & parMenu), "TBSearchSql", Fields("TBSearchSql", parNumber))
        ' Only the part before "-" is the application number, so "SUB9001-1" expects "SUB9001". A
        ' failed search fails the test here.
        Assert.Equal(parNumber.Split("-"c)(0), Value(strHtml, "TBAcmWordNum"))
        Return strHtml
    End Function

    ''' <summary>A new application of this month (actMain, kind Prod) of staff parEmpNo in department parUnit with one budget line
    ''' per amount (plan P101, outlays 511, 521, ...); returns its number "SUB" + acmNo.</summary>
    Private Function NewApplication(ByVal parEmpNo As String, ByVal parUnit As String, ByVal ParamArray parMoney() As Integer) As String
        ' The number is one above the year's highest acmNo but at least 9000. With a highest of 12
        ' it is 9000, with a highest of 9003 it is 9004, giving "SUB9004".
        Dim intNo As Integer = CInt(DbVal("SELECT IsNull(MAX(acmNo), 0) FROM actMain WHERE acmYear=@p0", intYear)) + 1
        If intNo < 9000 Then intNo = 9000
        Dim strNo As String = "SUB" & intNo
        ' The row is committed and stays for later tests. acmMoney is the sum of all amounts, and
        ' the work user is basPayName's name for parEmpNo.
        DbExec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmMarkDate, acmEmpNo, acmWorkUnitNo, acmWorkUserNo, acmMoney, acmMemo, acmSubMemo, acmPayName)" &
               " VALUES (@p0, @p1, 'Prod', @p2, @p3, @p4, @p5, @p6, @p7, @p8, N'購買辦公用品', N'辦公用品', N'文具行')",
               intYear, intNo, intMonth, strNo, Today, parEmpNo, parUnit, CStr(DbVal("SELECT payName FROM basPayName WHERE payCode=@p0", parEmpNo)), parMoney.Sum())
        For intI As Integer = 0 To parMoney.Length - 1
            ' Line i gets acvNo i + 1 and the i-th outlay of 511, 521 and 746, so at most three
            ' amounts fit. Every line is on department 101 and business B01, whatever parUnit is.
            DbExec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvAccKind, acvBgtSourceCode, acvBgtDepCode, acvOutlayYear, acvBizCode, acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvPrePayFlag, Inspect)" &
                   " VALUES (@p0, @p1, @p2, @p0, @p3, '1', '1', '101', @p0, 'B01', 'P101', @p4, @p5, N'明細', '0', '1')",
                   intYear, intNo, intI + 1, intMonth, {"511", "521", "746"}(intI), parMoney(intI))
        Next
        Return strNo
    End Function

    ''' <summary>An earlier re-sign parNo1 of application parNo (actMain1 of admin in department 101) with one line of parMoney on
    ''' its first budget line; parFormName as the flow page saves it.</summary>
    Private Sub AddReSign(ByVal parNo As String, ByVal parNo1 As Integer, ByVal parMoney As Integer, Optional ByVal parFormName As String = Nothing)
        ' CObj gives If a common Object type, so a missing form name is written as NULL through
        ' DBNull.Value.
        DbExec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmKidNum, acmMonth, acmMarkDate, acmEmpNo, acmWorkUnitNo, acmWorkUserNo, acmMoney, acmMemo, acmSubMemo, acmFormName)" &
               " VALUES (@p0, @p1, @p2, 'Prod', @p3, @p4, 'A0001', '101', N'系統管理者', @p5, N'購買辦公用品', N'再簽', @p6)",
               intYear, AcmNo(parNo), parNo1, intMonth, Today, parMoney, If(CObj(parFormName), DBNull.Value))
        ' A single line, acvNo 1 with acvNo1 1, on outlay 511 with final kind 0 and no adjustment.
        ' acmNoPrv holds the application's own acmNo.
        DbExec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNoPrv, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney, acvFinalKind, acvAdjustMoney, Inspect, acvBgtDepCode)" &
               " VALUES (@p0, @p1, 1, @p2, 1, @p1, @p0, @p3, 'P101', @p0, '511', '1', '1', 'B01', '0', @p4, '0', 0, '1', '101')",
               intYear, AcmNo(parNo), parNo1, intMonth, parMoney)
    End Sub

    ''' <summary>The lines of re-sign parNo1 as "acvNo:acvNo1:acvMoney:acvFinalKind".</summary>
    Private Function VisaLines(ByVal parNo As String, ByVal parNo1 As Integer) As String()
        Dim lstLines As New List(Of String)
        For Each objRow As DataRow In Db("SELECT acvNo, acvNo1, acvMoney, acvFinalKind FROM actVisa1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 ORDER BY acvNo, acvNo1", intYear, AcmNo(parNo), parNo1).Rows
            ' Amounts are formatted as "0.00", so 300 reads "300.00". Val of an empty string is 0,
            ' so a NULL final kind reads 0.
            lstLines.Add(objRow("acvNo") & ":" & objRow("acvNo1") & ":" & Format(Val(objRow("acvMoney") & ""), "0.00") & ":" & Val(objRow("acvFinalKind") & ""))
        Next
        Return lstLines.ToArray()
    End Function

    ''' <summary>The values of every control with id parID, in page order.</summary>
    Private Shared Function Values(ByVal parHtml As String, ByVal parID As String) As String()
        ' Each control id is resolved to its posted names, then each name's value is read.
        Return Names(parHtml, parID).Select(Function(n) Value(parHtml, n)).ToArray()
    End Function

    ''' <summary>The messages the page shows (WebMsgFun alerts).</summary>
    Private Shared Function Alerts(ByVal parHtml As String) As List(Of String)
        ' The pattern takes the text inside alert("...") and allows backslash escapes within it.
        ' Regex.Unescape then turns sequences such as \n into real characters.
        Return Regex.Matches(parHtml, "alert\(""((?:[^""\\]|\\.)*)""\)").Cast(Of Match).Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>DataGrid1's application numbers (cell 4), header and pager left out.</summary>
    Private Shared Function GridWordNums(ByVal parHtml As String) As List(Of String)
        ' The match ends at the first </table> after DataGrid1, so the grid's rows are taken from
        ' its own table.
        Dim strGrid As String = Regex.Match(parHtml, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        ' Cells are stripped of tags, HTML-decoded and trimmed. Only 13-cell rows are kept, which
        ' leaves out the pager. Skip(1) drops the header, and cell 4 is the application number.
        Return Regex.Matches(strGrid, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).
                       Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToArray()).
            Where(Function(c) c.Length = 13).Skip(1).Select(Function(c) c(4)).ToList()
    End Function

#End Region

End Class
