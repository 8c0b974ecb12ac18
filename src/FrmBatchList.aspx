<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmBatchList" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>應付批次</title></head>
<body>
<form id="form1" runat="server">
月份 <asp:DropDownList ID="ddlMonth" runat="server">
  <asp:ListItem Value="0" Text="全部" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /><asp:ListItem Value="4" /><asp:ListItem Value="5" /><asp:ListItem Value="6" />
  <asp:ListItem Value="7" /><asp:ListItem Value="8" /><asp:ListItem Value="9" /><asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" />
</asp:DropDownList>
批號 <asp:TextBox ID="tbAceWordNum" runat="server" />
費用種類 <asp:DropDownList ID="ddlAceKind" runat="server" />
<asp:Button ID="btnList" runat="server" Text="查詢" />
<asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateField HeaderText="選取">
      <ItemTemplate>
        <asp:CheckBox ID="CBdgSelect" runat="server" />
        <asp:HiddenField ID="ctl_AcePassFlag" runat="server" Value='<%# Eval("是否審核") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="月份" HeaderText="月份" />
    <asp:BoundField DataField="批號" HeaderText="批號" />
    <asp:BoundField DataField="備註" HeaderText="備註" />
    <asp:BoundField DataField="資料數量" HeaderText="資料數量" />
    <asp:BoundField DataField="應付總金額" HeaderText="應付總金額" />
    <asp:TemplateField HeaderText="已開傳票">
      <ItemTemplate><asp:Label ID="LBdgAceVoucherFlag" runat="server" Text='<%# Eval("傳票號碼", "{0:是;是;否}") %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:BoundField DataField="待寄數量" HeaderText="待寄數量" />
    <asp:BoundField DataField="已寄數量" HeaderText="已寄數量" />
    <asp:HyperLinkField Text="產生郵件" DataNavigateUrlFields="年度,系統號,批號" DataNavigateUrlFormatString="FrmEMailCreate.aspx?aceYear={0}&amp;aceNo={1}&amp;aceWordNum={2}" />
    <asp:HyperLinkField Text="寄件匣" DataNavigateUrlFields="批號" DataNavigateUrlFormatString="FrmOutBoxList.aspx?MailGroupCode={0}" />
    <asp:HyperLinkField Text="寄件備份" DataNavigateUrlFields="批號" DataNavigateUrlFormatString="FrmSentBoxList.aspx?aceWordNum={0}" />
    <asp:HyperLinkField Text="寄送" DataNavigateUrlFields="批號,年度" DataNavigateUrlFormatString="FrmSendMail.aspx?MailGroupCode={0}&amp;MailYear={1}" Target="_blank" />
  </Columns>
</asp:GridView>
</form>
</body>
</html>
