<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmMailAttachGen" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>附件郵件</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="Button1" runat="server" Text="直接寄送" />
<asp:Button ID="Button2" runat="server" Text="存入寄件匣" />
<asp:Button ID="Button3" runat="server" Text="寄出本批號寄件匣" />
</form>
</body>
</html>
