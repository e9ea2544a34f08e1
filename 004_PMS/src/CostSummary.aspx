<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.CostSummary" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Review Cost</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}
</script>
</head>
<body>
<form id="frmCostSummary" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><b><asp:Label id="lblOutput" runat="server"></asp:Label></b> &nbsp; <a href="SaveCostExcel.aspx" target="_blank">Excel</a></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th width="60"><span id="lblTblHead1">No.</span></th>
    <th><span id="lblTblHead2">Task Name</span></th>
    <th width="120"><span id="lblTblHead3">Budget</span></th>
    <th width="120"><span id="lblTblHead4">Real cost</span></th>
  </tr>
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td nowrap><%# DataBinder.Eval(Container.DataItem, "Task Name") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Budget") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Real cost") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ClassId") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
</form>
</body>
</html>
