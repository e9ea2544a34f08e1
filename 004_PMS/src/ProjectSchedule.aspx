<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectSchedule" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>Project Schedule</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset rows="50%,*">
  <frame name="frScheduleInfo" src="<%= URL1 %>">
  <frame name="frScheduleChart" src="<%= URL2 %>">
</frameset>
</html>
