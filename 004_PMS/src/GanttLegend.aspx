<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.GanttLegend" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Legend</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="form1" method="post" runat="server">
<table border="0" cellspacing="0" cellpadding="3" style="font-size:8pt;font-family:Arial;">
  <tr>
    <td><img src="./images/planned.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblPlanned" runat="server"></asp:Label></td>
    <td><img src="./images/inprogress.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblInProgress" runat="server"></asp:Label></td>
    <td><img src="./images/earlyfinished.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblEarlyFinished" runat="server"></asp:Label></td>
    <td><img src="./images/finishedontime.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblFinishedOnTime" runat="server"></asp:Label></td>
    <td><img src="./images/delayed.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblDelayed" runat="server"></asp:Label></td>
    <td><img src="./images/spacer_white.gif" width="20" height="8" border="1"></td>
    <td><asp:Label id="lblNotStarted" runat="server"></asp:Label></td>
  </tr>
</table>
</form>
</body>
</html>
