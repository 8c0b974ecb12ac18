Option Strict On
Option Explicit On


Partial Public Class FrmDownloadFile

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為欄位宣告，從設計工具欄位檔案中移動。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
