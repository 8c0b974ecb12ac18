<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmOutBoxList" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>寄件匣</title></head>
<body>
<form id="form1" runat="server">
批號 <asp:TextBox ID="ctl_mailGroupCode" runat="server" />
收件人 <asp:TextBox ID="ctl_mailTo" runat="server" />
主旨 <asp:TextBox ID="ctl_mailSubject" runat="server" />
內容 <asp:TextBox ID="ctl_mailContent" runat="server" />
<asp:Button ID="btnList" runat="server" Text="查詢" />
<asp:Button ID="btnBatchSendMail" runat="server" Text="寄送勾選的郵件" />
<asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10">
  <Columns>
    <asp:TemplateField HeaderText="選取">
      <ItemTemplate>
        <asp:CheckBox ID="CBdgSelect" runat="server" />
        <asp:HiddenField ID="ctl_mailYear" runat="server" Value='<%# Eval("mailYear") %>' />
        <asp:HiddenField ID="ctl_mailNo" runat="server" Value='<%# Eval("mailNo") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="批號" HeaderText="批號" />
    <asp:TemplateField HeaderText="收件人"><ItemTemplate><asp:Literal ID="LBdgMailTo" runat="server" Mode="Encode" Text='<%# Eval("收件人") %>' /></ItemTemplate></asp:TemplateField>
    <asp:HyperLinkField HeaderText="郵件主旨" DataTextField="郵件主旨" DataNavigateUrlFields="mailYear,mailNo" DataNavigateUrlFormatString="FrmEMail.aspx?TableName=mmsOutBox&amp;MailYear={0}&amp;MailNo={1}" Target="_blank" />
    <asp:TemplateField>
      <ItemTemplate><asp:LinkButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("mailNo") %>' Text="刪除" /></ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
</form>
</body>
</html>
