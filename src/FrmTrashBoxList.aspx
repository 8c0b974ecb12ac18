<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmTrashBoxList" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>垃圾桶</title></head>
<body>
<form id="form1" runat="server">
批號 <asp:TextBox ID="ctl_mailGroupCode" runat="server" />
收件人 <asp:TextBox ID="ctl_mailTo" runat="server" />
主旨 <asp:TextBox ID="ctl_mailSubject" runat="server" />
內容 <asp:TextBox ID="ctl_mailContent" runat="server" />
<asp:Button ID="btnList" runat="server" Text="查詢" />
<asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
  <Columns>
    <asp:BoundField DataField="垃圾桶流水號" HeaderText="流水號" />
    <asp:BoundField DataField="批號" HeaderText="批號" />
    <asp:BoundField DataField="收件人" HeaderText="收件人" />
    <asp:HyperLinkField HeaderText="郵件主旨" DataTextField="郵件主旨" DataNavigateUrlFields="垃圾桶流水號" DataNavigateUrlFormatString="FrmEMail.aspx?TableName=mmsTrashBox&amp;trashNo={0}" Target="_blank" />
    <asp:BoundField DataField="刪除時間" HeaderText="刪除時間" />
  </Columns>
</asp:GridView>
</form>
</body>
</html>
