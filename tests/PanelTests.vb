Imports System.Data.SqlClient
Imports System.Net
Imports Xunit

''' <summary>The product panels through the page that hosts them, FrmActApply: UCProdApply (product lines,
''' table actMainProdItem) and UCActMainProd (totals and quotation approval, table actMainProd). Signed in as admin,
''' menus of db/data.sql (101 normal, 102 department mod=5, 103 secretary mod=3); budget line plan P101 / outlay 511.</summary>
<Collection("Stack")>
Public Class PanelTests
    Inherits PageTest

    ''' <summary>
    ''' FrmActApply takes the list it shows from MenuID: 101 is the normal list, 102 the
    ''' department's (mode 5) and 103 the secretary's (mode 3).
    ''' </summary>
    Private Const ActPage As String = "UI.ActProdApply.Web/FrmActApply.aspx"
    ''' <summary>
    ''' Reads only the main record's lines (acmNo1=0) in prdNo order, so row 0 is the first line
    ''' shown and row 1 the second; prdMoney is the amount stored for each line.
    ''' </summary>
    Private Const SqlLines As String = "SELECT prdName, prdFac, prdQty, prdPrice, prdMoney FROM actMainProdItem WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=0 ORDER BY prdNo"

    Public Sub New(ByVal parStack As StackFixture)
        MyBase.New(parStack)
    End Sub

    <Fact>
    Public Sub TwoProductLines_AreShownWithTheirTotal_WhenTheApplicationIsSelectedAgain()
        Using objB As Browser = SignedIn()
            ' The application has two lines: 2 x 250 = 500 and 3 x 10 = 30, a total of 530.
            Dim strNo As String = AddWithTwoLines(objB, "兩列產品")
            Dim strHtml As String = objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strNo)
            Assert.Equal(strNo, Value(strHtml, "TBAcmWordNum"))
            ' Loading the application again by acmwordnum must rebuild both rows of the product
            ' panel in the order they were entered.
            Assert.Equal({"文具|甲廠商|2|250", "紙張|乙廠商|3|10"}, ShownLines(strHtml))
            Assert.Equal("530", Span(strHtml, "LBTotalMoney"))
            ' The totals panel joins both lines' factories with 、 and shows the same 530 as the
            ' product panel's total.
            Assert.Equal({"甲廠商、乙廠商", "530"}, {Span(strHtml, "LBAcmProdFac"), Span(strHtml, "LBAcmProdMoney")})
            Dim objLines As DataTable = Db(SqlLines, intYear, AcmNo(strNo))
            Assert.Equal({"文具:500", "紙張:30"}, objLines.Rows.Cast(Of DataRow).Select(Function(r) r("prdName") & ":" & CInt(r("prdMoney"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EditingALinesQuantity_ChangesTheTotal_WhichTheBudgetLinesMustMatch()
        Using objB As Browser = SignedIn()
            Dim strNo As String = AddWithTwoLines(objB, "改數量")
            ' BtnEdit is posted first because a loaded application opens read-only.
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=101&acmwordnum=" & strNo), "BtnEdit")
            ' Row 1 is the second line; changing its quantity from 3 to 5 makes its amount 5 x 10
            ' = 50 and the total 500 + 50 = 550.
            Dim objQty As Dictionary(Of String, String) = Fields(Names(strHtml, "TBdgPrdQty")(1), "5")
            strHtml = objB.PostBack(strHtml, "BtnSave", objQty)
            ' The budget line still holds 530, so the save is refused with the unequal-amounts
            ' message.
            Assert.Contains("預算金額與請購金額不相等", strHtml)
            ' The refused page still shows the 550 total from the posted quantity, but the stored
            ' amount of that line stays 30.
            Assert.Equal("550", Span(strHtml, "LBTotalMoney"))
            Assert.Equal(30D, CDec(Db(SqlLines, intYear, AcmNo(strNo)).Rows(1)("prdMoney")))

            ' The same dictionary is posted again, so the quantity of 5 is sent once more, now
            ' with the budget line and TBAcmMoney raised to match 550.
            objQty(Names(strHtml, "TBdgAcvMoney")(0)) = "550"
            objQty("TBAcmMoney") = "550"
            strHtml = objB.PostBack(strHtml, "BtnSave", objQty)
            Assert.DoesNotContain("alert(", strHtml)
            Assert.Equal({"文具|甲廠商|2|250", "紙張|乙廠商|5|10"}, ShownLines(strHtml))
            Assert.Equal("550", Span(strHtml, "LBTotalMoney"))
            Assert.Equal(50D, CDec(Db(SqlLines, intYear, AcmNo(strNo)).Rows(1)("prdMoney")))
            ' After a save that passes, actMainProd holds the new total of the product lines.
            Assert.Equal(550D, CDec(DbVal("SELECT acmProdMoney FROM actMainProd WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=0", intYear, AcmNo(strNo))))
        End Using
    End Sub

    <Fact>
    Public Sub QuotationApprovalTick_SetsTheApprovalFields_AndALaterSaveKeepsTheStoredSigner()
        Const SqlAss As String = "SELECT acmProdAssFlag, acmProdAssUser, acmProdAssDate, acmQuotDate FROM actMainProd WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=0"
        Using objB As Browser = SignedIn()
            Dim strNo As String = AddWithTwoLines(objB, "報價審核")
            Dim intAcmNo As Integer = AcmNo(strNo)
            ' the secretary's list (mode 3) shows applications the department has approved (mode 5)
            objB.PostBack(objB.Get(ActPage & "?MenuID=102&acmwordnum=" & strNo), "CBAcmUnitPassFlag", Fields("CBAcmUnitPassFlag", "on"))
            ' As the secretary (menu 103) the application is opened for editing, and the quotation
            ' tick and quote date are posted with the save.
            Dim strHtml As String = objB.PostBack(objB.Get(ActPage & "?MenuID=103&acmwordnum=" & strNo), "BtnEdit")
            strHtml = objB.PostBack(strHtml, "BtnSave", Fields("CBSecrearyFlag", "on", Names(strHtml, "TBAcmQuotDate")(0), "115/12/01"))
            Assert.DoesNotContain("alert(", strHtml)
            Dim objRow As DataRow = Db(SqlAss, intYear, intAcmNo).Rows(0)
            ' The signer stored is the display name of the signed-in admin account, and the quote
            ' date is kept as the entered text.
            Assert.Equal({"1", "系統管理者", "115/12/01"}, {objRow("acmProdAssFlag") & "", objRow("acmProdAssUser") & "", objRow("acmQuotDate") & ""})
            ' Only the day is compared, because the stored signing time carries the clock time of
            ' the save.
            Assert.Equal(Today, CDate(objRow("acmProdAssDate")).Date)

            ' an earlier signer is shown on the tick and kept by a save that leaves the tick alone
            Dim datSigned As New Date(2026, 1, 2, 3, 4, 5)
            ' Writing the row directly puts in a signer and a time that no page action could have
            ' produced.
            Db("UPDATE actMainProd SET acmProdAssUser=@p2, acmProdAssDate=@p3 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=0", intYear, intAcmNo, "前任秘書", datSigned)
            strHtml = objB.Get(ActPage & "?MenuID=103&acmwordnum=" & strNo)
            ' The tick's tooltip joins the stored signer and time with ｜ and shows the time as
            ' yyyy/MM/dd HH:mm:ss.
            Assert.Matches("<span title=""前任秘書｜2026/01/02 03:04:05""><input id=""CBSecrearyFlag""[^>]*checked", strHtml)
            ' The save posts no fields of its own, so the tick stays as it was loaded.
            strHtml = objB.PostBack(objB.PostBack(strHtml, "BtnEdit"), "BtnSave")
            Assert.DoesNotContain("alert(", strHtml)
            objRow = Db(SqlAss, intYear, intAcmNo).Rows(0)
            Assert.Equal({"1", "前任秘書"}, {objRow("acmProdAssFlag") & "", objRow("acmProdAssUser") & ""})
            Assert.Equal(datSigned, CDate(objRow("acmProdAssDate")))
        End Using
    End Sub

#Region "Steps and readings"

    ''' <summary>Adds an application on menu 101 with the product lines 文具 甲廠商 2 x 250 and 紙張 乙廠商 3 x 10 (the second
    ''' added with the panel's BtnAddRow) and one budget line P101/511 of 530; returns its number.</summary>
    Private Function AddWithTwoLines(ByVal parB As Browser, ByVal parMemo As String) As String
        ' BtnAdd turns the empty page into a new application form.
        Dim strHtml As String = parB.PostBack(parB.Get(ActPage & "?MenuID=101"), "BtnAdd")
        Dim objFields As Dictionary(Of String, String) = ProductLineFields(strHtml, 0, "文具", "甲廠商", "2", "250")
        ' The first line's values are posted with the product panel's BtnAddRow so that they
        ' survive the postback that adds the second row.
        strHtml = parB.PostBack(strHtml, ProdPrefix(strHtml) & "BtnAddRow", objFields)
        ' Merge keeps adding to one dictionary, so each later postback re-sends every value
        ' entered so far.
        Merge(objFields, ProductLineFields(strHtml, 1, "紙張", "乙廠商", "3", "10"))
        Dim strPlan As String = Names(strHtml, "DDLdgPlan")(0)
        ' Plan options are matched by the end of their value, after the colon.
        Merge(objFields, Fields(strPlan, Options(strHtml, strPlan).First(Function(o) o(0).EndsWith(":P101"))(0)))
        ' The plan list itself is posted as the event target; only after this postback does the
        ' line offer outlay 511.
        strHtml = parB.PostBack(strHtml, strPlan, objFields)
        Dim strOul As String = Names(strHtml, "DDLdgOul")(0)
        ' 530 equals the product total, so the save passes the budget-equals-request check.
        Merge(objFields, Fields(strOul, Options(strHtml, strOul).First(Function(o) o(0).EndsWith(":511"))(0), Names(strHtml, "TBdgAcvMoney")(0), "530",
                                "TBAcmSubMemo", parMemo, "TBAcmMemo", parMemo, "TBAcmMoney", "530"))
        strHtml = parB.PostBack(strHtml, "BtnSave", objFields)
        Assert.DoesNotContain("alert(", strHtml)
        ' After a successful save TBAcmWordNum holds the new application's number.
        Return Value(strHtml, "TBAcmWordNum")
    End Function

    Private Shared Function ProductLineFields(ByVal parHtml As String, ByVal parRow As Integer, ByVal ParamArray parValues() As String) As Dictionary(Of String, String)
        ' parValues are expected in the order name, factory, quantity, price; parRow picks the row
        ' by its order in the page.
        Return Fields(Names(parHtml, "TBdgPrdName")(parRow), parValues(0), Names(parHtml, "TBdgPrdFac")(parRow), parValues(1),
                      Names(parHtml, "TBdgPrdQty")(parRow), parValues(2), Names(parHtml, "TBdgPrdPrice")(parRow), parValues(3))
    End Function

    ''' <summary>The product lines shown by UCProdApply, as "name|factory|qty|price".</summary>
    Private Shared Function ShownLines(ByVal parHtml As String) As String()
        ' Removing the control ID from each product-name field leaves that row's prefix, which is
        ' then used to read the row's four inputs.
        Return Names(parHtml, "TBdgPrdName").Select(Function(n) n.Substring(0, n.Length - "TBdgPrdName".Length)).
            Select(Function(p) String.Join("|", {"TBdgPrdName", "TBdgPrdFac", "TBdgPrdQty", "TBdgPrdPrice"}.Select(Function(f) Value(parHtml, p & f)))).ToArray()
    End Function

    ''' <summary>The name prefix of UCProdApply ("ctlNN$"), found by its total label.</summary>
    Private Shared Function ProdPrefix(ByVal parHtml As String) As String
        ' The client id separates the prefix with an underscore; adding "$" turns it into the
        ' prefix used in form field names.
        Return Regex.Match(parHtml, "id=""(\w+)_LBTotalMoney""").Groups(1).Value & "$"
    End Function

    ''' <summary>The text of the panel label whose id ends with _parID.</summary>
    Private Shared Function Span(ByVal parHtml As String, ByVal parID As String) As String
        ' Matching only the end of the id finds the label whatever prefix the panel was given; the
        ' text is HTML-decoded before it is compared.
        Return WebUtility.HtmlDecode(Regex.Match(parHtml, "<span id=""\w+_" & parID & """>([^<]*)</span>").Groups(1).Value)
    End Function

#End Region

End Class
