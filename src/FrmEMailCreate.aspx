<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmEMailCreate" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>產生郵件</title></head>
<body>
<form id="form1" runat="server">
<asp:CheckBox ID="CBGouping" runat="server" Text="依員工合併" Checked="true" />
<asp:Label ID="Label1" runat="server" Text="（不勾選時每筆明細一封）" />
<asp:CheckBox ID="CBReGenMail" runat="server" Text="重新產生" Checked="true" />
<asp:Button ID="btnGenMail" runat="server" Text="產生郵件" />
<asp:Label ID="LBStatus" runat="server" />
</form>
</body>
</html>
