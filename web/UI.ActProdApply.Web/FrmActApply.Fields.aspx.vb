' Declares the page's server controls and the page-level settings that start each request with
' fixed defaults. Every field is an instance member, so its initial value is set again whenever a
' new page object is created.
Imports System.Data.SqlClient
Imports System.Diagnostics.Process
Imports System.Math
Imports System.Web.httpServerUtility
Imports System.IO.Path

Imports ToolsFun
Imports DB.Common
Imports DB.SystemMenu
Imports Sys.Utils
Imports DB.DataBase
Imports Sys.User
Imports FlowWebService
Imports BL.Flow.WS
Imports UI.ActProdApply.Code.Act
Imports UI.ActProdApply.Code.ProdApply
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.ListItem
Imports UI.ActProd.Code.AttRows

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具欄位宣告至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TablePass 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具欄位宣告至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''LBPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具欄位宣告至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Dim at class level makes this a Private field, just like the Private ones below.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamName As String
    Private strLoginDepName As String
    ''' <summary>
    ''' Public, so it is reachable outside the class, for example from inline page markup; the CSS
    ''' value "display:none" means the styled element starts hidden.
    ''' </summary>
    Public strShowByPassFlag As String = "display:none"
    Public strShowFlag As String = "display:none"
    Private strLoadWorkDepFlag As String = "1"
    Private intHisListFlag As Integer = 0
    Private bolFoceUnitPass As Boolean = False
    Private strLoadAddMe As String = ""
    ''' <summary>
    ''' Despite its prefix, this holds the String "1" rather than a Boolean, so checks against it
    ''' must compare strings.
    ''' </summary>
    Private bolAllowAdd As String = "1"
    Private strLoadSortDepFlag As String = "0"

    ''' <summary>
    ''' These seven Object slots get no value here and stay Nothing until code assigns them.
    ''' </summary>
    Private objTmpCtrl1 As Object
    Private objTmpCtrl2 As Object
    Private objTmpCtrl3 As Object
    Private objTmpCtrl4 As Object
    Private objTmpCtrl5 As Object
    Private objTmpCtrl6 As Object
    Private objTmpCtrl7 As Object
    Private strShowNotUnitPass As String = "0"
    Private strDefBgtKind As String = ""
    Private strAtkCode As String = ""
    Private strAtkCodeForTmpPay As String = ""
    Private strSortPassStage As String = "2" '(1/2)排序依據是單位主管審核/秘書審核
    Private intUsrNo As Integer = 0
    Private intUsePowerNo As Integer = 0
    ''' <summary>
    ''' Fields without an initializer, such as this one, start as Nothing rather than as an empty
    ''' string.
    ''' </summary>
    Public strPassFrameSrc As String
    Private strCateGrpFlag As String = ""
    Private strEnableWorkUserName As String
    Private strEnableMarkDate As String
    Private strAutoPassByModify As String = "0"
    Private strDefAcmReserveFlag As String = ""
    Private strDefAcmTopWordNum As String = ""
    Private strCopyAdd As String = "0"

    ''' <summary>
    ''' The body is empty, so the field initializers above are the only setup the constructor
    ''' performs.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
