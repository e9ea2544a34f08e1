<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.ControlPlan" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Control Plan</title>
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

function fnIsNumber(s) {
    return /^-?\d+$/.test(s);
}

// Item row double-clicked: it becomes the selected object and its values go to the item fields.
function fnClickItem(objectId, classId) {
    var cells = getRef("TR_" + objectId).cells;
    getRef("ClassId").value = classId;
    getRef("ObjectId").value = objectId;
    getRef("ParentId").value = "";
    getRef("txtProcessNo").value = fnText(cells[2]);
    fnSelectByText("lstProcessFlow", fnText(cells[3]));
    getRef("txtProcessName").value = fnText(cells[4]);
    getRef("txtFacilities").value = fnText(cells[5]);
}

// Element row double-clicked: it becomes the selected object, its item the parent, and its values go
// to the element fields.
function fnClickElement(itemId, objectId, classId) {
    var cells = getRef("TR_" + itemId + "-" + objectId).cells;
    getRef("ClassId").value = classId;
    getRef("ObjectId").value = objectId;
    getRef("ParentId").value = itemId;
    getRef("txtElementNo").value = fnText(cells[2]);
    fnSelectByText("lstCharateristics", fnText(cells[3]));
    getRef("txtSpecial").value = fnText(cells[4]);
    getRef("txtSpecification").value = fnText(cells[5]);
    getRef("txtEvaluation").value = fnText(cells[6]);
    getRef("txtFrequency").value = fnText(cells[7]);
    getRef("txtControlMethod").value = fnText(cells[8]);
    fnSelectByText("lstResponsible", fnText(cells[9]));
    getRef("txtReactionPlan").value = fnText(cells[10]);
    getRef("txtRemarks").value = fnText(cells[11]);
}

// Add button of an item: a new element will go under that item.
function fnAddElement(itemId) {
    getRef("ClassId").value = "";
    getRef("ObjectId").value = "";
    getRef("ParentId").value = itemId;
    var names = ["txtElementNo", "txtSpecial", "txtSpecification", "txtEvaluation", "txtFrequency",
                 "txtControlMethod", "txtReactionPlan", "txtRemarks"];
    for (var i = 0; i < names.length; i++) getRef(names[i]).value = "";
    getRef("lstCharateristics").selectedIndex = 0;
    getRef("lstResponsible").selectedIndex = 0;
    getRef("txtElementNo").focus();
}

function fnCheckItem(update) {
    if (update && (getRef("ObjectId").value == "" || getRef("ParentId").value != "")) return false;
    if (getRef("txtProcessNo").value.replace(/\s/g, "") == "") {
        alert("<%= AlertMsg2 %>");
        return false;
    }
    if (getRef("txtProcessName").value.replace(/\s/g, "") == "") {
        alert("<%= AlertMsg3 %>");
        return false;
    }
    return true;
}

function fnCheckElement(update) {
    if (getRef("ParentId").value == "") return false;
    if (update && getRef("ObjectId").value == "") return false;
    var no = getRef("txtElementNo").value.replace(/\s/g, "");
    if (no == "") {
        alert("<%= AlertMsg9 %>");
        return false;
    }
    if (!fnIsNumber(no)) {
        alert("<%= AlertMsgNumberOnly %>");
        return false;
    }
    return true;
}

function fnSaveHead() {
    if (getRef("txtCarModel").value.replace(/\s/g, "") == "") {
        alert("<%= AlertMsg12 %>");
        return false;
    }
    if (getRef("txtPartNo").value.replace(/\s/g, "") == "") {
        alert("<%= AlertMsg11 %>");
        return false;
    }
    if (getRef("txtCoreTeam").value.replace(/\s/g, "") == "") {
        alert("<%= AlertMsg13 %>");
        return false;
    }
    if (getRef("lstSupplierCode").value == "") {
        alert("<%= AlertMsg14 %>");
        return false;
    }
    return true;
}
</script>
</head>
<body>
<form id="frmControlPlan" method="post" runat="server">
<input type="hidden" name="ClassId" id="ClassId" value="">
<input type="hidden" name="ObjectId" id="ObjectId" value="">
<input type="hidden" name="ParentId" id="ParentId" value="">
<input type="hidden" name="hidCarModel" id="hidCarModel" value="">
<input type="hidden" name="hidPartNo" id="hidPartNo" value="">

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <td><span id="lblHead1">Stage</span></td>
    <td><asp:DropDownList id="lstStage" runat="server"></asp:DropDownList></td>
    <td><span id="lblHead2">Car Model*</span></td>
    <td><input type="text" id="txtCarModel" runat="server"/></td>
    <td><span id="lblHead3">Customer Engineering Approval/Date</span></td>
    <td><input type="text" id="txtCusEngAppr" runat="server"/></td>
  </tr>
  <tr>
    <td><span id="lblHead4">Part No.*</span></td>
    <td><input type="text" id="txtPartNo" runat="server"/></td>
    <td><span id="lblHead5">Core Team*</span></td>
    <td><input type="text" id="txtCoreTeam" runat="server"/></td>
    <td><span id="lblHead6">Customer Quality Approval/Date</span></td>
    <td><input type="text" id="txtCusQualityAppr" runat="server"/></td>
  </tr>
  <tr>
    <td><span id="lblHead7">Part Name</span></td>
    <td><input type="text" id="txtPartName" runat="server"/></td>
    <td><span id="lblHead8">Supplier Code*</span></td>
    <td><asp:DropDownList id="lstSupplierCode" runat="server"></asp:DropDownList></td>
    <td><span id="lblHead9">Other Approval/Date</span></td>
    <td><input type="text" id="txtOtherAppr" runat="server"/></td>
  </tr>
</table>
<asp:ImageButton id="btnSaveHead" runat="server" AlternateText="Save"></asp:ImageButton>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th rowspan="2"><span id="lblGridHead1">Part/Process Number*</span></th>
    <th rowspan="2"><span id="lblGridHead2">Process Flow</span></th>
    <th rowspan="2"><span id="lblGridHead3">Process Name/Operation Description*</span></th>
    <th rowspan="2"><span id="lblGridHead4">Machine,Device,Jig,Tools For Mfg.</span></th>
    <th rowspan="2"><span id="lblGridHead5">No</span></th>
    <th rowspan="2"><span id="lblGridHead6">Characteristics</span></th>
    <th rowspan="2"><span id="lblGridHead7">Special Characteristics</span></th>
    <th colspan="4"><span id="lblGridHead8">Methods</span></th>
    <th rowspan="2"><span id="lblGridHead9">Responsible</span></th>
    <th rowspan="2"><span id="lblGridHead10">Reaction Plan</span></th>
    <th rowspan="2"><span id="lblGridHead11">Remarks</span></th>
  </tr>
  <tr>
    <th><span id="lblGridHead12">Product/Process Specification/Tolerance</span></th>
    <th><span id="lblGridHead13">Evaluation Measurement Technique</span></th>
    <th><span id="lblGridHead14">Freq.</span></th>
    <th><span id="lblGridHead15">Control Method</span></th>
  </tr>
  <asp:Label id="lblList" runat="server"></asp:Label>
  <tr>
    <td><input type="text" name="txtProcessNo" id="txtProcessNo" size="6"></td>
    <td><select name="lstProcessFlow" id="lstProcessFlow"><option value="-1"></option><% if (ProcessFlowName != null) for (int i = 0; i < ProcessFlowName.Length; i++) { %><option value="<%= ProcessFlowObjectId[i] %>"><%= ProcessFlowName[i] %></option><% } %></select></td>
    <td><input type="text" name="txtProcessName" id="txtProcessName"></td>
    <td><input type="text" name="txtFacilities" id="txtFacilities"></td>
    <td><input type="text" name="txtElementNo" id="txtElementNo" size="4"></td>
    <td><select name="lstCharateristics" id="lstCharateristics"><option value="-1">Product</option><option value="1">Process</option></select></td>
    <td><input type="text" name="txtSpecial" id="txtSpecial" size="6"></td>
    <td><input type="text" name="txtSpecification" id="txtSpecification"></td>
    <td><input type="text" name="txtEvaluation" id="txtEvaluation"></td>
    <td><input type="text" name="txtFrequency" id="txtFrequency" size="6"></td>
    <td><input type="text" name="txtControlMethod" id="txtControlMethod"></td>
    <td><select name="lstResponsible" id="lstResponsible"><option value="-1">Production</option><option value="1">QA</option></select></td>
    <td><input type="text" name="txtReactionPlan" id="txtReactionPlan"></td>
    <td><input type="text" name="txtRemarks" id="txtRemarks"></td>
  </tr>
</table>
<asp:Repeater id="rptControlPlan" runat="server"></asp:Repeater>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:LinkButton id="lbnInsert" runat="server" OnClientClick="return fnCheckItem(false);">Add Item</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnUpdate" runat="server" OnClientClick="return fnCheckItem(true);">Update Item</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnInsertElement" runat="server" OnClientClick="return fnCheckElement(false);">Add Element</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnUpdateElement" runat="server" OnClientClick="return fnCheckElement(true);">Update Element</asp:LinkButton></td>
    <td><asp:LinkButton id="lbnDelete" runat="server">Delete</asp:LinkButton></td>
  </tr>
</table>
</form>
</body>
</html>
