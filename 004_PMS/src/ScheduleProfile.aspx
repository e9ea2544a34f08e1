<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ScheduleProfile" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>Project Schedule</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
// The schedule's id (?coid=cid,oid) goes on to its schedule page.
function fnLoad() {
    frames["frScheduleDetail"].location.replace("ProjectSchedule.aspx" + location.search);
}
</script>
</head>
<frameset rows="50,*" onload="fnLoad()">
  <frame name="frProfileTop" src="ProfileTop.aspx?NLSKEY=PAGEPROJECTSCHEDULEINFO.PAGESUBJECT&amp;Default=Project%20Schedule" scrolling="no">
  <frame name="frScheduleDetail" src="about:blank">
</frameset>
</html>
