<%@ Page Language="C#" AutoEventWireup="false" Inherits="APQP.FMEAExport" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>FMEA</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// The sheet as shown goes to the hidden content field, which the Excel button posts.
function fnSetContent() {
    getRef("content").value = getRef("divContent").innerHTML;
}
</script>
</head>
<body>
<form id="frmFMEAExport" method="post" runat="server">
<input type="hidden" name="content" id="content" value="">
<asp:ImageButton id="btnExcel" runat="server" AlternateText="Excel"></asp:ImageButton>

<div id="divContent">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td align="center"><b><asp:Label id="lblTitle" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <td><asp:Label id="lblHead1" runat="server"></asp:Label></td>
    <td><asp:Label id="lblFMEANo" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead2" runat="server"></asp:Label></td>
    <td><asp:Label id="lblCarModel" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead3" runat="server"></asp:Label></td>
    <td><asp:Label id="lblResponsibleTeam" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead9" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead10" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead13" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblHead4" runat="server"></asp:Label></td>
    <td><asp:Label id="lblProductionTargetDate" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead5" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDataToFinish" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead6" runat="server"></asp:Label></td>
    <td><asp:Label id="lblPartNo" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead11" runat="server"></asp:Label></td>
    <td>&nbsp;</td>
    <td><asp:Label id="lblHead14" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblHead7" runat="server"></asp:Label></td>
    <td><asp:Label id="lblCoreTeam" runat="server"></asp:Label></td>
    <td><asp:Label id="lblHead8" runat="server"></asp:Label></td>
    <td><asp:Label id="lblPartName" runat="server"></asp:Label></td>
    <td>&nbsp;</td>
    <td>&nbsp;</td>
    <td><asp:Label id="lblHead12" runat="server"></asp:Label></td>
    <td>&nbsp;</td>
    <td><asp:Label id="lblHead15" runat="server"></asp:Label></td>
  </tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th rowspan="2"><asp:Label id="lblGridHead1" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead3" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead4" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead5" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead6" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead7" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead8" runat="server"></asp:Label></th>
    <th colspan="2"><asp:Label id="lblGridHead9" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead10" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead11" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead12" runat="server"></asp:Label></th>
    <th rowspan="2"><asp:Label id="lblGridHead13" runat="server"></asp:Label></th>
    <th colspan="5"><asp:Label id="lblGridHead15" runat="server"></asp:Label></th>
  </tr>
  <tr>
    <th><asp:Label id="lblGridHead21" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead22" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead16" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead17" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead18" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead19" runat="server"></asp:Label></th>
    <th><asp:Label id="lblGridHead20" runat="server"></asp:Label></th>
  </tr>
  <asp:Repeater id="rptFMEAElements" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# Eval("Item") %></td>
    <td><%# Eval("FailureMode") %></td>
    <td><%# Eval("EffectOfFailure") %></td>
    <td><%# Eval("Sev") %></td>
    <td><%# Eval("Class") %></td>
    <td><%# Eval("Cause") %></td>
    <td><%# Eval("Occur") %></td>
    <td><%# Eval("CurrentControls") %></td>
    <td><%# Eval("CurrentControls2") %></td>
    <td><%# Eval("Detec") %></td>
    <td><%# Eval("RPN") %></td>
    <td><%# Eval("RecomAction") %></td>
    <td><%# Eval("TargetComDate") %></td>
    <td><%# Eval("ActionsTaken") %></td>
    <td><%# Eval("ResultSev") %></td>
    <td><%# Eval("ResultOcc") %></td>
    <td><%# Eval("ResultDet") %></td>
    <td><%# Eval("ResultRPN") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
<asp:Label id="lblRPN" runat="server"></asp:Label>
</div>

<iframe name="ifrTemp" id="ifrTemp" src="about:blank" width="0" height="0" frameborder="0" style="display:none;"></iframe>
</form>
</body>
</html>
