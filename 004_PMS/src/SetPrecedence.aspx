<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SetPrecedence" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Precedence Task</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
tr.sel { background: #c0d8f0; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

function fnText(cell) {
    var s = cell.innerText;
    if (s == null) s = cell.textContent;
    return s.replace(/^\s+|\s+$/g, "");
}

// Row cells: 0 WBS code, 1 task name, 2 relation (FS, FF, SS, SF), 3 ObjectId.
var selRow = null;

function fnSelect(row) {
    if (selRow) selRow.className = "";
    row.className = "sel";
    selRow = row;
}

// The WBS tree on the left shows the task's schedule; a click there sets hidSelected*.
function fnLoadTree() {
    getRef("ifrWBS").src = "WBS.aspx" + location.search;
}

// The task chosen in the tree becomes a predecessor with the relation chosen in selRelation.
function fnAdd() {
    var oid = getRef("hidSelectedObjectId").value, tbl = getRef("tblTask");
    if (oid == "" || oid == "0") return;
    if (oid == getRef("hidObjectId").value) { alert("<%= AlertMsg2 %>"); return; }
    if (getRef("hidSelectedClassId").value != getRef("hidTaskClassId").value) { alert("<%= AlertMsg4 %>"); return; }
    for (var i = 1; i < tbl.rows.length; i++)
        if (fnText(tbl.rows[i].cells[3]) == oid) { alert("<%= AlertMsg3 %>"); return; }
    var name = getRef("hidSelectedName").value, p = name.indexOf(" ");  // "WBS code name"
    var v = [p < 0 ? "" : name.substring(0, p), p < 0 ? name : name.substring(p + 1), getRef("selRelation").value, oid];
    var row = tbl.insertRow(-1);
    row.onclick = function () { fnSelect(this); };
    for (var c = 0; c < v.length; c++) row.insertCell(-1).appendChild(document.createTextNode(v[c]));
    row.cells[0].insertBefore(document.createElement("img"), row.cells[0].firstChild).src = "images/treeimages/task.gif";
    row.cells[3].style.display = "none";
}

function fnChangeRelation() {
    if (selRow && selRow.parentNode) selRow.cells[2].innerHTML = getRef("selRelation").value;
}

function fnRemove() {
    if (selRow && selRow.parentNode) selRow.parentNode.removeChild(selRow);
    selRow = null;
}

function fnSave() {
    var tbl = getRef("tblTask"), oids = [], rels = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        oids.push(fnText(tbl.rows[i].cells[3]));
        rels.push(fnText(tbl.rows[i].cells[2]));
    }
    getRef("hidObjectIds").value = oids.join(",");
    getRef("hidRelations").value = rels.join(",");
    return true;
}

// After a save: the tasks whose dates moved ([ObjectId, duration, start, end]) go to the
// schedule page that opened this one.
function fnUnload(arr) {
    var w = window.dialogArguments || window.opener;
    try {
        if (w && w.fnUpdateTasks) w.fnUpdateTasks(arr);
    } catch (e) {
    }
}
</script>
</head>
<body onload="fnLoadTree()">
<form id="frmSetPrecedence" method="post" runat="server">
<input type="hidden" id="hidObjectId" runat="server">
<input type="hidden" id="hidTaskClassId" runat="server">
<input type="hidden" name="hidObjectIds" id="hidObjectIds" value="">
<input type="hidden" name="hidRelations" id="hidRelations" value="">
<input type="hidden" name="hidSelectedObjectId" id="hidSelectedObjectId" value="">
<input type="hidden" name="hidSelectedClassId" id="hidSelectedClassId" value="">
<input type="hidden" name="hidSelectedName" id="hidSelectedName" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblTask" runat="server"></asp:Label></td></tr>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="4">
  <tr valign="top">
    <td width="40%">
      <b><asp:Label id="lblLeftPanelTitle" runat="server"></asp:Label></b><br>
      <iframe id="ifrWBS" name="ifrWBS" src="about:blank" width="100%" height="360" frameborder="1"></iframe>
    </td>
    <td width="60" align="center">
      <select id="selRelation">
        <option value="FS">FS</option>
        <option value="FF">FF</option>
        <option value="SS">SS</option>
        <option value="SF">SF</option>
      </select><br><br>
      <input type="button" value="&gt;" title="Add" onclick="fnAdd()">
    </td>
    <td>
      <b><asp:Label id="lblRightPanelTitle" runat="server"></asp:Label></b>
      <table id="tblTask" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblTblHead1">WBS Code</span></th>
          <th><span id="lblTblHead2">Task Name</span></th>
          <th><span id="lblTblHead3">Precedence Info</span></th>
        </tr>
        <asp:Repeater id="rptTask" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><img src="<%# DataBinder.Eval(Container.DataItem, "Icon") %>" border="0" align="absmiddle"><%# DataBinder.Eval(Container.DataItem, "WBSCode") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CnPmsName") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CnRelation") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
      </table>
      <a href="#" onclick="fnChangeRelation(); return false;"><span id="CMenu1">Change Relation</span></a> |
      <a href="#" onclick="fnRemove(); return false;"><span id="CMenu2">Remove</span></a>
    </td>
  </tr>
</table>

<asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton>
</form>
</body>
</html>
