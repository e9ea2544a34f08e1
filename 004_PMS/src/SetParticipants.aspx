<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SetParticipants" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Participants Management</title>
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

// Row cells: 0-6 as the headings, 7 OBJECT_ID, 8 TASKNUM, 9 DELETED.
var sel = {};
var tables = [["PM", "tblPM", "Project Manager"], ["PL", "tblPL", "Project Leader"], ["Part", "tblPart", "PMS Engineer"]];
// User search modes: 1, 2, 6 add to the PM, PL and participant tables; 4, 5, 7 pick the
// replacement for the PM, PL or engineer selected there.
var addTable = { 1: 0, 2: 1, 6: 2 };
var replaceButton = { 4: "btnReplacePM", 5: "btnReplacePL", 7: "btnReplaceEng" };

function fnSelect(row) {
    var t = row.parentNode;
    while (t.tagName != "TABLE") t = t.parentNode;
    if (sel[t.id]) sel[t.id].className = "";
    row.className = "sel";
    sel[t.id] = row;
}

function fnSelected(tblId) {
    var row = sel[tblId];
    return (row && row.parentNode) ? row : null;
}

function fnIds(tblId) {
    var tbl = getRef(tblId), ids = [];
    for (var i = 1; i < tbl.rows.length; i++) ids.push(fnText(tbl.rows[i].cells[7]));
    return ids;
}

function fnHas(list, id) {
    for (var i = 0; i < list.length; i++) if (list[i] == id) return true;
    return false;
}

function fnFindUser(mode) {
    window.open("User_Search.aspx?AddMode=" + mode + "&nb=" + encodeURIComponent(fnText(getRef("lblPageNav"))),
        "UserSearch", "width=800,height=600,resizable=yes,scrollbars=yes");
}

// Called by the user search (top.opener.fnAddUsers) with the chosen users, each as
// {OBJECT_ID, LOGIN, USER_NAME, USER_TITLE, USER_DIVISION, CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2, ...};
// a newly added member has no tasks in the project yet.
function fnAddUsers(mode, users) {
    if (replaceButton[mode]) {
        if (users.length > 0) {
            getRef("hidToReplace").value = users[0].OBJECT_ID;
            getRef(replaceButton[mode]).click();
        }
        return;
    }
    var t = tables[addTable[mode]];
    if (!t) return;
    var tbl = getRef(t[1]);
    for (var k = 0; k < users.length; k++) {
        var u = users[k], id = String(u.OBJECT_ID);
        if (fnHas(fnIds(t[1]), id)) continue;
        for (var j = 0; j < tables.length; j++) {
            var other = getRef(tables[j][1]);
            for (var i = other.rows.length - 1; i > 0; i--)
                if (fnText(other.rows[i].cells[7]) == id) other.deleteRow(i);
        }
        var row = tbl.insertRow(-1);
        row.onclick = function () { fnSelect(this); };
        var v = [u.LOGIN, u.USER_NAME, u.USER_TITLE, u.USER_DIVISION, t[2], u.CN_SKILL_CATEGORY1, u.CN_SKILL_CATEGORY2,
                 id, "0", "False"];
        for (var c = 0; c < v.length; c++) {
            var cell = row.insertCell(-1);
            cell.appendChild(document.createTextNode(v[c] == null ? "" : v[c]));
            if (c > 6) cell.style.display = "none";
        }
    }
}

// One cannot remove oneself. A member who still has tasks in the project goes through
// DelParticipant, which removes the row here when confirmed.
function fnRemove(tblId) {
    var row = fnSelected(tblId);
    if (!row) return;
    var id = fnText(row.cells[7]);
    if (id == getRef("hidUserId").value) { alert("<%= AlertMsg10 %>"); return; }
    if ((parseInt(fnText(row.cells[8]), 10) || 0) > 0) {
        window.open("DelParticipant.aspx?uid=" + id + "&ProjectObjectId=" + getRef("hidProjectObjectId").value +
            "&tblName=" + tblId + "&idx=" + row.rowIndex + "&nb=" + encodeURIComponent(fnText(getRef("lblPageNav"))),
            "DelParticipant", "width=700,height=500,resizable=yes,scrollbars=yes");
        return;
    }
    row.parentNode.removeChild(row);
}

// Members added since loading go to the Cur lists, members gone to the Del lists (",id,id").
function fnSave() {
    for (var j = 0; j < tables.length; j++) {
        var p = tables[j][0], cur = fnIds(tables[j][1]), ori = getRef(p + "OriList").value.split(","), add = [], del = [];
        for (var i = 0; i < cur.length; i++) if (!fnHas(ori, cur[i])) add.push(cur[i]);
        for (i = 0; i < ori.length; i++) if (ori[i] != "" && !fnHas(cur, ori[i])) del.push(ori[i]);
        getRef(p + "CurList").value = "," + add.join(",");
        getRef(p + "DelList").value = "," + del.join(",");
    }
    return true;
}

// Replace: the member selected in the table (hidSelected) is replaced by a user picked in the
// user search (hidToReplace); the page posts once both are known.
function fnReplace(tblId, mode) {
    var row = fnSelected(tblId);
    if (!row) return false;
    getRef("hidSelected").value = fnText(row.cells[7]);
    if (getRef("hidToReplace").value != "") return true;
    fnFindUser(mode);
    return false;
}

function fnReplacePM() { return fnReplace("tblPM", 4); }
function fnReplacePL() { return fnReplace("tblPL", 5); }
function fnReplaceEng() { return fnReplace("tblPart", 7); }
</script>
</head>
<body>
<form id="frmSetParticipants" method="post" runat="server">
<input type="hidden" id="PMOriList" runat="server">
<input type="hidden" id="PMCurList" runat="server">
<input type="hidden" id="PMDelList" runat="server">
<input type="hidden" id="PLOriList" runat="server">
<input type="hidden" id="PLCurList" runat="server">
<input type="hidden" id="PLDelList" runat="server">
<input type="hidden" id="PartOriList" runat="server">
<input type="hidden" id="PartCurList" runat="server">
<input type="hidden" id="PartDelList" runat="server">
<input type="hidden" id="hidUserId" runat="server">
<input type="hidden" id="hidProjectObjectId" runat="server">
<input type="hidden" name="hidSelected" id="hidSelected" value="">
<input type="hidden" name="hidToReplace" id="hidToReplace" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>
<br>
<b><asp:Label id="lblProjectManager" runat="server"></asp:Label></b>
<table id="tblPM" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblTblPMHead1">Logon ID</span></th>
          <th><span id="lblTblPMHead2">Name</span></th>
          <th><span id="lblTblPMHead3">Title</span></th>
          <th><span id="lblTblPMHead4">Division</span></th>
          <th><span id="lblTblPMHead5">Role</span></th>
          <th><span id="lblTblPMHead6">Skill Group</span></th>
          <th><span id="lblTblPMHead7">Skill</span></th>
        </tr>
        <asp:Repeater id="rptPM" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><%# DataBinder.Eval(Container.DataItem, "LOGIN") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_NAME") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_TITLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_DIVISION") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "ROLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY1") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY2") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "OBJECT_ID") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "TASKNUM") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "DELETED") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
</table>
<a href="#" onclick="fnFindUser(1); return false;">Add</a> |
<a href="#" onclick="fnRemove('tblPM'); return false;">Remove</a> |
<asp:ImageButton id="btnReplacePM" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Replace" ImageAlign="AbsMiddle"></asp:ImageButton>
<br><br>
<b><asp:Label id="lblProjectLeader" runat="server"></asp:Label></b>
<table id="tblPL" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblTblPLHead1">Logon ID</span></th>
          <th><span id="lblTblPLHead2">Name</span></th>
          <th><span id="lblTblPLHead3">Title</span></th>
          <th><span id="lblTblPLHead4">Division</span></th>
          <th><span id="lblTblPLHead5">Role</span></th>
          <th><span id="lblTblPLHead6">Skill Group</span></th>
          <th><span id="lblTblPLHead7">Skill</span></th>
        </tr>
        <asp:Repeater id="rptPL" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><%# DataBinder.Eval(Container.DataItem, "LOGIN") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_NAME") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_TITLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_DIVISION") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "ROLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY1") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY2") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "OBJECT_ID") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "TASKNUM") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "DELETED") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
</table>
<a href="#" onclick="fnFindUser(2); return false;">Add</a> |
<a href="#" onclick="fnRemove('tblPL'); return false;">Remove</a> |
<asp:ImageButton id="btnReplacePL" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Replace" ImageAlign="AbsMiddle"></asp:ImageButton>
<br><br>
<b><asp:Label id="lblParticipants" runat="server"></asp:Label></b>
<table id="tblPart" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblTblPartHead1">Logon ID</span></th>
          <th><span id="lblTblPartHead2">Name</span></th>
          <th><span id="lblTblPartHead3">Title</span></th>
          <th><span id="lblTblPartHead4">Division</span></th>
          <th><span id="lblTblPartHead5">Role</span></th>
          <th><span id="lblTblPartHead6">Skill Group</span></th>
          <th><span id="lblTblPartHead7">Skill</span></th>
        </tr>
        <asp:Repeater id="rptParticipants" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><%# DataBinder.Eval(Container.DataItem, "LOGIN") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_NAME") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_TITLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "USER_DIVISION") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "ROLE") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY1") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY2") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "OBJECT_ID") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "TASKNUM") %></td>
          <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "DELETED") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
</table>
<a href="#" onclick="fnFindUser(6); return false;">Add</a> |
<a href="#" onclick="fnRemove('tblPart'); return false;">Remove</a> |
<asp:ImageButton id="btnReplaceEng" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Replace" ImageAlign="AbsMiddle"></asp:ImageButton>
<br><br>
<asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton>
</form>
</body>
</html>
