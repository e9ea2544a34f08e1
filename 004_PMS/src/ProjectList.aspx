<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectList" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project List</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmProjectList" method="post" runat="server">
<asp:DropDownList id="DropDownList1" runat="server"></asp:DropDownList>
<asp:Button id="btnSearch" runat="server" Text="Search"></asp:Button>
<asp:TreeView id="TreeView1" runat="server" ExpandDepth="0"></asp:TreeView>
</form>
</body>
</html>
