Option Strict On
Option Explicit On


Partial Public Class FrmSentBoxList

    '''<summary>
    '''form1 control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctl_mailGroupCode control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctl_mailGroupCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailSubject control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctl_mailSubject As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailTo control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctl_mailTo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_mailContent control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctl_mailContent As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnList control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnList As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GridView1 control.
    '''</summary> 
    '''<remarks>
    '''Auto-generated field. 
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
End Class
