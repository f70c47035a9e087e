Imports System.Data.SqlClient
Imports System.Net
Imports Xunit

<Collection("Stack")>
Public Class StartTests

    ''' <summary>
    ''' The shared fixture, supplying the connection string and the program the Browser talks to.
    ''' </summary>
    Private ReadOnly objStack As StackFixture

    Public Sub New(ByVal parStack As StackFixture)
        objStack = parStack
    End Sub

    ''' <summary>
    ''' The expected links come straight from sysMenu, so every menu row must appear on the
    ''' signed-in page.
    ''' </summary>
    <Fact>
    Public Sub SignIn_ListsEveryMenuEntryAsLinkWithMenuID()
        Dim objMenu As New DataTable
        Using objDA As New SqlDataAdapter("SELECT PK_MnuNo, mnuUrl FROM sysMenu", objStack.ConnStr)
            objDA.Fill(objMenu)
        End Using
        ' An empty menu table would make the loop below check nothing. This guard makes that case
        ' fail instead.
        Assert.NotEmpty(objMenu.Rows)
        Using objBrowser As New Browser(objStack)
            Dim strHtml As String = objBrowser.SignIn("admin", "admin123")
            Assert.Contains("系統管理者", strHtml)
            For Each objRow As DataRow In objMenu.Rows
                ' The expected href is HTML-encoded the way the page writes it, so characters such
                ' as & in mnuUrl match their encoded form.
                Assert.Contains("href=""" & WebUtility.HtmlEncode(objRow("mnuUrl") & "?MenuID=" & objRow("PK_MnuNo")) & """", strHtml)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SignIn_WrongPassword_IsRefusedWithMessage()
        Using objBrowser As New Browser(objStack)
            ' The password differs from the right one only in letter case and must still be
            ' refused. The sign-in form stays, and no menu links appear.
            Dim strHtml As String = objBrowser.SignIn("admin", "Admin123")
            Assert.Contains("帳號或密碼錯誤", strHtml)
            Assert.Contains("name=""TBPassword""", strHtml)
            Assert.DoesNotContain("MenuID=", strHtml)
        End Using
    End Sub

    <Fact>
    Public Sub Page_WithoutSession_GoesToStartPage()
        Using objBrowser As New Browser(objStack)
            objBrowser.Get("UI.ActProdApply.Web/FrmActApply.aspx?MenuID=1")
            ' LastUrl is the address reached after redirects. Without a session the page sends the
            ' browser to the start page.
            Assert.Equal("/Default.aspx", objBrowser.LastUrl.AbsolutePath)
        End Using
    End Sub

End Class
