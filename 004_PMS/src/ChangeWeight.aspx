<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ChangeWeight" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Weight Change</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// A whole number from 1 to 100 is handed back to the opener as the dialog's return value.
function fnOk() {
    var obj = getRef("txtWeight"), v = obj.value;
    if (!/^\d+$/.test(v)) {
        alert("<%= sAlertMsg1 %>");
        obj.select();
        return;
    }
    v = parseInt(v, 10);
    if (v < 1 || v > 100) {
        alert("<%= sAlertMsg2 %>");
        obj.select();
        return;
    }
    window.returnValue = v;
    window.close();
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server" onsubmit="fnOk(); return false;">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="4">
  <tr><td><asp:Label id="lblMsg" runat="server"></asp:Label></td></tr>
  <tr><td><input type="text" id="txtWeight" runat="server" size="5" maxlength="3"> <span><%= sLblMsg %> : 1 ~ 100</span></td></tr>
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
