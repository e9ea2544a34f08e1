<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.FMEAReport" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>FMEA</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

function fnText(cell) {
    var s = cell.innerText;
    if (s == null) s = cell.textContent;
    return s.replace(/^\s+|\s+$/g, "");
}

function fnSelectByText(id, text) {
    var lst = getRef(id);
    lst.selectedIndex = 0;
    for (var i = 0; i < lst.options.length; i++) {
        if (lst.options[i].text == text) {
            lst.selectedIndex = i;
            break;
        }
    }
}

function fnIsEmpty(id) {
    return getRef(id).value.replace(/\s/g, "") == "";
}

// Element row double-clicked: it becomes the selected element and its values go to the edit fields.
function fnClickItem(row) {
    var cells = row.cells;
    getRef("ClassId").value = fnText(cells[0]);
    getRef("ObjectId").value = fnText(cells[1]);
    getRef("ElementPartObjectId").value = "";
    getRef("txtFunction").value = fnText(cells[4]);
    fnSelectByText("lstFailureMode", fnText(cells[5]));
    fnSelectByText("lstFailureEffect", fnText(cells[6]));
    fnSelectByText("lstSev", fnText(cells[7]));
    getRef("txtClass").value = fnText(cells[8]);
    fnSelectByText("lstFailureCause", fnText(cells[9]));
    fnSelectByText("lstOccur", fnText(cells[10]));
    getRef("txtCurrentControls").value = fnText(cells[11]);
    getRef("txtCurrentControls2").value = fnText(cells[12]);
    fnSelectByText("lstDetec", fnText(cells[13]));
    getRef("txtRPN").value = fnText(cells[14]);
    getRef("txtRecomAction").value = fnText(cells[15]);
    getRef("txtResponsibility").value = fnText(cells[16]);
    getRef("txtTargetComDate").value = fnText(cells[17]);
    getRef("txtActionsTaken").value = fnText(cells[18]);
    fnSelectByText("lstResultSev", fnText(cells[19]));
    fnSelectByText("lstResultOcc", fnText(cells[20]));
    fnSelectByText("lstResultDet", fnText(cells[21]));
    getRef("txtResultRPN").value = fnText(cells[22]);
}

function fnCheckElement(update) {
    if (update && getRef("ObjectId").value == "") return false;
    if (fnIsEmpty("txtFunction")) {
        alert("<%= AlertMsg3 %>");
        return false;
    }
    if (getRef("lstSev").value == "") {
        alert("<%= AlertMsg8 %>");
        return false;
    }
    if (getRef("lstOccur").value == "") {
        alert("<%= AlertMsg9 %>");
        return false;
    }
    if (getRef("lstDetec").value == "") {
        alert("<%= AlertMsg10 %>");
        return false;
    }
    if (!/^\s*\d*\s*$/.test(getRef("txtRPN").value) || !/^\s*\d*\s*$/.test(getRef("txtResultRPN").value)) {
        alert("<%= AlertMsgNumberOnly %>");
        return false;
    }
    return true;
}

function fnSaveHead() {
    if (fnIsEmpty("txtProductionTargetDate")) {
        alert("<%= AlertMsg5 %>");
        return false;
    }
    if (fnIsEmpty("txtDateToFinish")) {
        alert("<%= AlertMsg6 %>");
        return false;
    }
    if (fnIsEmpty("txtResponsibleTeam") || fnIsEmpty("txtCoreTeam")) {
        alert("<%= AlertMsgAll %>");
        return false;
    }
    getRef("txtFMEANo").value = fnText(getRef("lblFMEANo"));
    return true;
}
</script>
</head>
<body>
<form id="frmFMEAReport" method="post" runat="server">
<input type="hidden" name="ClassId" id="ClassId" value="">
<input type="hidden" name="ObjectId" id="ObjectId" value="">
<input type="hidden" name="ElementPartObjectId" id="ElementPartObjectId" value="">
<input type="hidden" name="txtFMEANo" id="txtFMEANo" value="">
<input type="hidden" name="hidCarModel" id="hidCarModel" value="">
<input type="hidden" name="hidPartNo" id="hidPartNo" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <td><span id="lblHead1">FMEA NO</span></td>
    <td><asp:Label id="lblFMEANo" runat="server"></asp:Label></td>
    <td><span id="lblHead2">Car Model</span></td>
    <td><input type="text" id="txtCarModel" runat="server"/></td>
    <td><span id="lblHead3">Responsible Team*</span></td>
    <td><input type="text" id="txtResponsibleTeam" runat="server"/></td>
  </tr>
  <tr>
    <td><span id="lblHead4">Production Target Date*</span></td>
    <td><input type="text" id="txtProductionTargetDate" runat="server"/></td>
    <td><span id="lblHead5">Date To Finish*</span></td>
    <td><input type="text" id="txtDateToFinish" runat="server"/></td>
    <td><span id="lblHead6">Part No.</span></td>
    <td><input type="text" id="txtPartNo" runat="server"/></td>
  </tr>
  <tr>
    <td><span id="lblHead7">Core Team*</span></td>
    <td><input type="text" id="txtCoreTeam" runat="server"/></td>
    <td><span id="lblHead8">Part Name</span></td>
    <td><input type="text" id="txtPartName" runat="server"/></td>
    <td colspan="2"><asp:ImageButton id="btnSaveHead" runat="server" AlternateText="Save"></asp:ImageButton></td>
  </tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th rowspan="2">No</th>
    <th rowspan="2"><span id="lblGridHead1">Item</span></th>
    <th rowspan="2"><span id="lblGridHead2">Function*</span></th>
    <th rowspan="2"><span id="lblGridHead3">Potential Failure Mode*</span></th>
    <th rowspan="2"><span id="lblGridHead4">Potential Effect(S) Of Failure*</span></th>
    <th rowspan="2"><span id="lblGridHead5">Sev*</span></th>
    <th rowspan="2"><span id="lblGridHead6">Class*</span></th>
    <th rowspan="2"><span id="lblGridHead7">Potential Cause(S)/Mechanism(S) Of Failure*</span></th>
    <th rowspan="2"><span id="lblGridHead8">Occur*</span></th>
    <th colspan="2"><span id="lblGridHead9">Current Controls</span></th>
    <th rowspan="2"><span id="lblGridHead10">Detec*</span></th>
    <th rowspan="2"><span id="lblGridHead11">R.P.N.</span></th>
    <th rowspan="2"><span id="lblGridHead12">Recommended Action*</span></th>
    <th rowspan="2"><span id="lblGridHead13">Responsibility*</span></th>
    <th rowspan="2"><span id="lblGridHead14">Target Completion Date*</span></th>
    <th colspan="5"><span id="lblGridHead15">Action Results*</span></th>
  </tr>
  <tr>
    <th><span id="lblGridHead21">Prevention*</span></th>
    <th><span id="lblGridHead22">Detection*</span></th>
    <th><span id="lblGridHead16">Actions Taken*</span></th>
    <th><span id="lblGridHead17">Sev*</span></th>
    <th><span id="lblGridHead18">Occ*</span></th>
    <th><span id="lblGridHead19">Det*</span></th>
    <th><span id="lblGridHead20">R.P.N.</span></th>
  </tr>
  <asp:Repeater id="rptFMEAElements" runat="server">
    <ItemTemplate>
  <tr ondblclick="fnClickItem(this)">
    <td style="display:none;"><%# Eval("ClassId") %></td>
    <td style="display:none;"><%# Eval("ObjectId") %></td>
    <td><%# Eval("No") %></td>
    <td><%# Eval("Item") %></td>
    <td><%# Eval("Function") %></td>
    <td><%# Eval("FailureMode") %></td>
    <td><%# Eval("EffectOfFailure") %></td>
    <td><%# Eval("Sev") %></td>
    <td><%# Eval("Class") %></td>
    <td><%# Eval("Cause") %></td>
    <td><%# Eval("Occur") %></td>
    <td><%# Eval("CurrentControls") %></td>
    <td><%# Eval("CurrentControls2") %></td>
    <td><%# Eval("Detec") %></td>
    <td><%# Eval("RPN") %></td>
    <td><%# Eval("RecomAction") %></td>
    <td><%# Eval("Responsiblity") %></td>
    <td><%# Eval("TargetComDate") %></td>
    <td><%# Eval("ActionsTaken") %></td>
    <td><%# Eval("ResultSev") %></td>
    <td><%# Eval("ResultOcc") %></td>
    <td><%# Eval("ResultDet") %></td>
    <td><%# Eval("ResultRPN") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
  <tr>
    <td>&nbsp;</td>
    <td>&nbsp;</td>
    <td><input type="text" name="txtFunction" id="txtFunction"></td>
    <td><select name="lstFailureMode" id="lstFailureMode"><option value=""></option><% if (TextFailureMode != null) for (int i = 0; i < TextFailureMode.Length; i++) { %><option value="<%= ValueFailureMode[i] %>"><%= TextFailureMode[i] %></option><% } %></select></td>
    <td><select name="lstFailureEffect" id="lstFailureEffect"><option value=""></option><% if (TextFailureEffect != null) for (int i = 0; i < TextFailureEffect.Length; i++) { %><option value="<%= ValueFailureEffect[i] %>"><%= TextFailureEffect[i] %></option><% } %></select></td>
    <td><select name="lstSev" id="lstSev"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><input type="text" name="txtClass" id="txtClass" size="4"></td>
    <td><select name="lstFailureCause" id="lstFailureCause"><option value=""></option><% if (TextFailureCause != null) for (int i = 0; i < TextFailureCause.Length; i++) { %><option value="<%= ValueFailureCause[i] %>"><%= TextFailureCause[i] %></option><% } %></select></td>
    <td><select name="lstOccur" id="lstOccur"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><input type="text" name="txtCurrentControls" id="txtCurrentControls"></td>
    <td><input type="text" name="txtCurrentControls2" id="txtCurrentControls2"></td>
    <td><select name="lstDetec" id="lstDetec"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><input type="text" name="txtRPN" id="txtRPN" size="4"></td>
    <td><input type="text" name="txtRecomAction" id="txtRecomAction"></td>
    <td><input type="text" name="txtResponsibility" id="txtResponsibility"></td>
    <td><input type="text" name="txtTargetComDate" id="txtTargetComDate" size="10"></td>
    <td><input type="text" name="txtActionsTaken" id="txtActionsTaken"></td>
    <td><select name="lstResultSev" id="lstResultSev"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><select name="lstResultOcc" id="lstResultOcc"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><select name="lstResultDet" id="lstResultDet"><option value=""></option><option value="1">1</option><option value="2">2</option><option value="3">3</option><option value="4">4</option><option value="5">5</option><option value="6">6</option><option value="7">7</option><option value="8">8</option><option value="9">9</option><option value="10">10</option></select></td>
    <td><input type="text" name="txtResultRPN" id="txtResultRPN" size="4"></td>
  </tr>
</table>
<asp:Label id="lblLastMsg" runat="server"></asp:Label>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:LinkButton id="lbnInsert" runat="server" OnClientClick="return fnCheckElement(false);">Add</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnUpdate" runat="server" OnClientClick="return fnCheckElement(true);">Update</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnDelete" runat="server">Delete</asp:LinkButton></td>
  </tr>
</table>
<asp:CheckBox id="chkUpdate" runat="server" Visible="False"></asp:CheckBox>
<asp:CheckBox id="chkCopy" runat="server" Visible="False"></asp:CheckBox>
</form>
</body>
</html>
