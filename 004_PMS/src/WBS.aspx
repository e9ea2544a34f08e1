<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.WBS" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>WBS</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="form1" method="post" runat="server">
<asp:TreeView id="TreeView1" runat="server">
  <Nodes>
    <asp:TreeNode Value="" Text="" PopulateOnDemand="true" Expanded="false"></asp:TreeNode>
  </Nodes>
</asp:TreeView>
</form>
</body>
</html>
