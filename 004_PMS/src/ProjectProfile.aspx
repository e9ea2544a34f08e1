<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectProfile" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>Project</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
// The project's id (?coid=cid,oid) goes on to its basic-info page.
function fnLoad() {
    frames["frProjectDetail"].location.replace("ProjectBasicInfo.aspx" + location.search);
}
</script>
</head>
<frameset rows="50,*" onload="fnLoad()">
  <frame name="frProfileTop" src="ProfileTop.aspx?NLSKEY=PAGEPROJECTBASICINFO.PAGESUBJECT&amp;Default=Project%20Basic%20Info" scrolling="no">
  <frame name="frProjectDetail" src="about:blank">
</frameset>
</html>
