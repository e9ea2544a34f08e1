<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SubProject" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Retrieve Sub Projects</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// "objectId|classId" of linked sub-projects removed from the list.
var del = [];

// The search page (same oid, cid, nb) hands the chosen schedule to fnAddSubProject.
function fnAddLink() {
    window.open("tasklinksubproject.aspx" + location.search, "wTaskLinkSubProject",
                "width=800,height=600,resizable=yes,scrollbars=yes");
}

function fnAddSubProject(list) {
    var tbl = getRef("tblOutputs");
    for (var k = 0; k < list.length; k++) {
        var s = list[k], key = s.ObjectId + "|" + s.ClassId, found = false;
        for (var i = 1; i < tbl.rows.length; i++)
            if (tbl.rows[i].getElementsByTagName("input")[0].value == key) found = true;
        if (found) continue;
        for (var d = del.length - 1; d >= 0; d--) if (del[d] == key) del.splice(d, 1);
        var row = tbl.insertRow(-1), vals = [tbl.rows.length - 1, s.DocNo, s.Duration, s.Cost, s.Progress, s.Description, s.Revision, s.Project];
        var chk = document.createElement("input");
        chk.type = "checkbox";
        chk.value = key;
        row.insertCell(-1).appendChild(chk);
        for (var j = 0; j < vals.length; j++) row.insertCell(-1).appendChild(document.createTextNode(vals[j]));
        row.insertCell(-1).innerHTML = '<input type="text" size="4" value="100">';
    }
}

// Checked rows leave the list; those linked before are unlinked on save.
function fnRemove() {
    var tbl = getRef("tblOutputs");
    for (var i = tbl.rows.length - 1; i > 0; i--) {
        var chk = tbl.rows[i].getElementsByTagName("input")[0];
        if (!chk.checked) continue;
        if (tbl.rows[i].className == "ori") del.push(chk.value);
        tbl.deleteRow(i);
    }
}

// The code drops the first character of each list, hence the leading comma.
function fnSave() {
    var tbl = getRef("tblOutputs"), cur = [], w = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        var inp = tbl.rows[i].getElementsByTagName("input");
        cur.push(inp[0].value);
        w.push(inp[1].value.replace(/\s/g, ""));
    }
    getRef("DocCurList").value = "," + cur.join(",");
    getRef("WeightList").value = "," + w.join(",");
    getRef("DocDelList").value = "," + del.join(",");
    return true;
}

function fnResize() {
    var f = getRef("ifrTemp");
    if (f) f.style.height = Math.max(150, document.body.clientHeight - f.offsetTop - 10) + "px";
}
</script>
</head>
<body>
<form id="frmSubProject" method="post" runat="server">
<input type="hidden" id="DocCurList" runat="server">
<input type="hidden" id="DocDelList" runat="server">
<input type="hidden" id="WeightList" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblLinkOutputs" runat="server"></asp:Label></td></tr>
</table>

<table id="tblOutputs" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th></th>
    <th>No</th>
    <th><span id="lblTblHead1"></span></th>
    <th><span id="lblTblHead2"></span></th>
    <th><span id="lblTblHead3"></span></th>
    <th><span id="lblTblHead4"></span></th>
    <th><span id="lblTblHead5"></span></th>
    <th><span id="lblTblHead6"></span></th>
    <th><span id="lblTblHead7"></span></th>
    <th>Weight</th>
  </tr>
  <asp:Repeater id="rptOutputs" runat="server">
    <ItemTemplate>
  <tr class="ori">
    <td><input type="checkbox" value="<%# DataBinder.Eval(Container.DataItem, "ObjectId") %>|<%# DataBinder.Eval(Container.DataItem, "ClassId") %>"></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "DocNo") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Duration") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Cost") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Progress") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Description") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Revision") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Project") %></td>
    <td><input type="text" size="4" value="100"></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
<a href="#" onclick="fnAddLink(); return false;">Add</a> |
<a href="#" onclick="fnRemove(); return false;">Remove</a>

<table border="0" cellspacing="0" cellpadding="4">
  <tr><td><asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton></td></tr>
</table>

<iframe id="ifrTemp" name="ifrTemp" src="about:blank" width="100%" height="300" frameborder="0"></iframe>
</form>
</body>
</html>
