Imports MyCoreTools
Imports MyExtensionsTools

Partial Class FrmReSendMail
  Inherits MyBasePage

  Private intMailSentNo As Integer

	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		CheckAuthentication = False
		CheckSession = True
		AddMetaNoCache = True
	End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Comparing an Integer with Nothing tests for 0, so a missing number, zero, or a value that
    ' converts to 0 closes the page with the bad-parameter message. A resend error also closes the
    ' page and shows the exception text.
    intMailSentNo = objParamBox.Item("mailSentNo").ToString.ToMyInteger
    If intMailSentNo = Nothing Then
        MyWebScriptTools.ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
    Else
        Try

            Call DB.EMail.DAT.mmsSentBoxFun.ReSentMail(intMailSentNo)

            MyWebScriptTools.ScriptTool.CloseWebPageShowMsg("EMail重送完成。")

        Catch ex As Exception
            MyWebScriptTools.ScriptTool.CloseWebPageShowMsg(ex.Message)
        End Try
    End If
  End Sub
End Class
