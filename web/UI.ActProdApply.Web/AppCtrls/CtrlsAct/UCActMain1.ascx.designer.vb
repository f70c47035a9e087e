Partial Public Class UCActMain1

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ltCateGrpText 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ltCateGrpText As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''DDLAcmCateGrpFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLAcmCateGrpFlag As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''LBMoneyTitle 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBMoneyTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmMoney1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMoney1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmMoney2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMoney2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''LBCountTitle 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBCountTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLAcmNo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLAcmNo1 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''LBDateTitle 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBDateTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmMarkDate1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMarkDate1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBEmpName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBEmpName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLStaffName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLStaffName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmSubMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmSubMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnSubPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSubPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBAcmMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBAcpPrePayDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcpPrePayDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcpPayHour 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcpPayHour As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcpReturnDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcpReturnDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmRequireDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmRequireDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmPassMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmPassMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmPassMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmPassMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtacmExt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txtacmExt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBAcmAddInMisFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAcmAddInMisFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''DDLBPMAccount 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLBPMAccount As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''FileUploadManagerX1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents FileUploadManagerX1 As Global.Sys.FileUploadManager.ServerControl.FileUploadManagerX

    '''<summary>
    '''FileUploadedList1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents FileUploadedList1 As Global.Sys.FileUploadManager.ServerControl.FileUploadedList

    '''<summary>
    '''UCLBNowFormName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCLBNowFormName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBNowBPMAccount 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBNowBPMAccount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UCM1Date 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCM1Date As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCPassDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCReturnDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCReturnDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCPrePayDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCPrePayDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCRequireDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改: 移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCRequireDate As Global.ComponentArt.Web.UI.Calendar
End Class
