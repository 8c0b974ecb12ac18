Option Strict On
Option Explicit On

Partial Public Class FrmEMail

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctl_mailFrom 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailFrom As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailAddrReply 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailAddrReply As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailTo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailTo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailCC 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailCC As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailBCC 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailBCC As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailPriority 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailPriority As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ctl_mailReadNotification 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailReadNotification As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ctl_mailDeliveryNotification 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailDeliveryNotification As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnSend 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnSend As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ctl_mailSubject 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailSubject As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DataList1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataList1 As Global.System.Web.UI.WebControls.DataList

    '''<summary>
    '''ctl_mailContentFormat 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailContentFormat As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ctl_mailContentEncoding 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailContentEncoding As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ctl_mailSubjectEncoding 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailSubjectEncoding As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ctl_mailContent 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailContent As Global.CKEditor.NET.CKEditorControl

    '''<summary>
    '''ctl_mailYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailYear As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ctl_mailNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ctl_mailCreateDTime 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailCreateDTime As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ctl_mailCreateUser 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改將欄位宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ctl_mailCreateUser As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
