<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.RegenerateWBS" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Regenerate WBS Code</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// The OK button goes on posting; meanwhile the button gives way to the progress note.
function fnRegenerateWBS() {
    getRef("button").style.display = "none";
    getRef("progress").style.display = "block";
}
</script>
</head>
<body>
<form id="frmRegenerateWBS" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="8">
  <tr><td align="center"><asp:Label id="lblMsg" runat="server"></asp:Label></td></tr>
  <tr>
    <td align="center">
      <div id="button"><asp:ImageButton id="btnOk" runat="server" ImageUrl="images/btn_ok.gif" AlternateText="OK"></asp:ImageButton></div>
      <div id="progress" style="display:none;">Processing...</div>
    </td>
  </tr>
</table>
</form>
</body>
</html>
