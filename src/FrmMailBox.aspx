<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmMailBox" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>電子郵件</title></head>
<body>
<form id="form1" runat="server">
<h3>電子郵件</h3>
<ul>
  <li><a href="FrmBatchList.aspx">應付批次</a></li>
  <li><a href="FrmOutBoxList.aspx">寄件匣</a></li>
  <li><a href="FrmSentBoxList.aspx">寄件備份</a></li>
  <li><a href="FrmTrashBoxList.aspx">垃圾桶</a></li>
</ul>
</form>
</body>
</html>
