<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.FrameProgressBar" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Progress</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<table width="100%" height="100%" border="0" cellspacing="0" cellpadding="0">
  <tr>
    <td align="center" valign="middle">
      <div id="progress" style="width:200px;height:10px;border:1px solid #808080;"><div style="width:0;height:10px;background:#3366cc;"></div></div>
    </td>
  </tr>
</table>
</body>
</html>
