<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.SetWeight" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Set Weight</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

// Sum of the weight boxes (txtWeight_<ObjectId>).
function fnSum() {
    var inputs = document.getElementsByTagName("input"), sum = 0;
    for (var i = 0; i < inputs.length; i++)
        if (inputs[i].name.indexOf("txtWeight_") == 0) sum += parseFloat(inputs[i].value) || 0;
    return sum;
}

// What is left of 100 after the weights entered.
function fnShowRate() {
    getRef("spnAvailableRate").innerHTML = Math.round((100 - fnSum()) * 100) / 100;
}

function fnSave() {
    if (fnSum() > 100) {
        alert("<%= sAlertMsg %>");
        return false;
    }
    return true;
}
</script>
</head>
<body onload="fnShowRate()">
<form id="frmSetWeight" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
  <tr><td><asp:Label id="lblParentSchedule" runat="server"></asp:Label></td></tr>
  <tr><td><asp:Label id="lblTotal" runat="server"></asp:Label></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th width="40"><span id="lblTblHead1">SN</span></th>
    <th><span id="lblTblHead2">WBS Code : Name</span></th>
    <th width="80"><span id="lblTblHead3">Duration</span></th>
    <th width="80"><span id="lblTblHead4">Weight(%)</span></th>
  </tr>
  <asp:Repeater id="Repeater1" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "Number") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "ScheduleName") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Duration") %></td>
    <td><input type="text" size="6" name="txtWeight_<%# DataBinder.Eval(Container.DataItem, "ObjectId") %>" value="<%# DataBinder.Eval(Container.DataItem, "Weight") %>" onkeyup="fnShowRate()"></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "PreWeight") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:Label id="lblAvailabeRate" runat="server"></asp:Label> <span id="spnAvailableRate"></span></td>
    <td><asp:ImageButton id="btnSave" runat="server" ImageUrl="images/btn_save.gif" AlternateText="Save" OnClientClick="return fnSave();"></asp:ImageButton></td>
  </tr>
</table>
</form>
</body>
</html>
