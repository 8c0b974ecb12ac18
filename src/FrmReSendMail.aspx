<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmReSendMail" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>重送郵件</title></head>
<body>
<form id="form1" runat="server">

</form>
</body>
</html>
