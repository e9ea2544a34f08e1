<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ResourceByPerson" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Individual Resource Report</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
</head>
<body>
<form id="frmResourceByPerson" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><input type="text" id="txtStartDate" runat="server" size="12"></td>
    <td>~</td>
    <td><input type="text" id="txtEndDate" runat="server" size="12"></td>
    <td><asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Find"></asp:ImageButton></td>
  </tr>
</table>

<asp:Literal id="Literal2" runat="server"></asp:Literal>
</form>
</body>
</html>
