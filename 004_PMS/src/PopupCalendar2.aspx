<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.PopupCalendar2" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Date</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<script type="text/javascript">
// The chosen date goes to fnSetDate of the window that opened this one (or the frame that holds
// it); a pop-up window then closes.
function fnSetDate(d) {
    var w = window.dialogArguments || window.opener || (window.parent != window ? window.parent : null);
    if (w && w.fnSetDate) w.fnSetDate(d);
    window.returnValue = d;
    if (window.parent == window) window.close();
}
</script>
</head>
<body>
<form id="frmPopupCalendar2" method="post" runat="server">
<asp:Calendar id="Calendar1" runat="server"></asp:Calendar>
</form>
</body>
</html>
