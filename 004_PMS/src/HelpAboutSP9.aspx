<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.HelpAboutSP9" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>About</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="form1" method="post" runat="server">
</form>
</body>
</html>
