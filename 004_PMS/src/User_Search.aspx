<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.User_Search" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>User Search</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
// The search page gets this page's query string (AddMode, nb).
function fnInit() {
    var q = location.search;
    if (q != "") frames["frUserSearch"].location.replace("UserSearch.aspx" + q);
}
</script>
</head>
<frameset rows="*" onload="fnInit()">
  <frame name="frUserSearch" src="UserSearch.aspx">
</frameset>
</html>
