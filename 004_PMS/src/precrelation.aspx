<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.PrecRelation" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Precedence Relation</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmPrecRelation" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="4">
  <tr><td><asp:Label id="lblPrec1" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblPrec2" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblPrec3" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblPrec4" runat="server"></asp:Label></td></tr>
</table>
</form>
</body>
</html>
