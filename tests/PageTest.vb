Imports System.Data.SqlClient
Imports System.Net
Imports Xunit

''' <summary>What the HTTP test classes share: the running stack, a signed-in browser, the database behind it,
''' and reading the pages' HTML (inputs by name, drop-down options, DataGrid1 links, the record count).</summary>
Public MustInherit Class PageTest

    Protected ReadOnly objStack As StackFixture
    ' the session's year (ROC) and month, as the start page sets them
    Protected ReadOnly intYear As Integer = Today.Year - 1911
    Protected ReadOnly intMonth As Integer = Today.Month

    Protected Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    Protected Function SignedIn(Optional ByVal parUser As String = "admin", Optional ByVal parPassword As String = "admin123") As Browser
        Dim objB As New Browser(objStack)
        objB.SignIn(parUser, parPassword)
        Return objB
    End Function

    ''' <summary>Runs parSql on the stand-in with parValues as @p0, @p1, ...</summary>
    Protected Function Db(ByVal parSql As String, ByVal ParamArray parValues() As Object) As DataTable
        Using objConn As New SqlConnection(objStack.ConnStr), objCmd As New SqlCommand(parSql, objConn)
            For intI As Integer = 0 To parValues.Length - 1
                objCmd.Parameters.AddWithValue("@p" & intI, parValues(intI))
            Next
            Dim objDT As New DataTable
            Using objDA As New SqlDataAdapter(objCmd)
                objDA.Fill(objDT)
            End Using
            Return objDT
        End Using
    End Function

    Protected Sub DbExec(ByVal parSql As String, ByVal ParamArray parValues() As Object)
        Db(parSql, parValues)
    End Sub

    Protected Function DbList(ByVal parSql As String, ByVal ParamArray parValues() As Object) As List(Of String)
        Return Db(parSql, parValues).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0) & "")).ToList()
    End Function

    Protected Function DbVal(ByVal parSql As String, ByVal ParamArray parValues() As Object) As Object
        Return Db(parSql, parValues).Rows(0)(0)
    End Function

    Protected Shared Function Fields(ByVal ParamArray parPairs() As String) As Dictionary(Of String, String)
        Dim objFields As New Dictionary(Of String, String)
        For intI As Integer = 0 To parPairs.Length - 2 Step 2
            objFields(parPairs(intI)) = parPairs(intI + 1)
        Next
        Return objFields
    End Function

    Protected Shared Function InputTag(ByVal parHtml As String, ByVal parName As String) As String
        Return Regex.Match(parHtml, "<input\b[^>]*\sname=""" & Regex.Escape(parName) & """[^>]*>").Value
    End Function

    Protected Shared Function Value(ByVal parHtml As String, ByVal parName As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(InputTag(parHtml, parName), "\svalue=""([^""]*)""").Groups(1).Value)
    End Function

    Protected Shared Function Checked(ByVal parHtml As String, ByVal parName As String) As Boolean
        Return InputTag(parHtml, parName).Contains(" checked=""checked""")
    End Function

    Protected Shared Function Disabled(ByVal parHtml As String, ByVal parName As String) As Boolean
        Return InputTag(parHtml, parName).Contains(" disabled=""disabled""")
    End Function

    ''' <summary>The full names of the controls whose ID is parID (one per grid row).</summary>
    Protected Shared Function Names(ByVal parHtml As String, ByVal parID As String) As List(Of String)
        Return Regex.Matches(parHtml, "\sname=""((?:[^""]*\$)?" & Regex.Escape(parID) & ")""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct().ToList()
    End Function

    ''' <summary>The options of the select parName: {value, text, "1" when selected}.</summary>
    Protected Shared Function Options(ByVal parHtml As String, ByVal parName As String) As List(Of String())
        Dim strList As String = Regex.Match(parHtml, "<select\b[^>]*\sname=""" & Regex.Escape(parName) & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(strList, "<option\b([^>]*)>(.*?)</option>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(m) New String() {WebUtility.HtmlDecode(Regex.Match(m.Groups(1).Value, "value=""([^""]*)""").Groups(1).Value),
                                             WebUtility.HtmlDecode(m.Groups(2).Value), If(m.Groups(1).Value.Contains("selected"), "1", "")}).ToList()
    End Function

    Protected Shared Function Selected(ByVal parHtml As String, ByVal parName As String) As String
        Dim lstOptions As List(Of String()) = Options(parHtml, parName)
        Return If(lstOptions.FirstOrDefault(Function(o) o(2) = "1"), lstOptions.First())(0)
    End Function

    Protected Shared Function RecordCount(ByVal parHtml As String) As String
        Return Regex.Match(parHtml, "<span id=""LBRecordCnt"">([^<]*)</span>").Groups(1).Value
    End Function

    ''' <summary>The event target of DataGrid1's select link in the row showing parWordNum.</summary>
    Protected Shared Function GridLink(ByVal parHtml As String, ByVal parWordNum As String) As String
        Dim strGrid As String = Regex.Match(parHtml, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        Dim strRow As String = Regex.Matches(strGrid, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline).Cast(Of Match).
            First(Function(r) r.Value.Contains(">" & parWordNum & "</td>")).Value
        Return Regex.Match(strRow, "__doPostBack\(&#39;(DataGrid1\$[^&]+)&#39;").Groups(1).Value
    End Function

    ''' <summary>The event target of DataGrid1's link (pager or sort header) showing parText.</summary>
    Protected Shared Function LinkByText(ByVal parHtml As String, ByVal parText As String) As String
        Return Regex.Match(parHtml, "__doPostBack\(&#39;(DataGrid1\$[^&]+)&#39;,&#39;&#39;\)"">" & Regex.Escape(parText) & "</a>").Groups(1).Value
    End Function

    ' Steps of the main pages' forms, shared by the tests that add applications there

    ''' <summary>Chooses plan parPlan of the budget year on budget line parRow; the list posts back and the line then offers the plan's outlay codes.</summary>
    Protected Function ChoosePlan(ByVal parB As Browser, ByVal parHtml As String, ByVal parRow As Integer, ByVal parPlan As String) As String
        Dim strName As String = Names(parHtml, "DDLdgPlan")(parRow)
        Return parB.PostBack(parHtml, strName, Fields(strName, Options(parHtml, strName).First(Function(o) o(0).EndsWith(":" & parPlan))(0)))
    End Function

    ''' <summary>The fields of budget line parRow: outlay code parOutlay (of its plan's year) and its money.</summary>
    Protected Shared Function LineFields(ByVal parHtml As String, ByVal parRow As Integer, ByVal parOutlay As String, ByVal parMoney As String) As Dictionary(Of String, String)
        Dim strName As String = Names(parHtml, "DDLdgOul")(parRow)
        Return Fields(strName, Options(parHtml, strName).First(Function(o) o(0).EndsWith(":" & parOutlay))(0), Names(parHtml, "TBdgAcvMoney")(parRow), parMoney)
    End Function

    ''' <summary>Adds a product line with the product panel's BtnAddRow; parFields gets that line's fields.</summary>
    Protected Function AddProductLine(ByVal parB As Browser, ByVal parHtml As String, ByVal parQty As String, ByVal parPrice As String, ByRef parFields As Dictionary(Of String, String)) As String
        Dim strVisa As String = VisaPrefix(parHtml)
        Dim strHtml As String = parB.PostBack(parHtml, Names(parHtml, "BtnAddRow").First(Function(n) Not n.StartsWith(strVisa)))
        parFields = Fields(Names(strHtml, "TBdgPrdName").Last(), "文具", Names(strHtml, "TBdgPrdFac").Last(), "甲廠商",
                           Names(strHtml, "TBdgPrdQty").Last(), parQty, Names(strHtml, "TBdgPrdPrice").Last(), parPrice)
        Return strHtml
    End Function

    ''' <summary>The name prefix of the budget-lines panel UCActVisa ("ctlNN$").</summary>
    Protected Shared Function VisaPrefix(ByVal parHtml As String) As String
        Dim strName As String = Names(parHtml, "CBOtherBgtDep").Single()
        Return strName.Substring(0, strName.Length - "CBOtherBgtDep".Length)
    End Function

    Protected Shared Sub Merge(ByRef parInto As Dictionary(Of String, String), ByVal parFrom As Dictionary(Of String, String))
        If parInto Is Nothing Then parInto = New Dictionary(Of String, String)
        For Each objPair In parFrom
            parInto(objPair.Key) = objPair.Value
        Next
    End Sub

    Protected Function AcmNo(ByVal parWordNum As String) As Integer
        Return CInt(DbVal("SELECT acmNo FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1", intYear, parWordNum))
    End Function

    ''' <summary>The number shown in TBAcmWordNum (after a save: the saved application's).</summary>
    Protected Shared Function WordNum(ByVal parHtml As String) As String
        Dim strNo As String = Value(parHtml, "TBAcmWordNum")
        Assert.False(strNo = "", "no application number on the page: " & String.Join(" ", Regex.Matches(parHtml, "alert\(([^;]*)\);").Cast(Of Match).Select(Function(m) m.Groups(1).Value)))
        Return strNo
    End Function

End Class
