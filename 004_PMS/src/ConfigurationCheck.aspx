<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ConfigurationCheck" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Configuration Check</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="form1" method="post" runat="server">
<table border="1" cellspacing="0" cellpadding="2">
  <tr><th>Key</th><th>Result</th><th>&nbsp;</th></tr>
  <asp:Literal id="Literal" runat="server"></asp:Literal>
</table>
</form>
</body>
</html>
