<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmSendMailV1" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>寄送郵件</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="Label1" runat="server" /> <asp:Label ID="Label2" runat="server" /><br />
<asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="true">
  <asp:ListItem Value="" Text="" />
  <asp:ListItem Value="A&amp;B" Text="A&amp;B" />
</asp:DropDownList>
<asp:Label ID="Label3" runat="server" /><br />
<asp:Button ID="Button1" runat="server" Text="寄送" />
<asp:Button ID="Button2" runat="server" Text="背景寄送" />
<asp:Button ID="Button3" runat="server" Text="背景寄送 V2" />
<asp:Button ID="Button4" runat="server" Text="其他" />
</form>
</body>
</html>
