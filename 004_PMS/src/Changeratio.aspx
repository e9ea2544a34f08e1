<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ChangeRatio" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Ratio Change</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
</head>
<body>
<form id="Form1" method="post" runat="server" onsubmit="fnOk(); return false;">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="4">
  <tr><td><asp:Label id="lblMsg" runat="server"></asp:Label></td></tr>
  <tr><td><input type="text" name="txtRatio" id="txtRatio" size="5" maxlength="3" onkeyup="fnCheckValue();"> <asp:Label id="lblRatio" runat="server"></asp:Label></td></tr>
  <tr>
    <td>
      <input type="button" value="OK" onclick="fnOk();">
      <input type="button" value="Cancel" onclick="window.close();">
    </td>
  </tr>
</table>
</form>
</body>
</html>
