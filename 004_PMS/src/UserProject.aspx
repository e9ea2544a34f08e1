<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserProject" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>User Project</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
// The frames load for the current user; a query string given to this page (uid, nb) is passed on.
function fnInit() {
    var q = location.search.substring(1);
    if (q == "") return;
    var f = document.getElementsByTagName("frame");
    for (var i = 0; i < f.length; i++) {
        var s = f[i].getAttribute("src");
        if (s.indexOf(".aspx") > 0) f[i].src = s + (s.indexOf("?") < 0 ? "?" : "&") + q;
    }
}
</script>
</head>
<frameset rows="80,*" onload="fnInit()">
  <frame name="frUserProjectTop" src="UserProjectTop.aspx" scrolling="no">
  <frameset cols="260,*">
    <frame name="frProjectList" src="ProjectList.aspx?mode=U">
    <frame name="frProjectDetail" src="about:blank">
  </frameset>
</frameset>
</html>
