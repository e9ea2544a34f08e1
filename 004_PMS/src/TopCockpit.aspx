<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.TopCockpit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Cockpit</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><b>Cockpit <%= intYear %></b></td></tr>
  <tr>
    <td>
      <!-- The chart reads its data from strDataURL (already URL-encoded) for the year asked for. -->
      <object type="application/x-shockwave-flash" data="Charts/ScrollCombiDY2D.swf" width="600" height="250">
        <param name="movie" value="Charts/ScrollCombiDY2D.swf">
        <param name="FlashVars" value="dataURL=<%= strDataURL %>%3FYear%3D<%= intYear %>">
      </object>
    </td>
  </tr>
</table>
</body>
</html>
