<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserPortalInfo" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>User Tasks</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
.tabLeftOn, .tabRightOn, .mnuon { background: #c0d8f0; }
.mnuon { font-weight: bold; }
.head, .td3 { background: #dde6f0; font-weight: bold; }
.udtoff { border: 0; background: transparent; width: 80px; }
.udton { border: 1px solid #808080; background: #ffffff; width: 80px; }
#divTip { position: absolute; display: none; white-space: pre; border: 1px solid #808080; background: #ffffe1; padding: 2px; font-size: 8pt; font-family: Arial; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Row j of the task list: the inputs ratio<j>, asdate<j>, aedate<j>; its last two cells hold the
// task's object id and class id.
function fnRow(j) {
    var el = getRef("ratio" + j);
    while (el.tagName != "TR") el = el.parentNode;
    return el;
}

function fnEdit(j, on) {
    var show = on ? "" : "none", cls = on ? "udton" : "udtoff";
    getRef("btnSave" + j).style.display = show;
    getRef("btnCancel" + j).style.display = show;
    getRef("sCal" + j).style.display = show;
    getRef("eCal" + j).style.display = show;
    getRef("ratio" + j).className = cls;
}

function fnEventRow() {
    var e = window.event, el = e ? (e.target || e.srcElement) : null;
    while (el && el.tagName != "TR") el = el.parentNode;
    return el;
}

function fnRowIndex(row) {
    var inp = row ? row.getElementsByTagName("input") : [];
    for (var i = 0; i < inp.length; i++)
        if (inp[i].id.indexOf("ratio") == 0) return inp[i].id.substring(5);
    return null;
}

// A click on a task row opens its progress and actual dates for editing.
function fnClickEdit() {
    var j = fnRowIndex(fnEventRow());
    if (j != null) fnEdit(j, true);
}

// A double click shows the task's attributes.
function fnShowAttrib() {
    var row = fnEventRow();
    if (fnRowIndex(row) == null) return;
    var c = row.cells, n = c.length;
    window.open("TaskAttrib.aspx?oid=" + c[n - 2].innerHTML + "&cid=" + c[n - 1].innerHTML, "wTaskAttrib",
                "width=800,height=600,resizable=yes,scrollbars=yes");
}

function fnGotoProfile(name, cid, oid) {
    window.open("/WebEditor/Views/Object/?MODE=so&OID=" + oid + "&CID=" + cid, name);
}

function fnCancel(j) {
    var ids = ["ratio", "asdate", "aedate"];
    for (var i = 0; i < ids.length; i++) getRef(ids[i] + j).value = getRef(ids[i] + j).defaultValue;
    fnEdit(j, false);
}

function fnProgressChange(j) {
    var r = getRef("ratio" + j), v = r.value.replace(/\s/g, "");
    if (!/^\d+$/.test(v) || parseInt(v, 10) > 100) {
        alert("<%= sAlertMsg1 %>");
        r.value = r.defaultValue;
    }
}

function fnTrim(s) {
    return s.replace(/^\s+|\s+$/g, "");
}

// yyyy-MM-dd strings compare as dates.
function fnCheckDate(j) {
    var s = fnTrim(getRef("asdate" + j).value), e = fnTrim(getRef("aedate" + j).value);
    if (s != "" && e != "" && e < s) {
        alert("<%= sAlertMsg2 %>");
        return false;
    }
    return true;
}

// fnSetDate('asdate<j>') opens the date picker for that field; the picker calls fnSetDate with
// the chosen yyyy-MM-dd date.
var dateField = null;
function fnSetDate(s) {
    if (getRef(s)) {
        dateField = s;
        window.open("DatePicker.aspx", "wDatePicker", "width=260,height=240,resizable=yes");
    } else if (dateField) {
        getRef(dateField).value = s;
        fnCheckDate(dateField.replace(/\D/g, ""));
    }
}

// The row's values go to the posted fields, then lbnSubmit saves them.
function fnSave(j) {
    if (!fnCheckDate(j)) return;
    var c = fnRow(j).cells, n = c.length;
    getRef("ObjectId").value = fnTrim(c[n - 2].innerHTML);
    getRef("ClassId").value = fnTrim(c[n - 1].innerHTML);
    getRef("newRatio").value = getRef("ratio" + j).value;
    getRef("newAsDate").value = fnTrim(getRef("asdate" + j).value);
    getRef("newAeDate").value = fnTrim(getRef("aedate" + j).value);
    __doPostBack("lbnSubmit", "");
}

// strNumber is set by the page's startup script.
function fnSetCount() {
    if (typeof strNumber != "undefined") getRef("lblCount").innerHTML = strNumber;
}

function ShowTip(text) {
    var tip = getRef("divTip"), e = window.event;
    if (tip.textContent !== undefined) tip.textContent = text; else tip.innerText = text;
    if (e) {
        tip.style.left = ((e.pageX || e.clientX + document.body.scrollLeft) + 12) + "px";
        tip.style.top = ((e.pageY || e.clientY + document.body.scrollTop) + 12) + "px";
    }
    tip.style.display = "block";
}

function HideTip() {
    getRef("divTip").style.display = "none";
}
</script>
</head>
<body>
<form id="frmUserPortalInfo" method="post" runat="server">
<div id="divTip"></div>
<input type="hidden" name="ObjectId" id="ObjectId" value="">
<input type="hidden" name="ClassId" id="ClassId" value="">
<input type="hidden" name="newRatio" id="newRatio" value="">
<input type="hidden" name="newAsDate" id="newAsDate" value="">
<input type="hidden" name="newAeDate" id="newAeDate" value="">
<asp:LinkButton id="lbnSubmit" runat="server" style="display:none"></asp:LinkButton>

<asp:Table id="tblOption" runat="server" Width="100%" CellSpacing="0" CellPadding="0"></asp:Table>
<asp:Table id="tblList" runat="server" Width="100%" BorderWidth="1" CellSpacing="0" CellPadding="2" GridLines="Both"></asp:Table>
<p><span id="lblCount"></span></p>
</form>
</body>
</html>
