<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.EMail.Web.FrmDownloadFile" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>附件下載</title></head>
<body>
<form id="form1" runat="server">

</form>
</body>
</html>
