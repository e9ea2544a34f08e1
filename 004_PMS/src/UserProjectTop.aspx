<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserProjectTop" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>User Project</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmUserProjectTop" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblProject" runat="server"></asp:Label></td></tr>
</table>
</form>
</body>
</html>
