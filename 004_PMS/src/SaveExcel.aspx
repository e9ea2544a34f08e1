<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SaveExcel" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table border="1">
  <tr>
    <th><%= strNo %></th>
    <th><%= strTaskName %></th>
    <th><%= strProgress %></th>
    <th><%= strOwner %></th>
    <th><%= strOutputID %></th>
    <th><%= strOutputName %></th>
    <th><%= strRevision %></th>
    <th><%= strState %></th>
  </tr>
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Task Name") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Progress") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Owner") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output ID") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output Name") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output Revision") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output W/F State") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
</body>
</html>
