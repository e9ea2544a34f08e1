<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.WBSOrderChange" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Change WBS Code</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
tr.sel { background: #c0d8f0; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

var selRow = null;

function fnText(cell) {
    var s = cell.innerText;
    if (s == null) s = cell.textContent;
    return s.replace(/^\s+|\s+$/g, "");
}

function fnSelect(row) {
    if (selRow) selRow.className = "";
    row.className = "sel";
    selRow = row;
}

// The new codes follow the rows' order on screen: 01, 02, ... 09, 10, ...
function fnRenumber() {
    var tbl = getRef("tblSchedules");
    for (var i = 1; i < tbl.rows.length; i++)
        tbl.rows[i].cells[0].innerHTML = (i < 10 ? "0" : "") + i;
}

// Moves the selected row one place up (-1) or down (+1).
function fnMove(step) {
    if (!selRow) return;
    var tbody = selRow.parentNode, idx = selRow.rowIndex, tbl = getRef("tblSchedules");
    if (step < 0 && idx > 1) tbody.insertBefore(selRow, tbl.rows[idx - 1]);
    if (step > 0 && idx < tbl.rows.length - 1) tbody.insertBefore(tbl.rows[idx + 1], selRow);
    fnRenumber();
}

// The children go to the server in the new order.
function fnSave() {
    var tbl = getRef("tblSchedules"), cids = [], oids = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        cids.push(fnText(tbl.rows[i].cells[3]));
        oids.push(fnText(tbl.rows[i].cells[4]));
    }
    getRef("ClassIds").value = cids.join(",");
    getRef("ObjectIds").value = oids.join(",");
    return true;
}
</script>
</head>
<body>
<form id="frmWBSOrderChange" method="post" runat="server">
<input type="hidden" name="ClassIds" id="ClassIds" value="">
<input type="hidden" name="ObjectIds" id="ObjectIds" value="">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table id="tblSchedules" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th width="80"><span id="lblGridHead1">New Code</span></th>
    <th width="120"><span id="lblGridHead2">Old Code</span></th>
    <th><span id="lblGridHead3">Name</span></th>
  </tr>
  <asp:Repeater id="rptSchedules" runat="server">
    <ItemTemplate>
  <tr onclick="fnSelect(this)">
    <td><%# DataBinder.Eval(Container.DataItem, "NewCode") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "OldCode") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Name") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ClassId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><a href="#" onclick="fnMove(-1); return false;">Up</a> | <a href="#" onclick="fnMove(1); return false;">Down</a></td>
    <td><asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton></td>
  </tr>
</table>
</form>
</body>
</html>
