Option Strict On
Option Explicit On


Partial Public Class FrmOutBoxList

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctl_mailGroupCode 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailGroupCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailSubject 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailSubject As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailTo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailTo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailContent 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailContent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnList 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnList As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnBatchSendMail 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnBatchSendMail As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GridView1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
End Class
