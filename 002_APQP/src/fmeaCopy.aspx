<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.FMEACopy" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>FMEA Copy</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Headers are named DFMEAHead/PFMEAHead; the elements of header n are named DFMEAElement<n>/PFMEAElement<n>.
// A ticked element ticks its header, since only the elements of a ticked header are copied; an
// unticked header unticks its elements.
function fnClick(kind) {
    var evt = window.event;
    var box = evt ? (evt.srcElement || evt.target) : null;
    if (box == null) return;
    var prefix = kind.charAt(0) == "D" ? "DFMEA" : "PFMEA";
    if (kind.charAt(1) == "E") {
        if (box.checked) {
            var head = getRef(prefix + "Head" + box.name.substring((prefix + "Element").length));
            if (head != null) head.checked = true;
        }
    } else if (!box.checked) {
        var boxes = document.getElementsByName(prefix + "Element" + box.value);
        for (var i = 0; i < boxes.length; i++) boxes[i].checked = false;
    }
}

function fnStart() {
    var heads = document.getElementsByName("DFMEAHead");
    var ticked = false;
    for (var i = 0; i < heads.length; i++) {
        if (heads[i].checked) ticked = true;
    }
    heads = document.getElementsByName("PFMEAHead");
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
<form id="frmFMEACopy" method="post" runat="server">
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

<p><b><asp:Label id="lblListDFMEA" runat="server"></asp:Label></b></p>
<asp:Table id="tblDFMEA" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>

<p><b><asp:Label id="lblListPFMEA" runat="server"></asp:Label></b></p>
<asp:Table id="tblPFMEA" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<asp:Label id="Label1" runat="server"></asp:Label>

<p><asp:Label id="lblMsg" runat="server"></asp:Label></p>
<asp:ImageButton id="btnStart" runat="server" AlternateText="Start"></asp:ImageButton>
<asp:ImageButton id="btnCancel" runat="server" AlternateText="Cancel"></asp:ImageButton>
</form>
</body>
</html>
