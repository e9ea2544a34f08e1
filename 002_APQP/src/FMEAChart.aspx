<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.FMEAChart" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>FMEA Chart</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmFMEAChart" method="post" runat="server">
<p><b><asp:Label id="lblGraph" runat="server"></asp:Label></b></p>
<!-- Chart area: the chart reads its data (the <graph> XML this page keeps in the session) from FMEAChartData.aspx. -->
<object id="objFMEAChart" data="FMEAChartData.aspx" type="text/xml" width="100%" height="300">
  <a href="FMEAChartData.aspx">FMEAChartData.aspx</a>
</object>

<p><b><asp:Label id="lblGrid" runat="server"></asp:Label></b></p>
<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th><asp:Label id="lblGridTitle1" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle2" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle3" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle4" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle5" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle6" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridTitle7" runat="server"></asp:Label></th>
  </tr>
  <asp:Repeater id="rptFMEAElements" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# Eval("Label") %></td>
    <td><%# Eval("PartName") %></td>
    <td><%# Eval("Sev") %></td>
    <td><%# Eval("Occur") %></td>
    <td><%# Eval("Detec") %></td>
    <td><%# Eval("RPN") %></td>
    <td><%# Eval("Description") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
</form>
</body>
</html>
