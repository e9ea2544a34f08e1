<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.Tasks" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Task Infomation</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}
</script>
</head>
<body>
<form id="frmTasks" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblUser" runat="server"></asp:Label></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th><span id="lblTblHead1"></span></th>
    <th><span id="lblTblHead2"></span></th>
    <th><span id="lblTblHead3"></span></th>
    <th><span id="lblTblHead4"></span></th>
    <th><span id="lblTblHead5"></span></th>
    <th><span id="lblTblHead6"></span></th>
    <th><span id="lblTblHead7"></span></th>
    <th><span id="lblTblHead8"></span></th>
    <th><span id="lblTblHead9"></span></th>
    <th><span id="lblTblHead10"></span></th>
    <th><span id="lblTblHead11"></span></th>
    <th><span id="lblTblHead12"></span></th>
  </tr>
  <asp:Repeater id="rptTasks" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_TASK_CODE") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "PAR_TASK_NAME") %></td>
    <td><img src="<%# DataBinder.Eval(Container.DataItem, "ICON") %>" border="0" align="absmiddle"> <%# DataBinder.Eval(Container.DataItem, "SON_TASK_NAME") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "PARTICIPANT_RATE") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_PLAN_START") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_PLAN_END") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "SON_TERM") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_RESULT_START") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_RESULT_END") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "SON_PROGRESS") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_TASK_ID") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "SON_CLASS_ID") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblTotal" runat="server"></asp:Label></td></tr>
</table>
</form>
</body>
</html>
