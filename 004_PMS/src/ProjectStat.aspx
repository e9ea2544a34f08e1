<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectStat" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Search</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Other modes: the page opens for a search, so the cursor starts in the first search box.
function CheckWindow() {
    var t = getRef("txtProjectNo");
    if (t && t.focus) t.focus();
}

// Mode U: the user's projects are already listed; the boxes stay for narrowing them down.
function fnOnload() {
    CheckWindow();
}
</script>
</head>
<body>
<form id="frmProjectStat" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="2">
  <tr><td colspan="4"><b><asp:Label id="lblSearch" runat="server"></asp:Label></b></td></tr>
  <tr>
    <td><asp:Label id="lblProjectNo" runat="server"></asp:Label></td>
    <td><input type="text" id="txtProjectNo" runat="server" size="16"></td>
    <td><asp:Label id="lblProjectName" runat="server"></asp:Label></td>
    <td><input type="text" id="txtProjectName" runat="server" size="24"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblType" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="ddlType" runat="server"></asp:DropDownList></td>
    <td><asp:Label id="lblStatus" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="ddlStatus" runat="server"></asp:DropDownList></td>
  </tr>
  <tr>
    <td><asp:Label id="FinishedOrNot" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="Finish" runat="server"></asp:DropDownList></td>
    <td colspan="2"><asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Find"></asp:ImageButton></td>
  </tr>
</table>

<b><asp:Label id="lblSearchResult" runat="server"></asp:Label></b>
<asp:Literal id="LiteralResult" runat="server"></asp:Literal>
</form>
</body>
</html>
