<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SmartBox" %>
<%@ Register TagPrefix="sm" Namespace="SmarTeam.Std.Web.UI.WebControls.SmartBox" Assembly="SmarTeam.Std" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Inbox</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Content" method="post" runat="server">
<sm:SmartBox id="smartBox1" runat="server"></sm:SmartBox>
</form>
</body>
</html>
