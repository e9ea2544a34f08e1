<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.GetDuration" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Duration</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Called by the parent page: the work-calendar duration goes back to its txtDuration.
function fnGetDuration(objectId, sDates, eDates) {
    getRef("ObjectId").value = objectId;
    getRef("sDates").value = sDates;
    getRef("eDates").value = eDates;
    __doPostBack("lbnGetDuration", "");
}

// Called by the parent page: the end date goes back to its txtEndDate.
function fnGetEndDate(objectId, sDates, duration) {
    getRef("ObjectId").value = objectId;
    getRef("sDates").value = sDates;
    getRef("duration").value = duration;
    __doPostBack("lbnGetEndDate", "");
}
</script>
</head>
<body>
<form id="frmGetDuration" method="post" runat="server">
<input type="hidden" name="ObjectId" id="ObjectId" value="">
<input type="hidden" name="sDates" id="sDates" value="">
<input type="hidden" name="eDates" id="eDates" value="">
<input type="hidden" name="duration" id="duration" value="">
<asp:LinkButton id="lbnGetDuration" runat="server">Duration</asp:LinkButton>
<asp:LinkButton id="lbnGetEndDate" runat="server">End Date</asp:LinkButton>
</form>
</body>
</html>
