<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectBasicInfo" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Basic Info</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
img.btn { width: 60px; height: 20px; border: 1px solid #808080; cursor: pointer; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Opens one of the project's pages (members, WBS copy, documents copy, project copy) for this
// project in a new window.
function fnOpen(page) {
    var nb = getRef("txtProjectName") ? getRef("txtProjectName").value : "";
    window.open(page + "?oid=<%= oid %>&cid=<%= cid %>&nb=" + encodeURIComponent(nb), "_blank",
        "width=800,height=600,resizable=yes,scrollbars=yes");
}
</script>
</head>
<body>
<form id="frmProjectBasicInfo" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <td width="150"><asp:Label id="lblProjectID" runat="server"></asp:Label></td>
    <td><input type="text" id="txtProjectID" runat="server" size="30"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblProjectNo" runat="server"></asp:Label></td>
    <td><input type="text" id="txtProjectNo" runat="server" size="30"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblProjectName" runat="server"></asp:Label></td>
    <td><input type="text" id="txtProjectName" runat="server" size="50"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblStartDate" runat="server"></asp:Label></td>
    <td><input type="text" id="txtStartDate" runat="server" size="20"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblEndDate" runat="server"></asp:Label></td>
    <td><input type="text" id="txtEndDate" runat="server" size="20"></td>
  </tr>
  <tr>
    <td><asp:Label id="lblRemark" runat="server"></asp:Label></td>
    <td><textarea id="txtRemark" runat="server" rows="4" cols="60"></textarea></td>
  </tr>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><img id="iMembers" runat="server" class="btn" src="images/spacer_white.gif" alt="Members" title="Members" onclick="fnOpen('SetParticipants.aspx')"></td>
    <td><img id="iWBSCopy" runat="server" class="btn" src="images/spacer_white.gif" alt="WBS Copy" title="WBS Copy" onclick="fnOpen('WBSCopy.aspx')"></td>
    <td><img id="iDocCopy" runat="server" class="btn" src="images/spacer_white.gif" alt="Documents Copy" title="Documents Copy" onclick="fnOpen('BuildDocDefaultStructure.aspx')"></td>
    <td><img id="iProjectCopy" runat="server" class="btn" src="images/spacer_white.gif" alt="Project Copy" title="Project Copy" onclick="fnOpen('ProjectCopy.aspx')"></td>
  </tr>
</table>
</form>
</body>
</html>
