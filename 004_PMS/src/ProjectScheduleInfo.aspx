<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectScheduleInfo" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Project Schedule Info</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr><td width="150">Schedule ID</td><td><%= ScheduleId %></td></tr>
  <tr><td>Schedule Name</td><td><%= ScheduleName %></td></tr>
  <tr><td>Revision</td><td><%= Revision %></td></tr>
  <tr><td>Plan</td><td><%= PlanStart %> - <%= PlanEnd %></td></tr>
  <tr><td>Duration</td><td><%= Term %></td></tr>
  <tr><td>Progress</td><td><%= Progress %></td></tr>
</table>
</body>
</html>
