<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.ControlPlanCopy" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Control Plan Copy</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

function fnSetChecked(name, checked) {
    var boxes = document.getElementsByName(name);
    for (var i = 0; i < boxes.length; i++) {
        boxes[i].checked = checked;
        if (name.indexOf("Item") == 0) fnSetChecked("Element" + boxes[i].value, checked);
    }
}

// A ticked element or item ticks its item and header, since only what lies under a ticked parent is
// copied; an unticked header or item unticks what lies under it.
function fnClick(kind) {
    var evt = window.event;
    var box = evt ? (evt.srcElement || evt.target) : null;
    if (box == null) return;
    if (box.checked) {
        if (kind == "E") {
            var item = getRef("Item" + box.getAttribute("poid"));
            if (item != null) {
                item.checked = true;
                box = item;
                kind = "T";
            }
        }
        if (kind == "T") {
            var head = getRef("Head" + box.getAttribute("poid"));
            if (head != null) head.checked = true;
        }
    } else {
        if (kind == "H") fnSetChecked("Item" + box.value, false);
        if (kind == "T") fnSetChecked("Element" + box.value, false);
    }
}

function fnStart() {
    var heads = document.getElementsByName("Head");
    var ticked = false;
    for (var i = 0; i < heads.length; i++) {
        if (heads[i].checked) ticked = true;
    }
    if (!ticked) {
        alert("<%= sAlertMsg2 %>");
        return false;
    }
    if (!confirm("<%= sAlertMsg1 %>")) return false;
    getRef("lblMsg").innerHTML = "<%= ProgressMsg %>";
    return true;
}

function fnCancel() {
    window.close();
    return false;
}
</script>
</head>
<body>
<form id="frmControlPlanCopy" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th colspan="2"><asp:Label id="lblSourceProject" runat="server"></asp:Label></th>
    <th colspan="2"><asp:Label id="lblTargetProject" runat="server"></asp:Label></th>
  </tr>
  <tr>
    <td><asp:Label id="lblProjectGroup" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboSourceGroup" runat="server" AutoPostBack="True"></asp:DropDownList></td>
    <td><asp:Label id="lblProjectID" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDestProjectID" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblProject" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboSourceProject" runat="server" AutoPostBack="True"></asp:DropDownList></td>
    <td><asp:Label id="lblProjectName" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDestProjectName" runat="server"></asp:Label></td>
  </tr>
</table>

<p><b><asp:Label id="lblList" runat="server"></asp:Label></b></p>
<asp:Table id="tblControlPlan" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>

<p><asp:Label id="lblMsg" runat="server"></asp:Label></p>
<asp:ImageButton id="btnStart" runat="server" AlternateText="Start"></asp:ImageButton>
<asp:ImageButton id="btnCancel" runat="server" AlternateText="Cancel"></asp:ImageButton>
</form>
</body>
</html>
