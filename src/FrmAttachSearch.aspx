<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmAttachSearch" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>附件查詢</title></head>
<body>
<form id="form1" runat="server">
<h3>附件查詢</h3>
</form>
</body>
</html>
