<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.DocTree" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Documents</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="form1" method="post" runat="server">
<asp:TreeView id="TreeView1" runat="server">
  <Nodes>
    <asp:TreeNode Value="Top" Text="" PopulateOnDemand="true" Expanded="false"></asp:TreeNode>
  </Nodes>
</asp:TreeView>
</form>
</body>
</html>
