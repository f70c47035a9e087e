Imports System.Data.SqlClient
Imports ToolsFun

''' <summary>The start page, the program's entry: signs a user in against sysBaseUser, fills the session
''' keys that the pages read from that user's rows, and lists the menu entries (sysMenu) as links to
''' their pages with ?MenuID=.</summary>
Public Class StartPage
    Inherits System.Web.UI.Page

    Protected WithEvents PNSignIn As Panel
    Protected WithEvents TBLoginID As TextBox
    Protected WithEvents TBPassword As TextBox
    Protected WithEvents BtnSignIn As Button
    Protected WithEvents LBMsg As Label
    Protected WithEvents PNMenu As Panel
    Protected WithEvents LBUser As Label
    Protected WithEvents BLMenu As BulletedList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' On a first load, a session that already holds a user name goes straight to the menu.
        ' Appending "" turns a missing session key into "", which counts as signed out.
        If Not IsPostBack AndAlso Session("Default_UserName") & "" <> "" Then ShowMenu()
    End Sub

    Private Sub BtnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSignIn.Click
        Dim objParams As New DbClass.ParameterCollection
        ' Only the login ID is trimmed. The password is compared exactly as typed.
        objParams.Add(New SqlParameter("@usrLoginID", TBLoginID.Text.Trim()))
        Dim objDT As DataTable = MsDbFun.GetDbTable("SELECT U.usrSysNo, U.usrPassword, U.usrName, U.payCode, U.usrUnitNo, U.usrRankNo, U.usrTeamNo, U.usrTeamName, U.usrLevel, D.dptName" &
            " FROM sysBaseUser U LEFT JOIN codDepartName D ON D.dptCode = U.usrUnitNo WHERE U.usrLoginID = @usrLoginID", objParams)
        ' An unknown ID and a wrong password give the same message. The ordinal compare means case
        ' and every character must match, and only the first returned row is checked.
        If objDT.Rows.Count = 0 OrElse Not String.Equals(objDT.Rows(0)("usrPassword") & "", TBPassword.Text, StringComparison.Ordinal) Then
            LBMsg.Text = "帳號或密碼錯誤，請重新輸入。"
            Exit Sub
        End If

        Dim objRow As DataRow = objDT.Rows(0)
        Session("Default_UserName") = objRow("usrName") & ""
        Session("Default_Year") = Today.Year - 1911          '民國年
        Session("Default_Month") = Today.Month
        Session("Default_UnitNo") = objRow("usrUnitNo") & ""
        Session("Default_UserNo") = objRow("payCode") & ""
        ' dptName comes through a LEFT JOIN, so a unit code with no department row stores "".
        Session("Default_UnitName") = objRow("dptName") & ""
        Session("Default_RankNo") = objRow("usrRankNo") & ""
        Session("default_TeamNo") = objRow("usrTeamNo") & ""
        Session("default_TeamName") = objRow("usrTeamName") & ""
        ' The Login_ keys start as copies of the Default_ values taken at sign-in.
        Session("Login_UnitName") = Session("Default_UnitName")
        Session("Login_UserName") = Session("Default_UserName")
        Session("Login_UnitNo") = Session("Default_UnitNo")
        Session("Login_UserNo") = Session("Default_UserNo")
        Session("default_Level") = objRow("usrLevel") & ""
        ' CInt throws if usrSysNo is NULL, and that happens after the earlier session keys are
        ' already set.
        Session("default_UserSysNo") = CInt(objRow("usrSysNo"))
        objParams = New DbClass.ParameterCollection
        objParams.Add(New SqlParameter("@prmName", "LockDate"))
        ' Appending "" stores a null result from GetDbVal as "".
        Session("LockDate") = MsDbFun.GetDbVal("SELECT prmValue FROM sysParam WHERE prmName = @prmName", objParams) & ""
        ShowMenu()
    End Sub

    ''' <summary>Lists every menu entry as a link "mnuUrl?MenuID=PK_MnuNo" (mnuUrl is relative to the application root).</summary>
    Private Sub ShowMenu()
        ' PK_MnuNo breaks ties, so entries with equal mnuSort keep a fixed order.
        Dim objDT As DataTable = MsDbFun.GetDbTable("SELECT PK_MnuNo, mnuName, mnuUrl FROM sysMenu ORDER BY mnuSort, PK_MnuNo")
        objDT.Columns.Add("mnuLink", GetType(String))
        For Each objRow As DataRow In objDT.Rows
            ' The link is built per row, so mnuUrl "a.aspx" with PK_MnuNo 7 gives
            ' "a.aspx?MenuID=7".
            objRow("mnuLink") = objRow("mnuUrl") & "?MenuID=" & objRow("PK_MnuNo")
        Next
        BLMenu.DataSource = objDT
        BLMenu.DataBind()
        LBUser.Text = Session("Default_UserName") & "（" & Session("Default_UnitName") & "）"
        ' Clearing the message and swapping the panels leaves only the menu visible.
        LBMsg.Text = ""
        PNSignIn.Visible = False
        PNMenu.Visible = True
    End Sub

End Class
