Imports System.Data.SqlClient
Imports System.Net
Imports Xunit

''' <summary>The jobs of the main application pages on FrmActApply, and on FrmCysalinApply
''' where its code takes another path: signed in on the start page, opened through the menu entries of db/data.sql
''' ("main menus": 101 normal, 102 department mod=5, 103 secretary mod=3, 104 accounting mod=2; FrmCysalinApply 111-114),
''' asserting on the page and on the database. Budget lines use the user's department 101: plan P101, outlays 511/521.</summary>
<Collection("Stack")>
Public Class MainPageTests
    Inherits PageTest

    Private Const ActPage As String = "UI.ActProdApply.Web/FrmActApply.aspx"
    Private Const CysPage As String = "UI.ActProdApply.Web/FrmCysalinApply.aspx"
    ''' <summary>
    ''' Matched verbatim: the page shows this text instead of the list when the menu gives no entry.
    ''' </summary>
    Private Const NoRight As String = "您沒有權限進入此單元。"

    Public Sub New(ByVal parStack As StackFixture)
        MyBase.New(parStack)
    End Sub

#Region "FrmActApply"

    <Fact>
    Public Sub Open_WithoutOrWithUnknownMenuID_RefusesEntry()
        ' Both a missing MenuID and one with no menu row (999) must show the message and render no
        ' DataGrid1.
        Using objB As Browser = SignedIn()
            For Each strUrl As String In {ActPage, ActPage & "?MenuID=999"}
                Dim strHtml As String = objB.Get(strUrl)
                Assert.Contains(NoRight, strHtml)
                Assert.DoesNotContain("DataGrid1", strHtml)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Open_ListsTheMonthsApplicationsOfTheDepartmentWithTheirCount()
        Using objB As Browser = SignedIn()
            ' The new application has the highest acmNo, so it is expected first in the list and
            ' selected.
            Dim strNew As String = WordNum(AddApplication(objB, ActPage, 101, "清單", "100"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            ' The opening list covers every month up to the current one (acmMonth <= intMonth) for
            ' kind Prod and department 101; the page formats the count with thousands separators,
            ' e.g. 1234 as "1,234".
            Dim intCnt As Integer = CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND IsNull(acmKidNum,'')='Prod' AND acmWorkUnitNo='101' AND acmMonth<=@p1", intYear, intMonth))
            Assert.Equal(Format(intCnt, "#,0"), RecordCount(strHtml))
            Assert.Equal(strNew, GridRows(strHtml)(0)(14))
            ' Column 0 reads "V" on the selected row instead of the select link.
            Assert.Equal("V", GridRows(strHtml)(0)(0))
            Assert.Equal(strNew, Value(strHtml, "TBAcmWordNum"))
        End Using
    End Sub

    <Fact>
    Public Sub Filter_ByApprovalStateAndMonth_ReloadsTheList()
        Using objB As Browser = SignedIn()
            Dim strNew As String = WordNum(AddApplication(objB, ActPage, 101, "篩選", "100"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            ' Pass flag 1 shows only approved applications, and the new one is not approved yet.
            strHtml = objB.PostBack(strHtml, "DDLSortPassFlag", Fields("DDLSortPassFlag", "1"))
            Assert.DoesNotContain(strNew, GridWordNums(strHtml))
            ' After a filter change, the count is for the current month only (acmMonth =
            ' intMonth), not for every month up to it as when the page opens.
            Assert.Equal(Format(CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND IsNull(acmKidNum,'')='Prod' AND acmWorkUnitNo='101' AND acmMonth=@p1 AND IsNull(acmPassFlag,'0')='1'", intYear, intMonth)), "#,0"), RecordCount(strHtml))
            strHtml = objB.PostBack(strHtml, "DDLSortPassFlag", Fields("DDLSortPassFlag", "0"))
            Assert.Contains(strNew, GridWordNums(strHtml))
            ' intMonth Mod 12 + 1 is the next month, wrapping 12 to 1 (3 gives 4), so the new
            ' application drops out.
            strHtml = objB.PostBack(strHtml, "DDLSortMonth", Fields("DDLSortMonth", CStr(intMonth Mod 12 + 1)))
            Assert.DoesNotContain(strNew, GridWordNums(strHtml))
        End Using
    End Sub

    <Fact>
    Public Sub FindByNumber_MovesToTheApplication_AndReportsAnUnknownNumber()
        Using objB As Browser = SignedIn()
            ' approved by the department head, not yet by accounting (the list's approval state)
            Dim strFirst As String = UnitApproved(objB, ActPage, 101, 102, "尋找甲")
            Dim strSecond As String = WordNum(AddApplication(objB, ActPage, 101, "尋找乙", "100"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            Assert.Equal(strSecond, Value(strHtml, "TBAcmWordNum"))
            ' from another month's list: the list is moved back to the application's month
            strHtml = objB.PostBack(strHtml, "DDLSortMonth", Fields("DDLSortMonth", CStr(intMonth Mod 12 + 1)))
            ' The search must both select the application and switch the month filter back to the
            ' application's own month.
            strHtml = objB.PostBack(strHtml, "TBSearchSql", Fields("TBSearchSql", strFirst))
            Assert.Equal(CStr(intMonth), Selected(strHtml, "DDLSortMonth"))
            Assert.Equal(strFirst, Value(strHtml, "TBAcmWordNum"))
            Assert.Equal("尋找甲", Value(strHtml, "TBAcmSubMemo"))
            Assert.Equal(strFirst, GridRows(strHtml).First(Function(r) r(0) = "V")(14))
            ' An unknown number gives the not-found message with the number and keeps the previous
            ' application selected.
            strHtml = objB.PostBack(strHtml, "TBSearchSql", Fields("TBSearchSql", "NOSUCH01"))
            Assert.Contains("查無動支編號：NOSUCH01", strHtml)
            Assert.Equal(strFirst, Value(strHtml, "TBAcmWordNum"))
        End Using
    End Sub

    <Fact>
    Public Sub SelectPageAndSort_ShowTheChosenRowsOfDataGrid1()
        Using objB As Browser = SignedIn()
            ' more than one page of 10 rows, the chosen application second on the first
            Do While CInt(RecordCount(objB.Get(ActPage & "?MenuID=101"))) < 10
                AddApplication(objB, ActPage, 101, "分頁", "10")
            Loop
            ' Because the list is ordered by acmNo DESC, adding one more after strPicked puts
            ' strPicked in the second row of page 1.
            Dim strPicked As String = WordNum(AddApplication(objB, ActPage, 101, "選取", "321"))
            WordNum(AddApplication(objB, ActPage, 101, "選取後", "100"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            strHtml = objB.PostBack(strHtml, GridLink(strHtml, strPicked))
            Assert.Equal(strPicked, Value(strHtml, "TBAcmWordNum"))
            Assert.Equal("選取", Value(strHtml, "TBAcmSubMemo"))
            ' The selected application's single budget line shows its own 321, not the amount of
            ' the other applications.
            Assert.Equal({"321"}, Names(strHtml, "TBdgAcvMoney").Select(Function(n) Value(strHtml, n)).ToArray())

            Const SqlList As String = "SELECT acmWordNum FROM actMain WHERE acmYear=@p0 AND IsNull(acmKidNum,'')='Prod' AND acmWorkUnitNo='101' AND acmMonth<=@p1 ORDER BY "
            ' The page's default order is acmNo DESC, so page 2 is rows 11 to 20 of this list.
            Dim lstByNo As List(Of String) = DbList(SqlList & "acmNo DESC", intYear, intMonth)
            strHtml = objB.PostBack(strHtml, LinkByText(strHtml, "2"))
            Assert.Equal(lstByNo.Skip(10).Take(10).ToList(), GridWordNums(strHtml))

            strHtml = objB.Get(ActPage & "?MenuID=101")
            ' Clicking a header sorts ascending and stores the order in TBOrderTxt.
            strHtml = objB.PostBack(strHtml, LinkByText(strHtml, "動支編號"))
            Assert.Equal("M.acmWordNum ASC", Value(strHtml, "TBOrderTxt"))
            Dim lstByWord As List(Of String) = DbList(SqlList & "acmWordNum", intYear, intMonth)
            Assert.Equal(lstByWord.Take(10).ToList(), GridWordNums(strHtml))
            ' The header text gains ▲ while it is sorted ascending; clicking it again switches to
            ' descending.
            strHtml = objB.PostBack(strHtml, LinkByText(strHtml, "動支編號▲"))
            Assert.Equal("M.acmWordNum DESC", Value(strHtml, "TBOrderTxt"))
            Assert.Equal(Enumerable.Reverse(lstByWord).Take(10).ToList(), GridWordNums(strHtml))
            ' the list keeps the order that the sort set, whatever the hidden field posts back
            strHtml = objB.PostBack(strHtml, LinkByText(strHtml, "2"), Fields("TBOrderTxt", "M.acmWordNum ASC"))
            Assert.Equal(Enumerable.Reverse(lstByWord).Skip(10).Take(10).ToList(), GridWordNums(strHtml))
        End Using
    End Sub

    <Fact>
    Public Sub Add_WithProductAndBudgetLines_SavesTheApplicationItsLinesAndAutoBidAndTempPay()
        Using objB As Browser = SignedIn()
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            ' Count before the add, compared with the count after saving.
            Dim intCnt As Integer = CInt(RecordCount(strHtml))
            strHtml = objB.PostBack(strHtml, "BtnAdd")
            Dim objFields As Dictionary(Of String, String) = Nothing
            ' A product line of quantity 2 at 250 totals 500, the sum that the two budget lines
            ' below must match.
            strHtml = AddProductLine(objB, strHtml, "2", "250", objFields)
            ' BtnAddRow with TBQty 1 adds one budget line to the default one, so there are two
            ' lines, 0 and 1.
            strHtml = objB.PostBack(strHtml, VisaPrefix(strHtml) & "BtnAddRow", Fields(VisaPrefix(strHtml) & "TBQty", "1"))
            strHtml = ChoosePlan(objB, ChoosePlan(objB, strHtml, 0, "P101"), 1, "P101")
            ' 300 on outlay 511 plus 200 on 521 gives 500, equal to TBAcmMoney and to the product
            ' total.
            Merge(objFields, LineFields(strHtml, 0, "511", "300"))
            Merge(objFields, LineFields(strHtml, 1, "521", "200"))
            Merge(objFields, Fields("TBAcmSubMemo", "新增測試", "TBAcmMemo", "新增說明", "TBAcmMoney", "500", "CBAutoBid", "on", "CBAutoTempPay", "on"))
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)

            ' Any alert in the page means a save error, so its absence is the first proof of
            ' success.
            Assert.DoesNotContain("alert(", strHtml)
            Dim strNew As String = WordNum(strHtml)
            Dim objRow As DataRow = MainRow(strNew)
            Assert.Equal("新增測試", objRow("acmSubMemo"))
            Assert.Equal(500D, CDec(objRow("acmMoney")))
            Assert.Equal("1", objRow("acmAutoBidFlag") & "")
            Dim objLines As DataTable = Db("SELECT acvPlanCode, acvOutlayCode, acvMoney FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1 ORDER BY acvNo", intYear, objRow("acmNo"))
            ' The lines come back in acvNo order as plan:outlay:amount.
            Assert.Equal({"P101:511:300", "P101:521:200"}, objLines.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & CInt(r(2))).ToArray())
            Assert.Equal(500D, CDec(DbVal("SELECT SUM(prdMoney) FROM actMainProdItem WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo"))))
            ' CBAutoBid creates one actMain2 row, and CBAutoTempPay one actPay row with
            ' acpAutoFlag '1'.
            Assert.Equal(1, CInt(DbVal("SELECT COUNT(*) FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo"))))
            Assert.Equal(1, CInt(DbVal("SELECT COUNT(*) FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpAutoFlag='1'", intYear, objRow("acmNo"))))
            ' the list shows the new application, selected, with its auto bid and temp pay counts
            Dim objGridRow As String() = GridRows(strHtml).First(Function(r) r(14) = strNew)
            ' Cells 11 and 12 of the grid row hold those auto bid and temporary payment counts.
            Assert.Equal({"V", "1", "1"}, {objGridRow(0), objGridRow(11), objGridRow(12)})
            Assert.Equal(Format(intCnt + 1, "#,0"), RecordCount(strHtml))
        End Using
    End Sub

    <Fact>
    Public Sub Add_WithoutRequiredFields_ShowsTheMessagesAndSavesNothing()
        Using objB As Browser = SignedIn()
            Dim intCnt As Integer = CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0", intYear))
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101"), "BtnAdd")
            ' Clearing the staff name, reason and memo must give numbered messages for each
            ' missing field.
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields("TBEmpName", "", "TBAcmSubMemo", "", "TBAcmMemo", ""))
            Assert.Contains("1.請輸入承辦人員。", strHtml)
            Assert.Contains("2.請輸入事由(名稱)。", strHtml)
            ' The year's row count is unchanged: nothing was inserted.
            Assert.Equal(intCnt, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0", intYear)))
            ' The save button stays enabled, so the user can correct the input and save again.
            Assert.False(Disabled(strHtml, "BtnSave"))
        End Using
    End Sub

    <Fact>
    Public Sub Add_OverTheBudget_RollsEverythingBackWithTheMessage()
        Using objB As Browser = SignedIn()
            ' 999999 on P101/511 exceeds that budget.
            Dim strHtml As String = AddApplication(objB, ActPage, 101, "超支測試", "999999")
            Assert.Contains("預算不足，無法儲存", strHtml)
            Assert.Contains("計畫代碼：P101;用途別：511 超出預算", strHtml)
            ' Neither the application nor its budget line remains: the whole save is rolled back,
            ' not just refused after the main row.
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmSubMemo=@p1", intYear, "超支測試")))
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actVisa WHERE acmYear=@p0 AND acvMoney=999999", intYear)))
        End Using
    End Sub

    <Fact>
    Public Sub Edit_ChangesTheApplicationAndItsLines_OnlyWithMatchingProductLines()
        ' Signed in as staff rather than admin, to check that staff may edit.
        Using objB As Browser = SignedIn("staff", "staff123")
            ' staff may still change an application whose automatic bid made a bid but no temporary payment
            Dim strNo As String = WordNum(AddApplication(objB, ActPage, 101, "修改前", "100", Fields("CBAutoBid", "on")))
            ' The acmwordnum query value opens the page on that application.
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strNo)
            Assert.False(Disabled(strHtml, "BtnEdit"))
            strHtml = objB.PostBack(strHtml, "BtnEdit")
            ' Names(...)(0) is the posted name of the first budget line's amount box; the header
            ' total must match it.
            Dim objChange As Dictionary(Of String, String) = Fields("TBAcmSubMemo", "修改後", Names(strHtml, "TBdgAcvMoney")(0), "150", "TBAcmMoney", "150")
            ' the application is not kept as a ledger record: its budget lines need product lines of the same total
            strHtml = objB.PostBack(strHtml, "BtnSave", objChange)
            ' Refused with the message, and the stored reason is still the old one.
            Assert.Contains("請輸入請購資料。", strHtml)
            Assert.Equal("修改前", MainRow(strNo)("acmSubMemo"))
            Dim objFields As Dictionary(Of String, String) = Nothing
            ' One product line of 1 × 150 now matches the 150 budget line.
            strHtml = AddProductLine(objB, strHtml, "1", "150", objFields)
            Merge(objFields, objChange)
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.DoesNotContain("alert(", strHtml)
            Dim objRow As DataRow = MainRow(strNo)
            Assert.Equal("修改後", objRow("acmSubMemo"))
            Assert.Equal(150D, CDec(DbVal("SELECT SUM(acvMoney) FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo"))))
            Assert.Equal("修改後", Value(strHtml, "TBAcmSubMemo"))
            ' After a successful save, the page is back in browse mode with saving disabled.
            Assert.True(Disabled(strHtml, "BtnSave"))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheApplicationAndItsLines()
        Using objB As Browser = SignedIn()
            Dim strNo As String = WordNum(AddApplication(objB, ActPage, 101, "刪除", "100"))
            ' Kept before the delete, so the lines can be checked by acmNo once the application
            ' row is gone.
            Dim intAcmNo As Integer = CInt(MainRow(strNo)("acmNo"))
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strNo), "BtnDelete")
            Assert.DoesNotContain("alert(", strHtml)
            Assert.DoesNotContain(strNo, GridWordNums(strHtml))
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)))
            ' The budget lines go along with the application.
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_OfAnApplicationDatedBeforeTheLockDate_IsRefused()
        Using objB As Browser = SignedIn()
            Dim strNo As String = WordNum(AddApplication(objB, ActPage, 101, "鎖帳", "100"))
            ' The date is set straight in the database; 2024/12/01 is ROC 113/12/01, as the page
            ' then shows.
            Db("UPDATE actMain SET acmMarkDate=@p2 WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo, New Date(2024, 12, 1))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strNo)
            Assert.Equal("113/12/01", Value(strHtml, "TBAcmMarkDate"))
            strHtml = objB.PostBack(strHtml, "BtnDelete")
            Assert.Contains("本筆資料日期在鎖帳日期內，故無法刪除。", strHtml)
            ' The application row is still there after the refused delete.
            Assert.Equal(1, Db("SELECT acmNo FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_LeavesAddWithoutSaving()
        Using objB As Browser = SignedIn()
            Dim strShown As String = WordNum(AddApplication(objB, ActPage, 101, "取消前", "100"))
            Dim intCnt As Integer = CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0", intYear))
            ' A separate add on a fresh list, after strShown was saved.
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101"), "BtnAdd")
            ' Add mode disables BtnAdd until it is saved or cancelled.
            Assert.True(Disabled(strHtml, "BtnAdd"))
            ' The typed reason is posted with the cancel, yet nothing may be saved.
            strHtml = objB.PostBack(strHtml, "BtnCancel", Fields("TBAcmSubMemo", "取消"))
            Assert.Equal(intCnt, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0", intYear)))
            Assert.False(Disabled(strHtml, "BtnAdd"))
            Assert.True(Disabled(strHtml, "BtnSave"))
            ' Cancelling returns to the application shown before the add.
            Assert.Equal(strShown, Value(strHtml, "TBAcmWordNum"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyAdd_FromASourceNumber_SavesACopyLinkedToItsSource()
        Using objB As Browser = SignedIn()
            Dim strSrc As String = WordNum(AddApplication(objB, ActPage, 101, "複製來源", "200"))
            Dim intSrcNo As Integer = CInt(MainRow(strSrc)("acmNo"))
            ' acmTopWordNum with the source's acmNo opens the page in copy-add mode from that
            ' source.
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101&acmTopWordNum=" & strSrc & "&acmNo=" & intSrcNo)
            Assert.Equal(strSrc, Value(strHtml, "TBAcmTopWordNum"))
            ' CBAddVisa is ticked, and the source's 200 budget line is copied into the form.
            Assert.True(Checked(strHtml, "CBAddVisa"))
            Assert.Equal({"200"}, Names(strHtml, "TBdgAcvMoney").Select(Function(n) Value(strHtml, n)).ToArray())
            Dim objFields As Dictionary(Of String, String) = Nothing
            ' The copied budget line needs a product line of the same 200 before it can be saved.
            strHtml = AddProductLine(objB, strHtml, "1", "200", objFields)
            Merge(objFields, Fields("TBAcmSubMemo", "複製新增", "TBAcmMoney", "200"))
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.DoesNotContain("alert(", strHtml)
            Dim objRow As DataRow = MainRow(WordNum(strHtml))
            Assert.Equal(strSrc, objRow("acmTopWordNum") & "")
            Dim objLine As DataRow = Db("SELECT acvNo, acmNoPrv, acvMoney FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo")).Rows(0)
            ' The copy's line is asserted to have acvNo 2 and acmNoPrv equal to the source's
            ' acmNo, linking it to the source line.
            Assert.Equal({2, intSrcNo, 200}, {CInt(objLine("acvNo")), CInt(objLine("acmNoPrv")), CInt(objLine("acvMoney"))})
        End Using
    End Sub

    <Fact>
    Public Sub DepartmentApproval_Mode5_SetsAndClearsTheUnitFlag()
        Using objB As Browser = SignedIn()
            Dim strNo As String = WordNum(AddApplication(objB, ActPage, 101, "單位審核", "100"))
            ' Menu 102 opens the department mode (mod=5), where the unit approval box posts back
            ' on change.
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=102&acmwordnum=" & strNo)
            strHtml = objB.PostBack(strHtml, "CBAcmUnitPassFlag", Fields("CBAcmUnitPassFlag", "on"))
            Dim objRow As DataRow = MainRow(strNo)
            ' The tick alone saves flag "1", the signed-in user's display name and today's date.
            Assert.Equal({"1", "系統管理者"}, {objRow("acmUnitPassFlag") & "", objRow("acmUnitPassUser") & ""})
            Assert.Equal(Today, CDate(objRow("acmUnitPassDate")).Date)
            Assert.True(Checked(strHtml, "CBAcmUnitPassFlag"))
            ' Nothing for the box posts it unticked; the flag returns to "0" and the user is
            ' cleared.
            strHtml = objB.PostBack(strHtml, "CBAcmUnitPassFlag", Fields("CBAcmUnitPassFlag", Nothing))
            objRow = MainRow(strNo)
            Assert.Equal({"0", ""}, {objRow("acmUnitPassFlag") & "", objRow("acmUnitPassUser") & ""})
            Assert.False(Checked(strHtml, "CBAcmUnitPassFlag"))
        End Using
    End Sub

    <Fact>
    Public Sub SecretaryApproval_Mode3_SetsAndClearsTheStamp()
        Using objB As Browser = SignedIn()
            ' Secretary approval here follows the department approval, as in the normal order of
            ' work.
            Dim strNo As String = UnitApproved(objB, ActPage, 101, 102, "秘書審核")
            Dim intAcmNo As Integer = CInt(MainRow(strNo)("acmNo"))
            ' The stamp is kept in two places: actMain's secretary flag and the actMainProd row
            ' with acmNo1 = 0.
            Const SqlStamp As String = "SELECT M.acmSecrearyFlag, P.acmProdAssFlag, P.acmProdAssUser FROM actMain M JOIN actMainProd P ON P.acmYear=M.acmYear AND P.acmNo=M.acmNo AND P.acmNo1=0 WHERE M.acmYear=@p0 AND M.acmNo=@p1"
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=103&acmwordnum=" & strNo)
            strHtml = objB.PostBack(strHtml, "CBSecrearyFlag", Fields("CBSecrearyFlag", "on"))
            Assert.Equal("1|1|系統管理者", String.Join("|", Db(SqlStamp, intYear, intAcmNo).Rows(0).ItemArray))
            Assert.True(Checked(strHtml, "CBSecrearyFlag"))
            ' the tick gives the record a production number: the ROC date and the day's serial
            Dim strProdNum As String = MainRow(strNo)("acmProdNum") & ""
            ' E.g. ROC year 114 on 3 May gives "1140503" followed by three digits.
            Assert.Matches("^" & intYear & Today.ToString("MMdd") & "\d{3}$", strProdNum)
            strHtml = objB.PostBack(strHtml, "CBSecrearyFlag", Fields("CBSecrearyFlag", Nothing))
            ' Unticking clears both flags and the user.
            Assert.Equal("0|0|", String.Join("|", Db(SqlStamp, intYear, intAcmNo).Rows(0).ItemArray))
            Assert.False(Checked(strHtml, "CBSecrearyFlag"))
            ' a second tick keeps the number, which the record shows when it is selected again
            objB.PostBack(strHtml, "CBSecrearyFlag", Fields("CBSecrearyFlag", "on"))
            ' The production number survives the untick and is not renumbered on the second tick.
            Assert.Equal(strProdNum, MainRow(strNo)("acmProdNum") & "")
            Assert.Contains("id=""LBProdNum"">" & strProdNum & "<", objB.Get(ActPage & "?MenuID=103&acmwordnum=" & strNo))
        End Using
    End Sub

    <Fact>
    Public Sub AccountingApproval_Mode2_SetsAndClearsTheFlag()
        Using objB As Browser = SignedIn()
            ' The application is given an automatic temporary payment, to check that accounting
            ' approval also approves it.
            Dim strNo As String = UnitApproved(objB, ActPage, 101, 102, "會計審核", Fields("CBAutoTempPay", "on"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=104&acmwordnum=" & strNo)
            strHtml = objB.PostBack(strHtml, "CBAccPassFlag", Fields("CBAccPassFlag", "on"))
            Dim objRow As DataRow = MainRow(strNo)
            ' the automatic temporary payment is approved with the application, and does not keep it from being withdrawn
            Assert.Equal("1", DbVal("SELECT acpPassFlag FROM actPay WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo")) & "")
            ' The unit approval flag given by UnitApproved stays "1" next to the accounting flag.
            Assert.Equal({"1", "系統管理者", "1"}, {objRow("acmPassFlag") & "", objRow("acmPassUser") & "", objRow("acmUnitPassFlag") & ""})
            Assert.Equal(Today, CDate(objRow("acmPassDate")).Date)
            strHtml = objB.PostBack(strHtml, "CBAccPassFlag", Fields("CBAccPassFlag", Nothing))
            objRow = MainRow(strNo)
            ' Unticking clears the accounting flag and user; the test asserts no change to the
            ' actPay row.
            Assert.Equal({"0", ""}, {objRow("acmPassFlag") & "", objRow("acmPassUser") & ""})
            Assert.False(Checked(strHtml, "CBAccPassFlag"))
        End Using
    End Sub

    <Fact>
    Public Sub WorkDepartmentChange_ReloadsStaffAndPhone_AndTheBudgetDepartmentFollows()
        Using objB As Browser = SignedIn()
            ' Menu 104 (accounting, mod=2): in add mode the staff list stays empty until a
            ' department is chosen.
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=104"), "BtnAdd")
            Assert.Empty(Options(strHtml, "DDLStaffName"))
            strHtml = objB.PostBack(strHtml, "DDLWorkDep", Fields("DDLWorkDep", "102"))
            ' the budget department of the lines follows, and the staff list is that department's
            Assert.Equal("102", Selected(strHtml, Names(strHtml, "DDLdgBgtDepCode").Single()))
            ' The staff list holds the payKind '1' people of the chosen department, in payCode
            ' order.
            Dim lstStaff As List(Of String) = DbList("SELECT payCode FROM basPayName WHERE payKind='1' AND dept='102' ORDER BY payCode")
            Assert.Equal(lstStaff, Options(strHtml, "DDLStaffName").Select(Function(o) o(0)).ToList())
            strHtml = objB.PostBack(strHtml, "DDLWorkDep", Fields("DDLWorkDep", "101"))
            ' Back in department 101, the signed-in user's own entry A0001 is selected again.
            Assert.Equal("A0001", Selected(strHtml, "DDLStaffName"))
            ' The phone comes from payTel1, or from payTel2 when payTel1 is null.
            Assert.Equal(DbVal("SELECT IsNull(payTel1, payTel2) FROM basPayName WHERE payCode='A0001'") & "", Value(strHtml, "TBTel"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchButton_ResetsTheFiltersAndListsAgain()
        Using objB As Browser = SignedIn()
            Dim strNo As String = WordNum(AddApplication(objB, ActPage, 101, "查詢鈕", "100"))
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101")
            ' The next month's list hides the application, so the search has to reset that filter
            ' to find it.
            strHtml = objB.PostBack(strHtml, "DDLSortMonth", Fields("DDLSortMonth", CStr(intMonth Mod 12 + 1)))
            Assert.DoesNotContain(strNo, GridWordNums(strHtml))
            ' TBFindSql holds what the search dialog (another module) returns: a condition on the list
            strHtml = objB.PostBack(strHtml, "BtnSearch", Fields("TBFindSql", " And M.acmWordNum='" & strNo & "'"))
            ' The search resets the month filter to "0" and the pass filter to empty.
            Assert.Equal({"0", ""}, {Selected(strHtml, "DDLSortMonth"), Selected(strHtml, "DDLSortPassFlag")})
            Assert.Equal({strNo}, GridWordNums(strHtml).ToArray())
            ' Only the condition from TBFindSql limits the list: one row, selected.
            Assert.Equal("1", RecordCount(strHtml))
            Assert.Equal(strNo, Value(strHtml, "TBAcmWordNum"))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetLines_AddRows_AnotherDepartmentsPlansAndOutlays_AreSaved()
        Using objB As Browser = SignedIn()
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101"), "BtnAdd")
            Dim strPre As String = VisaPrefix(strHtml)
            ' TBQty 2 adds two lines to the default one, so there are three.
            strHtml = objB.PostBack(strHtml, strPre & "BtnAddRow", Fields(strPre & "TBQty", "2"))
            Assert.Equal(3, Names(strHtml, "TBdgAcvMoney").Count)
            ' a line's budget department is the user's until another is chosen; the line then offers that department's plans
            Dim strLineDep As String = Names(strHtml, "DDLdgBgtDepCode")(0)
            Dim lstDeps As List(Of String) = DbList("SELECT dptCode FROM codDepartName ORDER BY dptCode")
            ' A line's department list offers every codDepartName code, compared after sorting.
            Assert.Equal(lstDeps, Options(strHtml, strLineDep).Select(Function(o) o(0)).OrderBy(Function(s) s).ToList())
            Assert.Equal("101", Selected(strHtml, strLineDep))
            strHtml = objB.PostBack(strHtml, strLineDep, Fields(strLineDep, "102"))
            ' Plan options carry values of the form year:code, e.g. "114:P102"; the empty option
            ' is left out.
            Dim lstPlans As List(Of String) = DbList("SELECT plnPlanCode FROM plnPlanCode WHERE codCodeVer=@p0 AND dptCode='102' ORDER BY plnPlanCode", intYear).Select(Function(c) intYear & ":" & c).ToList()
            Assert.Equal(lstPlans, Options(strHtml, Names(strHtml, "DDLdgPlan")(0)).Select(Function(o) o(0)).Where(Function(v) v <> "").ToList())
            strHtml = ChoosePlan(objB, strHtml, 0, "P102")
            ' After plan P102 is chosen, the outlays offered are that plan's own, in the same
            ' year:code form.
            Dim lstOuls As List(Of String) = DbList("SELECT oulOutlayCode FROM plnPlanOutlay WHERE codCodeVer=@p0 AND plnPlanCode='P102' ORDER BY oulOutlayCode", intYear).Select(Function(c) intYear & ":" & c).ToList()
            Assert.Equal(lstOuls, Options(strHtml, Names(strHtml, "DDLdgOul")(0)).Select(Function(o) o(0)).Where(Function(v) v <> "").ToList())
            ' the two added lines are ticked off; the remaining line's money is the application's
            Dim objFields As Dictionary(Of String, String) = LineFields(strHtml, 0, "746", "700")
            ' Only delete boxes starting with the budget grid's prefix count, so that lstDel(1)
            ' and lstDel(2) are the two added lines.
            Dim lstDel As List(Of String) = Names(strHtml, "CBdgDel").Where(Function(n) n.StartsWith(strPre)).ToList()
            Merge(objFields, Fields(lstDel(1), "on", lstDel(2), "on", "TBAcmSubMemo", "他單位預算", "TBAcmMoney", "700"))
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.DoesNotContain("alert(", strHtml)
            Dim objRow As DataRow = MainRow(WordNum(strHtml))
            ' The work department stays the user's 101, while the budget department follows the
            ' saved line's 102.
            Assert.Equal({"101", "102"}, {objRow("acmWorkUnitNo") & "", objRow("acmBgtUnitNo") & ""})
            ' Single fails the test if a ticked line was saved as well.
            Dim objLine As DataRow = Db("SELECT acvPlanCode, acvOutlayCode, acvMoney, acvBgtDepCode FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, objRow("acmNo")).Rows.Cast(Of DataRow).Single()
            Assert.Equal("P102:746:700:102", objLine(0) & ":" & objLine(1) & ":" & CInt(objLine(2)) & ":" & objLine(3))
            Assert.Equal(700D, CDec(objRow("acmMoney")))
        End Using
    End Sub

    <Fact>
    Public Sub Reserve_AFlaggedApplicationsLinesBoundTheApplicationsDrawingOnIt()
        Using objB As Browser = SignedIn()
            ' Flagged as a reserve on the first save.
            Dim strRes As String = WordNum(AddApplication(objB, ActPage, 101, "預框", "1000", Fields("CBAcmReserveFlag", "on")))
            Assert.Equal("1", MainRow(strRes)("acmReserveFlag") & "")
            ' saving the flagged application again stores its lines as the reserve
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strRes), "BtnEdit")
            Dim objFields As Dictionary(Of String, String) = Nothing
            strHtml = AddProductLine(objB, strHtml, "1", "1000", objFields)
            strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
            Assert.DoesNotContain("alert(", strHtml)
            ' The reserve rows add up to the 1000 of the application's lines.
            Assert.Equal(1000D, CDec(DbVal("SELECT SUM(ReserveMoney) FROM actReserve WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strRes)))
            ' an edit refused by the budget check leaves the reserve as it was
            strHtml = AddProductLine(objB, objB.PostBack(objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strRes), "BtnEdit"), "1", "998999", objFields)
            Merge(objFields, LineFields(strHtml, 0, "511", "999999"))
            ' The budget check refuses this edit.
            Assert.Contains("超出預算", objB.PostBack(strHtml, "BtnSave", objFields))
            ' The reserve total is still 1000 after the refused edit.
            Assert.Equal(1000D, CDec(DbVal("SELECT SUM(ReserveMoney) FROM actReserve WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strRes)))
            ' 1500 drawn on a reserve of 1000 must be refused, with a message naming the line.
            strHtml = AddApplication(objB, ActPage, 101, "超出預框", "1500", Fields("TBAcmReserveWordNum", strRes))
            Assert.Contains("計畫代碼：B01;會計科目：P101;用途別：511 超出當初所預框的金額", strHtml)
            ' The refused application was not saved.
            Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmSubMemo=@p1", intYear, "超出預框")))
            ' 600 fits within the 1000, so it is saved and linked to the reserve.
            Dim strUse As String = WordNum(AddApplication(objB, ActPage, 101, "用預框", "600", Fields("TBAcmReserveWordNum", strRes)))
            Assert.Equal(strRes, MainRow(strUse)("acmReserveWordNum") & "")
        End Using
    End Sub

#End Region

#Region "FrmCysalinApply (its own code; no budget check, no copy-add)"

    <Fact>
    Public Sub Cysalin_Open_WithoutMenuID_RefusesEntry_AndListsOnlyItsOwnKind()
        Using objB As Browser = SignedIn()
            ' Without MenuID this page refuses entry just like FrmActApply.
            Assert.Contains(NoRight, objB.Get(CysPage))
            Dim strAct As String = WordNum(AddApplication(objB, ActPage, 101, "非Cysalin", "100"))
            Dim strCys As String = WordNum(AddApplication(objB, CysPage, 111, "Cysalin清單", "100"))
            Dim strHtml As String = objB.Get(CysPage & "?MenuID=111")
            Assert.Contains(strCys, GridWordNums(strHtml))
            ' A Prod application of the same department does not appear here: the list is limited
            ' to its own kind.
            Assert.DoesNotContain(strAct, GridWordNums(strHtml))
            Assert.Equal("Cysalin", MainRow(strCys)("acmKidNum") & "")
        End Using
    End Sub

    <Fact>
    Public Sub Cysalin_Add_OverTheBudget_IsSavedWithoutABudgetCheck_AndDeleted()
        Using objB As Browser = SignedIn()
            ' Try/Finally clears the overspent line even if an assert fails before the delete.
            Try
                Dim strHtml As String = objB.PostBack(objB.Get(CysPage & "?MenuID=111"), "BtnAdd")
                Dim strLineDep As String = Names(strHtml, "DDLdgBgtDepCode")(0)
                ' Department 103 and plan P103 are used, so that no other test's P101 budget is
                ' touched.
                strHtml = ChoosePlan(objB, objB.PostBack(strHtml, strLineDep, Fields(strLineDep, "103")), 0, "P103")
                Dim objFields As Dictionary(Of String, String) = LineFields(strHtml, 0, "511", "999999")
                Merge(objFields, Fields("TBAcmSubMemo", "Cysalin超支", "TBAcmMoney", "999999"))
                ' 999999 is saved without the over-budget message that FrmActApply gives.
                strHtml = objB.PostBack(strHtml, "BtnSave", objFields)
                Assert.DoesNotContain("alert(", strHtml)
                Dim strNo As String = WordNum(strHtml)
                Dim intAcmNo As Integer = CInt(MainRow(strNo)("acmNo"))
                Assert.Equal(999999D, CDec(DbVal("SELECT SUM(acvMoney) FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)))
                ' The delete removes the application and its line; the Finally only matters when
                ' this step is not reached.
                strHtml = objB.PostBack(objB.Get(CysPage & "?MenuID=111&acmwordnum=" & strNo), "BtnDelete")
                Assert.DoesNotContain("alert(", strHtml)
                Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)))
                Assert.Equal(0, CInt(DbVal("SELECT COUNT(*) FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intYear, intAcmNo)))
            Finally
                ' the overspent line must not stay to spoil the budget of the other tests
                Db("DELETE FROM actVisa WHERE acmYear=@p0 AND acmNo IN (SELECT acmNo FROM actMain WHERE acmYear=@p0 AND acmSubMemo=@p1)", intYear, "Cysalin超支")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Cysalin_FindByNumber_InDepartmentMode_MovesToTheApplication()
        Using objB As Browser = SignedIn()
            Dim strFirst As String = WordNum(AddApplication(objB, CysPage, 111, "C尋找甲", "100"))
            WordNum(AddApplication(objB, CysPage, 111, "C尋找乙", "100"))
            ' Menu 112 is the department mode, where the search must still select the application.
            Dim strHtml As String = objB.Get(CysPage & "?MenuID=112")
            strHtml = objB.PostBack(strHtml, "TBSearchSql", Fields("TBSearchSql", strFirst))
            Assert.Equal(strFirst, Value(strHtml, "TBAcmWordNum"))
            Assert.Equal("C尋找甲", Value(strHtml, "TBAcmSubMemo"))
        End Using
    End Sub

    <Fact>
    Public Sub Cysalin_DepartmentApproval_Mode5_SetsTheUnitFlag()
        Using objB As Browser = SignedIn()
            ' UnitApproved has already asserted the ticked box; the database row must show the
            ' flag and user too.
            Dim strNo As String = UnitApproved(objB, CysPage, 111, 112, "C單位審核")
            Dim objRow As DataRow = MainRow(strNo)
            Assert.Equal({"1", "系統管理者"}, {objRow("acmUnitPassFlag") & "", objRow("acmUnitPassUser") & ""})
        End Using
    End Sub

    <Fact>
    Public Sub Cysalin_Delete_OfAnApplicationDatedBeforeTheLockDate_IsRefused()
        Using objB As Browser = SignedIn()
            Dim strNo As String = WordNum(AddApplication(objB, CysPage, 111, "C鎖帳", "100"))
            ' Same lock check as on FrmActApply, reached through this page's own delete code.
            Db("UPDATE actMain SET acmMarkDate=@p2 WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo, New Date(2024, 12, 1))
            Dim strHtml As String = objB.PostBack(objB.Get(CysPage & "?MenuID=111&acmwordnum=" & strNo), "BtnDelete")
            Assert.Contains("本筆資料日期在鎖帳日期內，故無法刪除。", strHtml)
            Assert.Equal(1, Db("SELECT acmNo FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, strNo).Rows.Count)
        End Using
    End Sub

#End Region

#Region "Steps and readings"

    ''' <summary>Adds an application on parPage (menu parMenu) as a user does: BtnAdd, plan P101 / outlay 511 with
    ''' parMoney on the first budget line (the page script puts the lines' total into TBAcmMoney), the reason
    ''' parMemo and parFields, BtnSave; returns the page shown after saving.</summary>
    Private Function AddApplication(ByVal parB As Browser, ByVal parPage As String, ByVal parMenu As Integer, ByVal parMemo As String, ByVal parMoney As String, Optional ByVal parFields As Dictionary(Of String, String) = Nothing) As String
        Dim strHtml As String = ChoosePlan(parB, parB.PostBack(parB.Get(parPage & "?MenuID=" & parMenu), "BtnAdd"), 0, "P101")
        Dim objFields As Dictionary(Of String, String) = LineFields(strHtml, 0, "511", parMoney)
        ' TBAcmMoney is set to the same parMoney, so the header total equals the line total.
        Merge(objFields, Fields("TBAcmSubMemo", parMemo, "TBAcmMemo", parMemo, "TBAcmMoney", parMoney))
        ' Caller fields are merged last, after the defaults above.
        If parFields IsNot Nothing Then Merge(objFields, parFields)
        Return parB.PostBack(strHtml, "BtnSave", objFields)
    End Function

    ''' <summary>An application added on menu parMenu and approved by the department on menu parDepMenu (mode 5).</summary>
    Private Function UnitApproved(ByVal parB As Browser, ByVal parPage As String, ByVal parMenu As Integer, ByVal parDepMenu As Integer, ByVal parMemo As String, Optional ByVal parFields As Dictionary(Of String, String) = Nothing) As String
        ' Each application starts at 100, small enough to fit P101/511's budget.
        Dim strNo As String = WordNum(AddApplication(parB, parPage, parMenu, parMemo, "100", parFields))
        Dim strHtml As String = parB.Get(parPage & "?MenuID=" & parDepMenu & "&acmwordnum=" & strNo)
        strHtml = parB.PostBack(strHtml, "CBAcmUnitPassFlag", Fields("CBAcmUnitPassFlag", "on"))
        ' Fails right here if the department approval did not take, before the caller goes on to a
        ' later step.
        Assert.True(Checked(strHtml, "CBAcmUnitPassFlag"))
        Return strNo
    End Function

    ''' <summary>DataGrid1's data rows as cell texts (0 = select link text or "V", 14 = acmWordNum), header and pager left out.</summary>
    Private Shared Function GridRows(ByVal parHtml As String) As List(Of String())
        ' The grid's table is matched non-greedily up to the first </table> after its id.
        Dim strGrid As String = Regex.Match(parHtml, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        ' Each cell's markup is stripped and its text decoded and trimmed; rows without 16 cells
        ' (the pager) are dropped, and Skip(1) removes the header row.
        Return Regex.Matches(strGrid, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).
                       Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToArray()).
            Where(Function(c) c.Length = 16).Skip(1).ToList()
    End Function

    Private Shared Function GridWordNums(ByVal parHtml As String) As List(Of String)
        ' Column 14 holds acmWordNum.
        Return GridRows(parHtml).Select(Function(r) r(14)).ToList()
    End Function

    ''' <summary>The postback target of DataGrid1's link with text parText (a page number or a column header).</summary>
    Private Function MainRow(ByVal parWordNum As String) As DataRow
        ' Single fails the test unless exactly one row of intYear has this number, so it also
        ' checks that word numbers are unique.
        Return Db("SELECT * FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, parWordNum).Rows.Cast(Of DataRow).Single()
    End Function

#End Region

End Class
