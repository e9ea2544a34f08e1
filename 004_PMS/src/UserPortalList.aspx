<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserPortalList" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>User Projects</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmUserPortalList" method="post" runat="server">
<asp:TreeView id="TreeView1" runat="server"></asp:TreeView>
</form>
</body>
</html>
