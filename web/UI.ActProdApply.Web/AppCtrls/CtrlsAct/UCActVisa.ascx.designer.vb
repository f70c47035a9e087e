Partial Public Class UCActVisa

    '''<summary>
    '''CBOtherBgtDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBOtherBgtDep As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''savescrollpos 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents savescrollpos As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''BtnAddRow 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnAddRow As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Btn1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Btn1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBQty 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBQty As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBCopy 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBCopy As Global.System.Web.UI.WebControls.CheckBox
End Class
