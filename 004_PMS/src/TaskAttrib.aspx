<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.TaskAttrib" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Task Attribute</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
.headInfo, .headTab3, .headTab4, .headTab5 { background: #dde6f0; font-weight: bold; }
tr.sel { background: #c0d8f0; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

var selRow = null;

// A click on a row marks it.
function fnClick2() {
    var e = window.event, el = e ? (e.target || e.srcElement) : null;
    while (el && el.tagName != "TR") el = el.parentNode;
    if (!el) return;
    if (selRow) selRow.className = "";
    el.className = "sel";
    selRow = el;
}

// A double click opens the object's page in a window of its own.
function fnLinkURL(name, oid, cid) {
    window.open("/WebEditor/Views/Object/?MODE=so&OID=" + oid + "&CID=" + cid, name);
}
</script>
</head>
<body>
<form id="frmTaskAttrib" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><asp:Label id="lblPageNav" runat="server"></asp:Label></td>
    <td align="right"><asp:Label id="lblDate" runat="server"></asp:Label></td>
  </tr>
  <tr><td colspan="2"><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<h4><asp:Label id="lblMenuInfo" runat="server"></asp:Label></h4>
<b><asp:Label id="lblTaskInfomation" runat="server"></asp:Label></b>
<asp:Table id="tblMsg" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<p><asp:Label id="lblMsg" runat="server"></asp:Label></p>

<h4><asp:Label id="lblMenuWBS" runat="server"></asp:Label></h4>
<asp:TreeView id="TreeView1" runat="server"></asp:TreeView>

<h4><asp:Label id="lblMenuCharger" runat="server"></asp:Label></h4>
<asp:Table id="tblOperator" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>

<h4><asp:Label id="lblMenuPrec" runat="server"></asp:Label></h4>
<asp:Table id="tblPrecedence" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>

<h4><asp:Label id="lblDeliver" runat="server"></asp:Label></h4>
<asp:Table id="tblDeliver" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<h4><asp:Label id="lblDeliver1" runat="server"></asp:Label></h4>
<asp:Table id="tblDeliver1" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<h4><asp:Label id="lblDeliver2" runat="server"></asp:Label></h4>
<asp:Table id="tblDeliver2" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<h4><asp:Label id="lblDeliver3" runat="server"></asp:Label></h4>
<asp:Table id="tblDeliver3" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<h4><asp:Label id="lblDeliver4" runat="server"></asp:Label></h4>
<asp:Table id="tblDeliver4" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>

<h4><asp:Label id="lblPLComment" runat="server"></asp:Label></h4>
<asp:TextBox id="txtCommentPL" runat="server" TextMode="MultiLine" Rows="4" Width="100%" ReadOnly="true"></asp:TextBox>

<h4><asp:Label id="lblIssues" runat="server"></asp:Label></h4>
<asp:TextBox id="txtCommentIssue" runat="server" TextMode="MultiLine" Rows="4" Width="100%" ReadOnly="true"></asp:TextBox>
</form>
</body>
</html>
