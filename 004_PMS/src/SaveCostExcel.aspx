<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SaveCostExcel" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table border="1">
  <tr>
    <th>No.</th>
    <th>Task Name</th>
    <th>Budget</th>
    <th>Real cost</th>
  </tr>
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Task Name") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Budget") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Real cost") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
</body>
</html>
