' Declares the web form's server controls and the page's working fields: a form, a table, a date
' label and text box, and check boxes for pass, approval and payment flags. Each control field is
' WithEvents, so Handles clauses in this class can bind to its events. The other fields hold
' defaults, login and user data, display styles and references to child controls. These are
' instance fields, so they reset on every request, because ASP.NET builds a new page object each
' time.
Imports System.Globalization
Imports Sys.Standard
Imports Sys.Standard.BaseBusinessLayer
Imports System.Data.SqlClient
Imports System.Web.UI.ScriptManager
Imports System.Web.UI
Imports System.Web.UI.Page

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page

    '''<summary>
    '''form1 控制項。
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TablePass 控制項。
    '''</summary>
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''LBPassDate 控制項。
    '''</summary>
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmPassDate 控制項。
    '''</summary>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBAcmPassFlag 控制項。
    '''</summary>
    Protected WithEvents CBAcmPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAcmUnitPassFlag 控制項。
    '''</summary>
    Protected WithEvents CBAcmUnitPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSecrearyFlag 控制項。
    '''</summary>
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAllowanceFlag 控制項。
    '''</summary>
    Protected WithEvents CBAllowanceFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSeparateFlag 控制項。
    '''</summary>
    Protected WithEvents CBSeparateFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBEPayment 控制項。
    '''</summary>
    Protected WithEvents CBEPayment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBDocFlag 控制項。
    '''</summary>
    Protected WithEvents CBDocFlag As Global.System.Web.UI.WebControls.CheckBox

#Region "基本按扭控制"
    ''' <summary>
    ''' Integer fields without an initializer start at 0 until they are assigned.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Private BindFlag As Boolean = False
    ''' <summary>
    ''' Public, so inline expressions in the page markup can read it as well as the code.
    ''' </summary>
    Public strDefKidNum As String
    Public strModFlag As String
    ''' <summary>
    ''' Despite the str prefix, this field and the next hold Integer values, so both default to 0.
    ''' </summary>
    Private strAddAcmNo As Integer
    Private strAddAcmYear As Integer
    Private intDefAcmNoPrv As Integer
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepNo As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo As String
    Private strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName As String
    Private strLoginUserNo As String
    Private strLoginDepName As String
    ''' <summary>
    ''' Both style strings start out hidden. Being public lets the markup write them straight into a
    ''' style attribute.
    ''' </summary>
    Public strShowByPassFlag As String = "display:none"
    Public strShowFlag As String = "display:none"
    Private strDefUserLevel As String
    Private strLockDate As String
    Private strLoadWorkDepFlag As String = "1"           '是否提供個人選擇作業單位
    Private intHisListFlag As Integer = 0
    Private bolFoceUnitPass As Boolean = False
    Private strLoadAddMe As String = ""
    ''' <summary>
    ''' Holds the text "1" rather than a Boolean, so any test against it compares strings.
    ''' </summary>
    Private bolAllowAdd As String = "1"
    Private strLoadSortDepFlag As String = "0" '是否在本單位旅差設定中，排序也要判斷單位

    Private objCtrl1 As AppCtrls.UCProdApply
    Private objCtrl2 As UCActVisa
    Private objCtrl3 As AppCtrls.UCActMainProd
    ''' <summary>
    ''' In Visual Basic the trailing As Object applies to every name in the list, so all four are
    ''' late-bound Object references, unlike the three typed controls above.
    ''' </summary>
    Private objCtrl4, objCtrl5, objCtrl6, objCtrl7 As Object
    ''' <summary>
    ''' The same rule makes all seven temporary references Object, and each is Nothing until
    ''' assigned.
    ''' </summary>
    Private objTmpCtrl1, objTmpCtrl2, objTmpCtrl3, objTmpCtrl4, objTmpCtrl5, objTmpCtrl6, objTmpCtrl7 As Object
    Private strShowNotUnitPass As String = "0"
    Private strShowDDLOulYear As String
    Private strDefBgtKind As String = "" '預算類別    B:業務預算 M:管理費預算 P:建案
    Private strMenuID As String
    Private strAtkCode As String = ""
    Private strAtkCodeForTmpPay As String = ""
    Private strSortPassStage As String = "2"        '排序時所使用的關卡
    Private strAcmWordNum As String
    Public strPassFrameSrc As String
    Private strCateGrpFlag As String = ""
    Private strEnableWorkUserName As String
    Private strEnableMarkDate As String
    Private strAutoPassByModify As String = "0"
    Private strBtnFlag As String = ""
    Private strDefAcmReserveFlag As String = ""
#End Region

    ''' <summary>
    ''' The empty constructor still calls the base Page constructor implicitly. The field
    ''' initializers above, such as BindFlag = False and the display:none styles, run right after
    ''' it.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
