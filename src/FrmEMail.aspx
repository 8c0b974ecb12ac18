<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="UI.EMail.Web.FrmEMail" %>
<%@ Register Assembly="WebStubs" Namespace="CKEditor.NET" TagPrefix="CKEditor" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>郵件</title></head>
<body>
<form id="form1" runat="server">
寄件人 <asp:TextBox ID="ctl_mailFrom" runat="server" /> 回覆 <asp:TextBox ID="ctl_mailAddrReply" runat="server" /><br />
收件人 <asp:TextBox ID="ctl_mailTo" runat="server" /> 副本 <asp:TextBox ID="ctl_mailCC" runat="server" /> 密件副本 <asp:TextBox ID="ctl_mailBCC" runat="server" /><br />
優先 <asp:DropDownList ID="ctl_mailPriority" runat="server"><asp:ListItem Value="0" Text="一般" /><asp:ListItem Value="1" Text="低" /><asp:ListItem Value="2" Text="高" /></asp:DropDownList>
<asp:CheckBox ID="ctl_mailReadNotification" runat="server" Text="讀取回條" />
<asp:CheckBox ID="ctl_mailDeliveryNotification" runat="server" Text="傳遞回條" />
<asp:CheckBox ID="ctl_mailContentFormat" runat="server" Text="HTML" />
內容編碼 <asp:DropDownList ID="ctl_mailContentEncoding" runat="server"><asp:ListItem Value="0" Text="UTF-8" /><asp:ListItem Value="1" Text="Big5" /></asp:DropDownList>
主旨編碼 <asp:DropDownList ID="ctl_mailSubjectEncoding" runat="server"><asp:ListItem Value="0" Text="UTF-8" /><asp:ListItem Value="1" Text="Big5" /></asp:DropDownList><br />
<asp:Button ID="btnSend" runat="server" Text="寄送" /> <asp:Button ID="btnSave" runat="server" Text="存草稿" /><br />
主旨 <asp:TextBox ID="ctl_mailSubject" runat="server" /><br />
<CKEditor:CKEditorControl ID="ctl_mailContent" runat="server" />
<asp:DataList ID="DataList1" runat="server">
  <ItemTemplate><a href='DownloadFiles.ashx?tableName=<%# HttpUtility.UrlEncode(Request.QueryString["TableName"]) %>Attachment&amp;mailYear=<%# HttpUtility.UrlEncode(Request.QueryString["MailYear"]) %>&amp;mailNo=<%# HttpUtility.UrlEncode(Request.QueryString["MailNo"]) %>&amp;sentMailNo=<%# HttpUtility.UrlEncode(Request.QueryString["MailSentNo"]) %>&amp;trashNo=<%# HttpUtility.UrlEncode(Request.QueryString["trashNo"]) %>&amp;attNo=<%# Eval("attNo") %>'><%# HttpUtility.HtmlEncode(Eval("attFileName")) %>.<%# HttpUtility.HtmlEncode(Eval("attExtension")) %></a></ItemTemplate>
</asp:DataList>
<input type="hidden" id="ctl_mailYear" runat="server" />
<input type="hidden" id="ctl_mailNo" runat="server" />
<input type="hidden" id="ctl_mailCreateDTime" runat="server" />
<input type="hidden" id="ctl_mailCreateUser" runat="server" />
</form>
</body>
</html>
