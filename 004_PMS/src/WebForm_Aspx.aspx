<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.WebForm1" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project PERT Report</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmWebForm1" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><asp:Label id="lblPageNav" runat="server"></asp:Label></td>
    <td align="right"><asp:Button id="Print" runat="server" Text="Print" OnClientClick="window.print(); return false;"></asp:Button></td>
  </tr>
  <tr><td colspan="2"><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>
<div><asp:Literal id="LiteralPert" runat="server"></asp:Literal></div>
</form>
</body>
</html>
