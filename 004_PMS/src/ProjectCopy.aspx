<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectCopy" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Copy</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

function fnStart() {
    return confirm("<%= sAlertMsg3 %>");
}

function fnCancel() {
    window.close();
    return false;
}
</script>
</head>
<body>
<form id="frmProjectCopy" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr><th colspan="2" align="left"><asp:Label id="lblSourceProject" runat="server"></asp:Label></th></tr>
  <tr>
    <td width="150"><asp:Label id="lblProjectGroup" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboSourceGroup" runat="server" AutoPostBack="true"></asp:DropDownList></td>
  </tr>
  <tr>
    <td><asp:Label id="lblProject" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboSourceProject" runat="server"></asp:DropDownList></td>
  </tr>
  <tr><th colspan="2" align="left"><asp:Label id="lblTargetProject" runat="server"></asp:Label></th></tr>
  <tr>
    <td><asp:Label id="lblProjectID" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDestProjectID" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblProjectName" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDestProjectName" runat="server"></asp:Label></td>
  </tr>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:ImageButton id="btnStart" runat="server" ImageUrl="images/btn_start.gif" AlternateText="Start"></asp:ImageButton></td>
    <td><asp:ImageButton id="btnCancel" runat="server" ImageUrl="images/btn_cancel.gif" AlternateText="Cancel"></asp:ImageButton></td>
  </tr>
</table>
</form>
</body>
</html>
