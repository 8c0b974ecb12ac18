Partial Public Class FrmEMailCreate

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''CBGouping 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBGouping As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CBReGenMail 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBReGenMail As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnGenMail 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnGenMail As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBStatus 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的'修改位置，請將宣告從設計工具檔移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBStatus As Global.System.Web.UI.WebControls.Label
End Class
