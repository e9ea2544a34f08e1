<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserPortal" %>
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
        f[i].src = s + (s.indexOf("?") < 0 ? "?" : "&") + q;
    }
}
</script>
</head>
<frameset rows="60,*" onload="fnInit()">
  <frame name="frUserPortalTop" src="UserPortalTop.aspx" scrolling="no">
  <frameset cols="220,*">
    <frame name="frUserPortalList" src="UserPortalList.aspx">
    <frame name="frUserPortalDetail" src="UserPortalInfo.aspx?key=ALLTASKS">
  </frameset>
</frameset>
</html>
