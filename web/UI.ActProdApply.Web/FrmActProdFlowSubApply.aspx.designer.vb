Option Strict On
Option Explicit On


Partial Public Class FrmActProdFlowSubApply

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TablePass 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''LBPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBAcmUnitPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBAcmUnitPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSecrearyFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAllowanceFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBAllowanceFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSeparateFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBSeparateFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBEPayment 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBEPayment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBDocFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBDocFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''DDLAcmFormName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents DDLAcmFormName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''CBAutoTempPay 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBAutoTempPay As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAutoBid 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents CBAutoBid As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBWordSubNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBWordSubNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBAcmMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBAcmMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''PlaceHolder1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents PlaceHolder1 As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''PlaceHolder4 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents PlaceHolder4 As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''PlaceHolder3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents PlaceHolder3 As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''txtFormNameForSubApply 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents txtFormNameForSubApply As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSend 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnSend As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnPrint1 As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBModFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents TBModFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''LBRecordCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents LBRecordCnt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能會修改它。
    '''</remarks>
    Protected WithEvents DDLSortPassFlag As Global.System.Web.UI.WebControls.DropDownList
End Class
