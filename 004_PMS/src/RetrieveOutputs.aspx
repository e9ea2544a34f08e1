<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.RetrieveOutputs" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Deliverables</title>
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

var selRow = null;

function fnSelect(row) {
    if (selRow) selRow.className = "";
    row.className = "sel";
    selRow = row;
}

// The document tree on the left lists the project's documents of the chosen deliverable type.
function fnLoadTree() {
    var e = encodeURIComponent;
    getRef("ifrDocTree").src = "DocTree.aspx?oid=<%= TaskObjectId %>&cid=<%= TaskClassId %>" +
        "&CN=" + e("<%= Selected.ClassName %>") + "&LCN=" + e("<%= Selected.LinkClassName %>") +
        "&ID=" + e("<%= Selected.ID %>") + "&Name=" + e("<%= Selected.Name %>") +
        "&TCN=" + e("<%= Selected.TreeClassName %>");
}

// Adds a document to the task's list with weight 0; false when it is listed already.
function fnAddRow(oid, cid, v) {
    var tbl = getRef("tblOutputs");
    for (var i = 1; i < tbl.rows.length; i++)
        if (fnText(tbl.rows[i].cells[6]) == oid && fnText(tbl.rows[i].cells[7]) == cid) return false;
    var row = tbl.insertRow(-1);
    row.onclick = function () { fnSelect(this); };
    row.insertCell(-1).innerHTML = tbl.rows.length - 1;
    row.insertCell(-1).innerHTML = '<img src="images/treeimages/ctxmsc_cls.gif" border="0" align="absmiddle"> ';
    row.insertCell(-1).innerHTML = '<input type="text" size="4" value="0">';
    for (var j = 0; j < 3; j++) row.insertCell(-1);
    row.insertCell(-1).innerHTML = oid;
    row.insertCell(-1).innerHTML = cid;
    row.cells[6].style.display = "none";
    row.cells[7].style.display = "none";
    var c = [1, 3, 4, 5];  // doc no., revision, state, description
    for (j = 0; j < c.length; j++) row.cells[c[j]].appendChild(document.createTextNode(v[j] == null ? "" : v[j]));
    return true;
}

// The document chosen in the tree (hidSelected*, set by the tree page) joins the task's list.
function fnAdd() {
    var oid = getRef("hidSelectedObjectId").value, cid = getRef("hidSelectedClassId").value;
    if (oid == "" || oid == "0" || cid == getRef("hidFolderClassId").value) return;
    if (!fnAddRow(oid, cid, [getRef("hidSelectedName").value])) alert("<%= sAlertMsg6 %>");
}

// The document search: TaskLinkOutput hands back the checked documents through fnAddOutputs.
function fnSearch() {
    window.open("TaskLinkOutput.aspx?oid=<%= TaskObjectId %>&cid=<%= TaskClassId %>&nb=" + encodeURIComponent(fnText(getRef("lblPageNav"))),
        "TaskLinkOutput", "width=800,height=600,resizable=yes,scrollbars=yes");
}

// list: {ObjectId, ClassId, DocNo, Revision, State, Description} for each document.
function fnAddOutputs(list) {
    for (var i = 0; i < list.length; i++) {
        var d = list[i];
        if (!fnAddRow(String(d.ObjectId), String(d.ClassId), [d.DocNo, d.Revision, d.State, d.Description]))
            alert("<%= sAlertMsg6 %>");
    }
}

function fnRemove() {
    if (!selRow) return;
    selRow.parentNode.removeChild(selRow);
    selRow = null;
}

// The remaining documents and their weights (which must add up to 100) go to the hidden fields.
function fnSave() {
    var tbl = getRef("tblOutputs"), oids = [], cids = [], weights = [], sum = 0;
    for (var i = 1; i < tbl.rows.length; i++) {
        var w = tbl.rows[i].getElementsByTagName("input")[0].value.replace(/^\s+|\s+$/g, "");
        oids.push(fnText(tbl.rows[i].cells[6]));
        cids.push(fnText(tbl.rows[i].cells[7]));
        weights.push(w);
        sum += parseFloat(w) || 0;
    }
    if (oids.length > 0 && sum > 100) { alert("<%= sAlertMsg4 %>"); return false; }
    if (oids.length > 0 && sum < 100) { alert("<%= sAlertMsg5 %>"); return false; }
    getRef("hidObjectIds").value = oids.join(",");
    getRef("hidClassIds").value = cids.join(",");
    getRef("hidWeights").value = weights.join(",");
    return true;
}
</script>
</head>
<body onload="fnLoadTree()">
<form id="frmRetrieveOutputs" method="post" runat="server">
<input type="hidden" id="DocCurList" runat="server">
<input type="hidden" id="DocDelList" runat="server">
<input type="hidden" id="hidFolderClassId" runat="server">
<input type="hidden" id="hidObjectIds" runat="server">
<input type="hidden" id="hidClassIds" runat="server">
<input type="hidden" id="hidWeights" runat="server">
<input type="hidden" name="hidSelectedObjectId" id="hidSelectedObjectId" value="">
<input type="hidden" name="hidSelectedClassId" id="hidSelectedClassId" value="">
<input type="hidden" name="hidSelectedName" id="hidSelectedName" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblTask" runat="server"></asp:Label></td></tr>
  <tr><td><asp:DropDownList id="cboDeliverableGroup" runat="server" AutoPostBack="true"></asp:DropDownList></td></tr>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="4">
  <tr valign="top">
    <td width="35%"><iframe id="ifrDocTree" name="ifrDocTree" src="about:blank" width="100%" height="360" frameborder="1"></iframe></td>
    <td width="40" align="center"><input type="button" value="&gt;" title="Add" onclick="fnAdd()"></td>
    <td>
      <table id="tblOutputs" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th width="30">No.</th>
          <th><span id="lblTblHead1">Doc No.</span></th>
          <th width="60"><span id="lblTblHead2">Weight</span></th>
          <th><span id="lblTblHead3">Revision</span></th>
          <th><span id="lblTblHead4">State</span></th>
          <th><span id="lblTblHead5">Description</span></th>
        </tr>
        <asp:Repeater id="rptOutputs" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
          <td><img src="<%# DataBinder.Eval(Container.DataItem, "Icon") %>" border="0" align="absmiddle"> <%# DataBinder.Eval(Container.DataItem, "DocNo") %></td>
          <td><input type="text" size="4" value="<%# DataBinder.Eval(Container.DataItem, "Weight") %>"></td>
          <td><%# DataBinder.Eval(Container.DataItem, "Revision") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "State") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "Description") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ClassId") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
      </table>
      <a href="#" onclick="fnSearch(); return false;">Search</a> |
      <a href="#" onclick="fnRemove(); return false;">Remove</a>
    </td>
  </tr>
</table>

<asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton>
</form>
</body>
</html>
