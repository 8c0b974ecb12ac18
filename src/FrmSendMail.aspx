<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmSendMail" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>寄送郵件</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="Label1" runat="server" />
</form>
</body>
</html>
