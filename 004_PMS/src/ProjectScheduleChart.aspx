<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectScheduleChart" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Schedule Chart</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table border="0" cellspacing="0" cellpadding="4">
  <tr><td><%= GetTimeChartHtml() %></td></tr>
  <tr><td><%= GetCostChartHtml() %></td></tr>
</table>
</body>
</html>
