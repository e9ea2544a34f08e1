<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectSearchTop" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Search</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmProjectSearchTop" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>
<asp:DropDownList id="ddlStatus" runat="server"></asp:DropDownList>
</form>

<!-- The search goes to ProjectList.aspx in the list frame, which reads these fields from the form. -->
<form id="frmSearch" method="post" action="ProjectList.aspx" target="frProjectList">
<table border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><b><asp:Label id="lblSearch" runat="server"></asp:Label></b></td>
    <td><asp:Label id="lblProjectName" runat="server"></asp:Label></td>
    <td><input type="text" name="txtProjectName" id="txtProjectName" size="16"></td>
    <td><asp:Label id="lblPM" runat="server"></asp:Label></td>
    <td><input type="text" name="txtPM" id="txtPM" size="10"></td>
    <td><asp:Label id="lblPL" runat="server"></asp:Label></td>
    <td><input type="text" name="txtPL" id="txtPL" size="10"></td>
    <td><input type="submit" value="Find"></td>
  </tr>
</table>
</form>
<b><asp:Label id="lblSearchResult" runat="server"></asp:Label></b>
</body>
</html>
