' Declares the per-request state of an ASP.NET page class, with no logic yet. The state covers
' login and default user, department and team strings, display-style strings, flags and counters,
' untyped temporary objects, four plus two ComponentArt calendars and several Web Forms controls.
' ASP.NET builds a new page instance for each request, so every field restarts at its initializer
' on each postback. Option Strict Off allows implicit narrowing conversions and late binding on
' the Object fields.
Option Strict Off

Imports System.Data.SqlClient
Imports System.Math
Imports WorkFlowTools
Imports ToolFun

Imports MyBaseSql
Imports MyToolSql
Imports DBFileUpLoad
Imports DBActProdApply
Imports BL.Act.WS
Imports System.Web.UI.WebControls.DataGrid
Imports System.Web.UI.WebControls.DataGridItem
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports UI.FlowWebService.Web

Imports DB.sysMenu.DAT
Imports Sys.FileUploadManager.ServerControl
Imports DBSystemData
Imports AppCtrls
Imports AppCtrls.UCProdApply
Imports Sys.BusinessLayer.Info.ServerControl
Imports MyWebTools.MyWebTools
Imports MyExtensionsTools.MyExtensionsTools
Imports DB.ActComFun.DAT
Imports BL.ActDataLockChk.Biz
Imports TM.Controller
Imports BL.ActFun.Biz

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Because the page object is recreated per request, this starts False on every postback.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Dim intDefAcmNoPrv As Int32
    Dim strDefUserNo, strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo, strDefTeamName As String
    Dim strLoginDepNo As String
    Dim strLoginUserName As String
    Dim strLoginUserNo As String
    Dim strLoginDepName As String
    ''' <summary>
    ''' Holds a CSS style string; the default "display:none" hides any element it is applied to
    ''' until code assigns another value.
    ''' </summary>
    Public strShowByPassFlag As String = "display:none"
    Public strShowFlag As String = "display:none"
    Dim strDefUserLevel As String
    Dim strLoadWorkDepFlag As String = "1"
    Dim intHisListFlag As Integer = 0
    Dim bolFoceUnitPass As Boolean = False
    Dim strLoadAddMe As String = ""
    ''' <summary>
    ''' Despite its prefix this is a String flag defaulting to "1", not a Boolean.
    ''' </summary>
    Dim bolAllowAdd As String = "1"
    Dim strLoadSortDepFlag As String = "0"

    '權限物件

    '暫存權限物件
    Dim objTmpCtrl1 As Object
    ''' <summary>
    ''' Like objTmpCtrl1, these are typed Object, so member calls on them are late-bound and fail
    ''' only at run time if the member is missing.
    ''' </summary>
    Dim objTmpCtrl2 As Object
    Dim objTmpCtrl3 As Object
    Dim objTmpCtrl4 As Object
    Dim objTmpCtrl5 As Object
    Dim objTmpCtrl6 As Object
    Dim objTmpCtrl7 As Object

    Dim strShowNotUnitPass As String = "0"
    Dim strShowDDLOulYear As String
    Dim strDefBgtKind As String = ""
    Dim strMenuID As String
    Dim strAtkCode As String = ""
    Dim strAtkCodeForTmpPay As String = ""
    Dim strSortPassStage As String = "2"
    Dim intUsrNo As Integer = 0
    Dim intUsePowerNo As Integer = 0
    Dim strAcmWordNum As String
    Public strPassFrameSrc As String
    Dim strCateGrpFlag As String = ""
    Dim strEnableWorkUserName As String
    Dim strEnableMarkDate As String
    Dim strAutoPassByModify As String = "0"
    Dim strDefAcmReserveFlag As String = ""
    Dim strDefAcmTopWordNum As String = ""

    Dim strCopyAdd As String = "0"
    Public strCheckModFlag As String
    Public strHideFlowUIFlag As String

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these calendars' events; ASP.NET assigns them from
    ''' markup controls with matching IDs.
    ''' </summary>
    Protected WithEvents UCDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCNeedDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPassDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCReturnDate As ComponentArt.Web.UI.Calendar

    Protected WithEvents UCPrePayDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCRequireDate As ComponentArt.Web.UI.Calendar

    Dim IsFlowFlag As Boolean = False
    Dim FormType As String = ""
    Dim strFormNameFlag As String
    Dim strAddVisaFlag As String

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hdnTBA1Disable As System.Web.UI.WebControls.HiddenField
    Protected WithEvents TablePass As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents LBPassDate As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmPassDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortPassFlag As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Empty body; the field initializers above run before it, after the base Page constructor.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
