<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.TaskLinkSubProject" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>SubProject Link</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<base target="_self">
<style type="text/css">
input[type="image"] { width: 60px; height: 20px; border: 1px solid #808080; }
</style>
<script type="text/javascript">
function getRef(id) {
    return document.getElementById(id);
}

function fnText(cell) {
    var s = cell.innerText;
    if (s == null) s = cell.textContent;
    return s.replace(/^\s+|\s+$/g, "");
}

// The one checked schedule goes back to the window that opened this one (returnValue, or its
// fnAddSubProject) as {ObjectId, ClassId, DocNo, Duration, Cost, Progress, Description, Revision, Project}.
function fnOk() {
    var tbl = getRef("tblOutput"), list = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        var c = tbl.rows[i].cells, chk = c[0].getElementsByTagName("input")[0];
        if (!chk.checked) continue;
        var id = chk.value.split("|");
        list.push({ ObjectId: id[0], ClassId: id[1], DocNo: fnText(c[2]), Duration: fnText(c[3]),
                    Cost: fnText(c[4]), Progress: fnText(c[5]), Description: fnText(c[6]),
                    Revision: fnText(c[7]), Project: fnText(c[8]) });
    }
    if (list.length == 0) {
        alert("<%= sAlertMsg %>");
        return false;
    }
    if (list.length > 1) {
        alert("<%= sAlertMsg2 %>");
        return false;
    }
    var w = top.opener;
    if (w && w.fnAddSubProject) w.fnAddSubProject(list);
    top.returnValue = list;
    top.close();
    return false;
}
</script>
</head>
<body>
<form id="frmTaskLinkSubProject" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><asp:Label id="lblDocNo" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtDocNo" runat="server"></asp:TextBox></td>
    <td><asp:Label id="lblRevision" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtRevision" runat="server" Columns="6"></asp:TextBox></td>
    <td><asp:Label id="lblDescription" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtDescription" runat="server"></asp:TextBox></td>
  </tr>
  <tr>
    <td><asp:Label id="lblCost" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtCost" runat="server" Columns="8"></asp:TextBox></td>
    <td><asp:Label id="lblProgress" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtProgress" runat="server" Columns="4"></asp:TextBox></td>
    <td><asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Find"></asp:ImageButton></td>
  </tr>
</table>

<p><b><asp:Label id="lblSearchResult" runat="server"></asp:Label></b></p>
<table id="tblOutput" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th></th>
    <th>No</th>
    <th><span id="lblTblHead1"></span></th>
    <th><span id="lblTblHead5"></span></th>
    <th><span id="lblTblHead2"></span></th>
    <th><span id="lblTblHead3"></span></th>
    <th><span id="lblTblHead4"></span></th>
    <th><span id="lblTblHead6"></span></th>
    <th><span id="lblTblHead7"></span></th>
  </tr>
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><input type="checkbox" value="<%# DataBinder.Eval(Container.DataItem, "ObjectId") %>|<%# DataBinder.Eval(Container.DataItem, "ClassId") %>"></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "DocNo") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Duration") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Cost") %></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "Progress") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Description") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Revision") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Project") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr><td><a href="#" onclick="return fnOk();"><img src="images/btn_ok.gif" alt="OK" border="0" width="60" height="20"></a></td></tr>
</table>
</form>
</body>
</html>
