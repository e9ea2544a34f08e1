<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.GanttBar4" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Schedule Report</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
.trigger { cursor: pointer; }
.branch { display: none; }
#divTip { position: absolute; display: none; white-space: pre; border: 1px solid #808080; background: #ffffe1; padding: 2px; font-size: 8pt; font-family: Arial; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// A summary task's sub-tasks sit in a span with id "B" + WBS code, hidden at first.
function showBranch(id) {
    var b = getRef(id);
    if (b) b.style.display = (b.style.display == "block") ? "none" : "block";
}

// Its folder picture (id "folder" + WBS code) shows whether the branch is open.
function swapFolder(id) {
    var img = getRef(id);
    if (img) img.src = (img.src.indexOf("closed.gif") >= 0) ? "./images/open.gif" : "./images/closed.gif";
}

// The task's issue comment, shown beside the mouse.
function ShowTip(text) {
    var tip = getRef("divTip"), e = window.event;
    if (tip.textContent !== undefined) tip.textContent = text; else tip.innerText = text;
    if (e) {
        tip.style.left = ((e.pageX || e.clientX + document.body.scrollLeft) + 12) + "px";
        tip.style.top = ((e.pageY || e.clientY + document.body.scrollTop) + 12) + "px";
    }
    tip.style.display = "block";
}

function HideTip() {
    getRef("divTip").style.display = "none";
}
</script>
</head>
<body>
<form id="frmGanttBar4" method="post" runat="server">
<div id="divTip"></div>
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" cellspacing="0" cellpadding="0" border="1" style="font-size:8pt;font-family:Arial;border-collapse:collapse;">
  <asp:Literal id="LiteralHeader" runat="server"></asp:Literal>
</table>
<div><asp:Literal id="LiteralBar" runat="server"></asp:Literal></div>
</form>
</body>
</html>
