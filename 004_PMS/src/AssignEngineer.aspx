<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.AssignEngineer" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Assign Engineer</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
tr.sel { background: #c0d8f0; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// 0 when the page failed to load the participants: nothing may be saved then.
var flag = <%= flag %>;
var selP = null, selE = null;

function fnText(cell) {
    var s = cell.innerText;
    if (s == null) s = cell.textContent;
    return s.replace(/^\s+|\s+$/g, "");
}

// A click on a row selects it in its own table.
function fnSelect(row) {
    var t = row.parentNode;
    while (t.tagName != "TABLE") t = t.parentNode;
    var eng = (t.id == "tblOperators");
    var old = eng ? selE : selP;
    if (old) old.className = "";
    row.className = "sel";
    if (eng) selE = row; else selP = row;
}

// The selected participant becomes a responsible engineer with the ratio still free.
function fnAddEngineer() {
    if (!selP) return;
    var tbl = getRef("tblOperators"), id = fnText(selP.cells[5]), sum = 0;
    for (var i = 1; i < tbl.rows.length; i++) {
        if (fnText(tbl.rows[i].cells[5]) == id) return;
        sum += parseInt(fnText(tbl.rows[i].cells[4]), 10) || 0;
    }
    var row = tbl.insertRow(-1);
    row.onclick = function () { fnSelect(this); };
    row.insertCell(-1).innerHTML = '<input type="radio" name="rdoLead" value="' + id + '">' + selP.cells[0].innerHTML;
    for (var j = 1; j < 4; j++) row.insertCell(-1).innerHTML = selP.cells[j].innerHTML;
    row.insertCell(-1).innerHTML = Math.max(0, 100 - sum);
    row.insertCell(-1).innerHTML = id;
}

function fnUserInfo() {
    if (!selP) return;
    var head = getRef("tblParticipants").rows[0], s = "";
    for (var j = 0; j < 4; j++) s += fnText(head.cells[j]) + " : " + fnText(selP.cells[j]) + "\n";
    alert(s);
}

// Changeratio.aspx checks the value against this table (window.dialogArguments).
function fnChangeRatio() {
    if (!selE) return;
    var cell = selE.cells[4], v;
    if (window.showModalDialog)
        v = window.showModalDialog("Changeratio.aspx?idx=" + selE.rowIndex, getRef("tblOperators"), "dialogWidth:360px;dialogHeight:220px");
    else
        v = parseInt(prompt(fnText(getRef("lblRatio")) + " (1 ~ 100)", fnText(cell)), 10);
    if (v >= 1 && v <= 100) cell.innerHTML = v;
}

function fnEqualize() {
    var tbl = getRef("tblOperators"), n = tbl.rows.length - 1;
    for (var i = 1; i <= n; i++)
        tbl.rows[i].cells[4].innerHTML = Math.floor(100 / n) + (i == 1 ? 100 % n : 0);
}

function fnRemove() {
    if (!selE) return;
    selE.parentNode.removeChild(selE);
    selE = null;
}

// Engineers, ratios (same order) and the lead go to the hidden fields; the save goes ahead
// only with a lead and ratios that add up to 100.
function fnSave() {
    if (flag == 0) return false;
    var tbl = getRef("tblOperators"), ids = [], ratios = [], lead = "", sum = 0;
    for (var i = 1; i < tbl.rows.length; i++) {
        var row = tbl.rows[i], r = parseInt(fnText(row.cells[4]), 10) || 0, rd = row.getElementsByTagName("input")[0];
        ids.push(fnText(row.cells[5]));
        ratios.push(r);
        sum += r;
        if (rd && rd.checked) lead = fnText(row.cells[5]);
    }
    if (ids.length > 0) {
        if (lead == "") { alert("<%= sAlertMsg1 %>"); return false; }
        if (sum > 100) { alert("<%= sAlertMsg2 %>"); return false; }
        if (sum < 100) { alert("<%= sAlertMsg3 %>"); return false; }
    }
    getRef("hidObjectID").value = ids.join(",");
    getRef("hidRatio").value = ratios.join(",");
    getRef("hidCheckbox").value = lead;
    return true;
}
</script>
</head>
<body>
<form id="frmAssignEngineer" method="post" runat="server">
<input type="hidden" name="hidObjectID" id="hidObjectID" value="">
<input type="hidden" name="hidRatio" id="hidRatio" value="">
<input type="hidden" name="hidCheckbox" id="hidCheckbox" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblTask" runat="server"></asp:Label></td></tr>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="4">
  <tr valign="top">
    <td width="50%">
      <b><asp:Label id="lblLeftPaneTitle" runat="server"></asp:Label></b>
      <table id="tblParticipants" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblLoginP">Login</span></th>
          <th><span id="lblNameP">Name</span></th>
          <th><span id="lblTitleP">Title</span></th>
          <th><span id="lblDeptP">Dept</span></th>
          <th><span id="lblAuthorityP">Authority</span></th>
          <th><span id="lblObjectP">Object ID</span></th>
        </tr>
        <asp:Repeater id="rptParticipants" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><%# DataBinder.Eval(Container.DataItem, "Login") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "KoreanName") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "UserTitle") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "UserDivision") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "UserRole") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
      </table>
      <a href="#" onclick="fnAddEngineer(); return false;"><span id="lblCMenuPart1"></span></a> |
      <a href="#" onclick="fnUserInfo(); return false;"><span id="lblCMenuPart2"></span></a>
    </td>
    <td width="50%">
      <b><asp:Label id="lblRightPaneTitle" runat="server"></asp:Label></b>
      <table id="tblOperators" width="100%" border="1" cellspacing="0" cellpadding="2">
        <tr>
          <th><span id="lblLogin">Login</span></th>
          <th><span id="lblName">Name</span></th>
          <th><span id="lblTitle">Title</span></th>
          <th><span id="lblDept">Dept</span></th>
          <th><span id="lblRatio">Ratio</span></th>
          <th><span id="lblObject">Object ID</span></th>
        </tr>
        <asp:Repeater id="rptOperators" runat="server">
          <ItemTemplate>
        <tr onclick="fnSelect(this)">
          <td><input type="radio" name="rdoLead" value="<%# DataBinder.Eval(Container.DataItem, "RelUserId") %>"<%# DataBinder.Eval(Container.DataItem, "BChecked") %>><%# DataBinder.Eval(Container.DataItem, "Login") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "KoreanName") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "UserTitle") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "UserDivision") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "PRate") %></td>
          <td><%# DataBinder.Eval(Container.DataItem, "RelUserId") %></td>
        </tr>
          </ItemTemplate>
        </asp:Repeater>
      </table>
      <a href="#" onclick="fnChangeRatio(); return false;"><span id="lblCMenuEng1"></span></a> |
      <a href="#" onclick="fnEqualize(); return false;"><span id="lblCMenuEng2"></span></a> |
      <a href="#" onclick="fnRemove(); return false;"><span id="lblCMenuEng3"></span></a>
    </td>
  </tr>
</table>

<p><asp:Label id="lblComment" runat="server"></asp:Label></p>
<asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save"></asp:ImageButton>
</form>
</body>
</html>
