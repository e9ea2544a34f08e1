<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.TaskSetting" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>Task Setting</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
// The schedule grid gets this page's query string (oid, cid, nb).
function fnInit() {
    frames["frTaskSetting"].location.replace("Scheduling.aspx" + location.search);
}
</script>
</head>
<frameset rows="*" onload="fnInit()">
  <frame name="frTaskSetting" src="about:blank">
</frameset>
</html>
