<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.DatePicker" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Date</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<script type="text/javascript">
// The chosen date (yyyy-MM-dd) goes to fnSetDate of the page that holds this one: the parent
// frame, else the opener window; a pop-up window then closes.
function fnSetDate(d) {
    var w = (window.parent != window) ? window.parent : window.opener;
    if (w && w.fnSetDate) w.fnSetDate(d);
    window.returnValue = d;
    if (window.parent == window) window.close();
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Calendar id="Calendar1" runat="server"></asp:Calendar>
</form>
</body>
</html>
