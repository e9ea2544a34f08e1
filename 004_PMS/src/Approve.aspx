<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.Approve" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Sending E-Mail</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
</head>
<body>
<form id="frmApprove" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><b><asp:Label id="Label1" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr><th colspan="2" align="left"><asp:Label id="Label2" runat="server"></asp:Label></th></tr>
  <tr>
    <td width="120">To</td>
    <td><input type="text" id="Text1" runat="server" size="80"></td>
  </tr>
  <tr>
    <td><asp:Label id="Label3" runat="server"></asp:Label></td>
    <td><input type="text" id="Text2" runat="server" size="80"></td>
  </tr>
  <tr>
    <td><asp:Label id="Label4" runat="server"></asp:Label></td>
    <td>&nbsp;</td>
  </tr>
  <tr>
    <td colspan="2"><textarea id="TEXTAREA1" runat="server" rows="16" cols="90"></textarea></td>
  </tr>
</table>
<asp:ImageButton id="ImageButton1" runat="server" ImageUrl="images/btn_send.gif" AlternateText="Send"></asp:ImageButton>
</form>
</body>
</html>
