<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.Scheduling" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Plan Schedule</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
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

function fnIsDate(s) {
    return /^\d{4}-\d{1,2}-\d{1,2}$/.test(s) && !isNaN(new Date(s.replace(/-/g, "/")).getTime());
}

function fnDate(s) {
    return new Date(s.replace(/-/g, "/"));
}

// Row cells: 0 No, 1 name, 2 duration, 3 start, 4 end, 5 buttons, 6 ObjectId, 7 ClassId, 8 ParentId.
// A click selects the row and puts its values into the edit fields; the row selected before it
// is kept as ObjectId2/ClassId2 for the WBS code swap.
var selRow = null;

function fnSelectRow(no, oid, cid) {
    var row = getRef("row" + no);
    if (selRow && selRow != row) {
        selRow.className = "";
        getRef("ObjectId2").value = fnText(selRow.cells[6]);
        getRef("ClassId2").value = fnText(selRow.cells[7]);
    }
    row.className = "sel";
    selRow = row;
    getRef("ObjectId").value = oid;
    getRef("ClassId").value = cid;
    var name = fnText(row.cells[1]);
    if (no > 1) name = name.replace(/^[^:]*:\s*/, "");  // shown as "WBS code: name"
    getRef("txtTaskName").value = name;
    getRef("txtDuration").value = fnText(row.cells[2]);
    getRef("txtStartDate").value = fnText(row.cells[3]);
    getRef("txtEndDate").value = fnText(row.cells[4]);
    getRef("spnClassType").innerHTML = "";
}

// A task row: no children can be added under it.
function fnClick(no, oid, cid) {
    fnSelectRow(no, oid, cid);
}

// The schedule or a summary row: the types of child it can take are offered for "Add".
function fnClick2(no, oid, cid) {
    fnSelectRow(no, oid, cid);
    if (typeof GetClassTypeList == "function") {
        var el = GetClassTypeList(cid);
        if (el.options.length > 0) getRef("spnClassType").appendChild(el);
    }
}

function fnCheckInput() {
    var s = getRef("txtStartDate").value, e = getRef("txtEndDate").value;
    if (getRef("ObjectId").value == "") return false;
    if (getRef("txtTaskName").value.replace(/^\s+|\s+$/g, "") == "") { alert("<%= sAlertMsg4 %>"); return false; }
    if (!/^\d+(\.\d+)?$/.test(getRef("txtDuration").value)) { alert("<%= AlertMsgNumberOnly %>"); return false; }
    if (!fnIsDate(s) || !fnIsDate(e)) { alert("<%= sAlertMsg1 %>"); return false; }
    if (fnDate(e) < fnDate(s)) { alert("<%= sAlertMsg2 %>"); return false; }
    return true;
}

function fnSave() {
    return fnCheckInput();
}

// The new child goes under the selected row, with the type chosen in cboClassType.
function fnAdd() {
    if (!getRef("cboClassType")) return false;
    return fnCheckInput();
}

// The schedule itself (row 1) is not deleted here.
function fnDelete() {
    if (!selRow || selRow.id == "row1") return false;
    return confirm("<%= sAlertMsg5 %>");
}

// Swaps the WBS codes of the selected row and the row selected before it (same parent).
function fnSwap() {
    var oid2 = getRef("ObjectId2").value, tbl = getRef("tblSchedule");
    if (!selRow || oid2 == "" || oid2 == getRef("ObjectId").value) return false;
    for (var i = 1; i < tbl.rows.length; i++) {
        if (fnText(tbl.rows[i].cells[6]) == oid2)
            return fnText(tbl.rows[i].cells[8]) == fnText(selRow.cells[8]);
    }
    return false;
}

// Working-day duration and end date come from the hidden GetDuration frame (project calendar).
function fnCalcDuration() {
    var s = getRef("txtStartDate").value, e = getRef("txtEndDate").value, f = frames["ifrDuration"];
    if (fnIsDate(s) && fnIsDate(e) && f && f.fnGetDuration) f.fnGetDuration(getRef("hidProjectObjectId").value, s, e);
}

function fnCalcEndDate() {
    var s = getRef("txtStartDate").value, d = getRef("txtDuration").value, f = frames["ifrDuration"];
    if (fnIsDate(s) && /^\d+(\.\d+)?$/.test(d) && f && f.fnGetEndDate) f.fnGetEndDate(getRef("hidProjectObjectId").value, s, d);
}

// The row buttons open the selected row's pages. A button's click runs before its row's click,
// so the page opens once the row is selected.
function fnOpen(page) {
    setTimeout(function () {
        var oid = getRef("ObjectId").value;
        if (oid == "") return;
        window.open(page + "?oid=" + oid + "&cid=" + getRef("ClassId").value + "&nb=" + encodeURIComponent(fnText(getRef("lblPageNav"))),
            "_blank", "width=860,height=640,resizable=yes,scrollbars=yes");
    }, 0);
}

function fnWeightSetting() { fnOpen("SetWeight.aspx"); }
function fnLinkOutput() { fnOpen("RetrieveOutputs.aspx"); }
function fnPrecedence() { fnOpen("SetPrecedence.aspx"); }
function fnAssignEngineer() { fnOpen("AssignEngineer.aspx"); }
function fnLinkSubProject() { fnOpen("SubProject.aspx"); }

function fnReOpen() {
    location.replace(location.href);
}

// Called by SetPrecedence with the tasks whose dates moved: [ObjectId, duration, start, end].
function fnUpdateTasks(arr) {
    var tbl = getRef("tblSchedule");
    for (var k = 0; k < arr.length; k++) {
        for (var i = 1; i < tbl.rows.length; i++) {
            var c = tbl.rows[i].cells;
            if (fnText(c[6]) == String(arr[k][0])) {
                c[2].innerHTML = arr[k][1];
                c[3].innerHTML = arr[k][2];
                c[4].innerHTML = arr[k][3];
            }
        }
    }
}
</script>
</head>
<body>
<form id="frmScheduling" method="post" runat="server">
<input type="hidden" id="hidTaskClassId" runat="server">
<input type="hidden" id="hidProjectObjectId" runat="server">
<input type="hidden" name="ObjectId" id="ObjectId" value="">
<input type="hidden" name="ClassId" id="ClassId" value="">
<input type="hidden" name="ObjectId2" id="ObjectId2" value="">
<input type="hidden" name="ClassId2" id="ClassId2" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblProjectName" runat="server"></asp:Label> &nbsp; (<asp:Label id="lblStartDate" runat="server"></asp:Label> ~ <asp:Label id="lblDueDate" runat="server"></asp:Label>)</td></tr>
</table>

<table id="tblSchedule" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th width="40"><span id="lblTblHead1">No.</span></th>
    <th><span id="lblTblHead2">Task Name</span></th>
    <th width="70"><span id="lblTblHead3">Duration</span></th>
    <th width="100"><span id="lblTblHead4">Plan Start Date</span></th>
    <th width="100"><span id="lblTblHead5">Plan End Date</span></th>
    <th>&nbsp;</th>
  </tr>
  <asp:Repeater id="rptSchedule" runat="server">
    <ItemTemplate>
  <tr id="row<%# DataBinder.Eval(Container.DataItem, "No") %>"<%# DataBinder.Eval(Container.DataItem, "onclick") %>>
    <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td style="padding-left:<%# DataBinder.Eval(Container.DataItem, "lvl") %>px;"><%# DataBinder.Eval(Container.DataItem, "name") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Duration") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "StartDate") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "DueDate") %></td>
    <td nowrap><%# DataBinder.Eval(Container.DataItem, "button") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ClassId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ParentId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "preDuration") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "preStartDate") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "preDueDate") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table border="0" cellspacing="0" cellpadding="3">
  <tr>
    <td>Task Name</td>
    <td><input type="text" name="txtTaskName" id="txtTaskName" size="40"></td>
    <td><asp:Label id="lblTaskDuration" runat="server"></asp:Label></td>
    <td><input type="text" name="txtDuration" id="txtDuration" size="5" onchange="fnCalcEndDate()"></td>
    <td><input type="text" name="txtStartDate" id="txtStartDate" size="10" onchange="fnCalcEndDate()"> ~
        <input type="text" name="txtEndDate" id="txtEndDate" size="10" onchange="fnCalcDuration()"></td>
    <td><span id="spnClassType"></span></td>
  </tr>
</table>
<asp:LinkButton id="lbnSave" runat="server" OnClientClick="return fnSave();">Save</asp:LinkButton> |
<asp:LinkButton id="lbnAddOk" runat="server" OnClientClick="return fnAdd();">Add</asp:LinkButton> |
<asp:LinkButton id="lbnDelete" runat="server" OnClientClick="return fnDelete();">Delete</asp:LinkButton> |
<asp:LinkButton id="lbnTest" runat="server" OnClientClick="return fnSwap();">Swap WBS Code</asp:LinkButton>
<iframe name="ifrDuration" src="GetDuration.aspx" style="display:none;"></iframe>
</form>
</body>
</html>
