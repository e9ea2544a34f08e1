<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.GageReport" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Gage R&amp;R Report</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// The report as shown goes to the hidden content field, which the Excel link posts.
function fnSetContent() {
    getRef("content").value = getRef("divContent").innerHTML;
}
</script>
</head>
<body>
<form id="frmGageReport" method="post" runat="server">
<input type="hidden" name="content" id="content" value="">
<asp:LinkButton id="lbnExportExcel" runat="server" OnClientClick="fnSetContent();">Excel</asp:LinkButton>

<div id="divContent">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td align="center"><b><asp:Label id="lblTitle" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th colspan="2"><asp:Label id="lblHead1" runat="server"></asp:Label></th>
    <th colspan="2"><asp:Label id="lblHead2" runat="server"></asp:Label></th>
    <th colspan="2">&nbsp;</th>
  </tr>
  <tr>
    <td><asp:Label id="lblHead3" runat="server"></asp:Label></td>
    <td><asp:Label id="lblPartNumber" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead4" runat="server"></asp:Label></td>
    <td><asp:Label id="lblGageNo" runat="server"></asp:Label></td>
    <th colspan="2"><asp:Label id="lblHead5" runat="server"></asp:Label></th>
  </tr>
  <tr>
    <td><asp:Label id="lblHead6" runat="server"></asp:Label></td>
    <td><asp:Label id="lblPartName" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead7" runat="server"></asp:Label></td>
    <td><asp:Label id="lblGageName" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead8" runat="server"></asp:Label></td>
    <td><asp:Label id="lblOper1" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblHead9" runat="server"></asp:Label></td>
    <td><asp:Label id="lblSpec" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead10" runat="server"></asp:Label></td>
    <td><asp:Label id="lblTolerance" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead11" runat="server"></asp:Label></td>
    <td><asp:Label id="lblOper2" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblHead12" runat="server"></asp:Label></td>
    <td><asp:Label id="lblCharacter" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead13" runat="server"></asp:Label></td>
    <td><asp:Label id="lblEtc" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead14" runat="server"></asp:Label></td>
    <td><asp:Label id="lblOper3" runat="server"></asp:Label></td>
  </tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr align="center">
    <th rowspan="2"><asp:Label id="lblGridHead1" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead2" runat="server"></asp:Label></th>
    <th colspan="10"><asp:Label id="lblGridHead3" runat="server"></asp:Label></th>
    <th rowspan="2" colspan="2"><asp:Label id="lblGridHead4" runat="server"></asp:Label></th>
  </tr>
  <tr align="center">
    <th>1</th><th>2</th><th>3</th><th>4</th><th>5</th><th>6</th><th>7</th><th>8</th><th>9</th><th>10</th>
  </tr>
  <asp:Label id="lblList" runat="server"></asp:Label>
  <asp:Label id="lblList2" runat="server"></asp:Label>
</table>
</div>

<iframe name="ifrTemp" id="ifrTemp" src="about:blank" width="0" height="0" frameborder="0" style="display:none;"></iframe>
</form>
</body>
</html>
