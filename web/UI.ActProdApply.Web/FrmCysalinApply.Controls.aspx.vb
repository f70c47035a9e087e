' Declares the server controls of the FrmCysalinApply page as fields: check boxes, text boxes,
' drop-down lists, labels, buttons, hidden inputs, a data grid, file upload controls and
' calendars. When ASP.NET builds the page, it assigns each field the control whose ID matches the
' field name. Because the fields are WithEvents, methods of this class can handle control events
' through Handles clauses.
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.EventArgs

Imports MyBaseDLL
Imports System.Web.Mail
Imports System.Web
Imports System.Web.UI
Imports Sys.StdPage.Ctrls.Cal
Imports DB.Acts
Imports MyClassLibrary
Imports MyClassLibrary.MyConvert
Imports Sys.WebToolCtrl
Imports MySystem.File
Imports MyClassLibrary.Common
Imports System.Web.Configuration
Imports BL.ActFun.Biz.ActFuns
Imports BL.ActBudgetCheck.Biz
Imports MyExtensionsTools

Partial Public Class FrmCysalinApply
    Inherits System.Web.UI.Page



#Region " Web 窗体设计器生成的代码 "
    ''' <summary>
    ''' A field whose name matches no control ID in the page stays Nothing, so reading it raises a
    ''' NullReferenceException. Renaming a field or a control ID therefore means renaming both.
    ''' </summary>
    Protected WithEvents CBAcmActKind As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoBid As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAddVisa As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBAcmNoPrv As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCateGrpFlag As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBProdNum As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents ltCateGrpText As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' CBCateGrpFlag is a DropDownList, not a CheckBox, despite its prefix. Code that reads it must
    ''' use members such as SelectedValue rather than Checked.
    ''' </summary>
    Protected WithEvents CBCateGrpFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmTopWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMarkDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBEmpName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmSubMemo As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' BtnSubPhrase and BtnPhrase are HTML controls rather than WebControls. Their caption is set
    ''' through Value, not Text, and they raise ServerClick rather than Click.
    ''' </summary>
    Protected WithEvents BtnSubPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcmMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcpPrePayDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpPayHour As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpReturnDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmRequireDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmReserveWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtacmExt As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Both upload fields come from the Sys.FileUploadManager library. They are typed to its server
    ''' control classes, so their members are the ones that library defines.
    ''' </summary>
    Protected WithEvents FileUploadManagerX1 As Sys.FileUploadManager.ServerControl.FileUploadManagerX
    Protected WithEvents FileUploadedList1 As Sys.FileUploadManager.ServerControl.FileUploadedList
    Protected WithEvents LBShowAllAcmWord As System.Web.UI.WebControls.Label
    Protected WithEvents PlaceHolder2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' These WebControls Buttons post back and raise Click. Handles clauses on this class can
    ''' attach to them because the fields are declared WithEvents.
    ''' </summary>
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents CBCopy As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The values of these hidden inputs post back with the form. Their contents therefore carry
    ''' across round trips through Value without needing view state.
    ''' </summary>
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBModFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' DataGrid1 is declared as a DataGrid, so its rows are reached through Items and its events
    ''' are those of that type.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As System.Web.UI.WebControls.Label
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortPassFlag As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' The six calendars are ComponentArt.Web.UI.Calendar controls, a separate library from
    ''' System.Web. Their date members follow that library.
    ''' </summary>
    Protected WithEvents UCDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCNeedDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPassDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCReturnDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPrePayDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCRequireDate As ComponentArt.Web.UI.Calendar

#End Region


End Class
