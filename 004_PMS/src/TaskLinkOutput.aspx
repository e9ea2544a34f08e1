<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.TaskLinkOutput" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>Documents Link Output</title>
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

// The checked documents go back to the window that opened this one (returnValue, or its
// fnAddOutputs), each as {ObjectId, ClassId, DocNo, Revision, State, Description}.
function fnOk() {
    var tbl = getRef("tblOutput"), list = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        var c = tbl.rows[i].cells, chk = c[0].getElementsByTagName("input")[0];
        if (!chk.checked) continue;
        var id = chk.value.split("|");
        list.push({ ObjectId: id[0], ClassId: id[1], DocNo: fnText(c[2]), Revision: fnText(c[3]),
                    State: fnText(c[4]), Description: fnText(c[5]) });
    }
    if (list.length == 0) {
        alert("<%= sAlertMsg %>");
        return false;
    }
    var w = top.opener;
    if (w && w.fnAddOutputs) w.fnAddOutputs(list);
    top.returnValue = list;
    top.close();
    return false;
}
</script>
</head>
<body>
<form id="frmTaskLinkOutput" method="post" runat="server">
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
  </tr>
  <tr>
    <td><asp:Label id="lblState" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboState" runat="server"></asp:DropDownList></td>
    <td><asp:Label id="lblDescription" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtDescription" runat="server"></asp:TextBox></td>
    <td><asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Find"></asp:ImageButton></td>
  </tr>
</table>

<p><b><asp:Label id="lblSearchResult" runat="server"></asp:Label></b></p>
<table id="tblOutput" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th></th>
    <th>No</th>
    <th><span id="lblTblHead1"></span></th>
    <th><span id="lblTblHead2"></span></th>
    <th><span id="lblTblHead3"></span></th>
    <th><span id="lblTblHead4"></span></th>
  </tr>
  <asp:Repeater id="rptOutput" runat="server">
    <ItemTemplate>
  <tr>
    <td><input type="checkbox" value="<%# DataBinder.Eval(Container.DataItem, "ObjectId") %>|<%# DataBinder.Eval(Container.DataItem, "ClassId") %>"></td>
    <td align="right"><%# DataBinder.Eval(Container.DataItem, "No") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "DocNo") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Revision") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "State") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "Description") %></td>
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
