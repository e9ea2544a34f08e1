<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ResourceBar" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Resource Report</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmResourceBar" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table cellspacing="0" cellpadding="0" border="1" style="font-size:8pt;font-family:Arial;border-collapse:collapse;">
  <tr bgcolor="#D5E0E6"><asp:Literal id="LiteralHeader" runat="server"></asp:Literal></tr>
  <tr bgcolor="#D5E0E6"><asp:Literal id="LiteralHeader2" runat="server"></asp:Literal></tr>
  <tr><asp:Literal id="LiteralBar" runat="server"></asp:Literal>
</table>
</form>
</body>
</html>
