<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.DelParticipant" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Delete Project Participants</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// The window that opened this dialog.
function fnCaller() {
    return window.dialogArguments || window.opener || (window.parent != window ? window.parent : null);
}

// OK: the participant's row idx leaves the caller's table tbl, and the page posts to delete
// the participant's task rows.
function fnOk(tbl, idx) {
    try {
        var w = fnCaller(), t = (w.document || w).getElementById(tbl);
        if (t) t.deleteRow(idx);
    } catch (e) {
    }
    window.returnValue = true;
    return true;
}

function fnCancel(tbl, idx) {
    window.returnValue = false;
    window.close();
    return false;
}
</script>
</head>
<body>
<form id="frmDelParticipant" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblUser" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblWarnning1" runat="server"></asp:Label></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th><asp:Label id="lblTblHead1" runat="server"></asp:Label></th>
    <th><asp:Label id="lblTblHead2" runat="server"></asp:Label></th>
    <th><asp:Label id="lblTblHead3" runat="server"></asp:Label></th>
    <th><asp:Label id="lblTblHead4" runat="server"></asp:Label></th>
    <th><asp:Label id="lblTblHead5" runat="server"></asp:Label></th>
  </tr>
  <asp:Repeater id="rptTask" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_TASK_CODE") %></td>
    <td><img src="<%# DataBinder.Eval(Container.DataItem, "ICON") %>" border="0" align="absmiddle"> <%# DataBinder.Eval(Container.DataItem, "SON_TASK_NAME") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "PARTICIPANT_RATE") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_TASK_ID") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_CLASS_ID") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblTotal" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblWarnning2" runat="server"></asp:Label></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:ImageButton id="btnOk" runat="server" ImageUrl="images/btn_ok.gif" AlternateText="OK"></asp:ImageButton></td>
    <td><asp:ImageButton id="btnCancel" runat="server" ImageUrl="images/btn_cancel.gif" AlternateText="Cancel"></asp:ImageButton></td>
  </tr>
</table>
</form>
</body>
</html>
