<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.OutputReport" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Review Outputs</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
table.grid { width: 100%; table-layout: fixed; border-collapse: collapse; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}
</script>
</head>
<body>
<form id="frmOutputReport" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr>
    <td><asp:DropDownList id="ddlOEM" runat="server"></asp:DropDownList></td>
    <td><asp:DropDownList id="ddlDivision" runat="server"></asp:DropDownList></td>
    <td><asp:CheckBox id="cbShowSteps" runat="server"></asp:CheckBox></td>
    <td><asp:ImageButton id="ImageButton1" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Refresh"></asp:ImageButton></td>
    <td><a href="SaveExcel.aspx" target="_blank">Excel</a></td>
  </tr>
</table>

<b><asp:Label id="lblOutput" runat="server"></asp:Label></b>
<asp:Table id="tblOutputHead" runat="server" CssClass="grid" GridLines="Both" CellSpacing="0" CellPadding="2">
  <asp:TableRow runat="server">
    <asp:TableCell id="lblTblHead1" runat="server" Width="5%">No.</asp:TableCell>
    <asp:TableCell id="lblTblHead2" runat="server" Width="25%">Task Name</asp:TableCell>
    <asp:TableCell id="lblTblHead9" runat="server" Width="7%">Progress</asp:TableCell>
    <asp:TableCell id="lblTblHead10" runat="server" Width="11%">Owner</asp:TableCell>
    <asp:TableCell id="lblTblHead3" runat="server" Width="12%">Output ID</asp:TableCell>
    <asp:TableCell id="lblTblHead5" runat="server" Width="20%">Output Name</asp:TableCell>
    <asp:TableCell id="lblTblHead7" runat="server" Width="8%">Output Revision</asp:TableCell>
    <asp:TableCell id="lblTblHead8" runat="server" Width="12%">Output W/F State</asp:TableCell>
  </asp:TableRow>
</asp:Table>
<table class="grid" border="1" rules="all" cellspacing="0" cellpadding="2">
  <col width="5%"><col width="25%"><col width="7%"><col width="11%"><col width="12%"><col width="20%"><col width="8%"><col width="12%">
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Task Name") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Progress") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Owner") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output ID") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output Name") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output Revision") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Output W/F State") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ObjectId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "ClassId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "DocObjectId") %></td>
    <td style="display:none;"><%# DataBinder.Eval(Container.DataItem, "DocClassId") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>
</form>
</body>
</html>
