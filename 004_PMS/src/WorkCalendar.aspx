<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.WorkCalendar" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Work Calendar</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function confirm_delete() {
    return confirm("<%= sConfirmMsg %>");
}
</script>
</head>
<body>
<form id="frmWorkCalendar" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:ImageButton id="btnSetDefault" runat="server" ImageUrl="images/btn_week.gif" AlternateText="Sat/Sun" ToolTip="Sat/Sun"></asp:ImageButton></td>
    <td><asp:ImageButton id="btnSet5Days" runat="server" ImageUrl="images/btn_all.gif" AlternateText="5 Days" ToolTip="5 Days"></asp:ImageButton></td>
    <td><asp:ImageButton id="btnInitCalendar" runat="server" ImageUrl="images/btn_cancel.gif" AlternateText="Clear" ToolTip="Clear"></asp:ImageButton></td>
  </tr>
</table>

<asp:Calendar id="PWCalendar" runat="server" Width="100%"></asp:Calendar>
</form>
</body>
</html>
