<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.UserSearchForResource" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>User Search</title>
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

// The checked users go back to the window that opened this one (returnValue, or its
// fnAddUsers(mode, users)), each as {OBJECT_ID, LOGIN, USER_NAME, USER_TITLE, USER_DIVISION,
// CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2}.
function fnAddUser(mode) {
    var tbl = getRef("tblUser"), list = [];
    for (var i = 1; i < tbl.rows.length; i++) {
        var c = tbl.rows[i].cells, chk = c[0].getElementsByTagName("input")[0];
        if (!chk.checked) continue;
        list.push({ OBJECT_ID: chk.value, LOGIN: fnText(c[1]), USER_NAME: fnText(c[2]), USER_TITLE: fnText(c[3]),
                    USER_DIVISION: fnText(c[4]), CN_SKILL_CATEGORY1: fnText(c[5]), CN_SKILL_CATEGORY2: fnText(c[6]) });
    }
    if (list.length == 0) {
        alert("<%= sAlertMsg %>");
        return false;
    }
    var w = top.opener;
    if (w && w.fnAddUsers) w.fnAddUsers(mode, list);
    top.returnValue = list;
    top.close();
    return false;
}
</script>
</head>
<body>
<form id="frmUserSearchForResource" method="post" runat="server">
<input type="hidden" id="hidAddMode" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table border="0" cellspacing="0" cellpadding="2">
  <tr>
    <td><asp:Label id="lblRole" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboRole" runat="server"></asp:DropDownList></td>
    <td>
      <asp:DropDownList id="cboAndOr" runat="server">
        <asp:ListItem Value="And">And</asp:ListItem>
        <asp:ListItem Value="Or">Or</asp:ListItem>
      </asp:DropDownList>
    </td>
    <td><asp:Label id="lblDivision" runat="server"></asp:Label></td>
    <td><asp:DropDownList id="cboDivision" runat="server"></asp:DropDownList></td>
  </tr>
  <tr>
    <td><asp:Label id="lblLogonID" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtSearchID" runat="server"></asp:TextBox></td>
    <td></td>
    <td><asp:Label id="lblName" runat="server"></asp:Label></td>
    <td><asp:TextBox id="txtSearchName" runat="server"></asp:TextBox></td>
  </tr>
  <tr>
    <td colspan="3"></td>
    <td colspan="2"><asp:ImageButton id="btnFind" runat="server" ImageUrl="images/btn_refresh.gif" AlternateText="Find"></asp:ImageButton></td>
  </tr>
</table>

<p><b><asp:Label id="lblSearchResult" runat="server"></asp:Label></b></p>
<table id="tblUser" width="100%" border="1" cellspacing="0" cellpadding="2">
  <tr>
    <th></th>
    <th><span id="lblTblHead1"></span></th>
    <th><span id="lblTblHead2"></span></th>
    <th><span id="lblTblHead3"></span></th>
    <th><span id="lblTblHead4"></span></th>
    <th><span id="lblTblHead5"></span></th>
    <th><span id="lblTblHead6"></span></th>
  </tr>
  <asp:Repeater id="rptUser" runat="server">
    <ItemTemplate>
  <tr>
    <td><input type="checkbox" value="<%# DataBinder.Eval(Container.DataItem, "OBJECT_ID") %>"></td>
    <td><%# DataBinder.Eval(Container.DataItem, "LOGIN") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "USER_NAME") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "USER_TITLE") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "USER_DIVISION") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY1") %></td>
    <td><%# DataBinder.Eval(Container.DataItem, "CN_SKILL_CATEGORY2") %></td>
  </tr>
    </ItemTemplate>
  </asp:Repeater>
</table>

<table border="0" cellspacing="0" cellpadding="4">
  <tr><td><a href="#" onclick="return fnAddUser(getRef('hidAddMode').value);"><img src="images/btn_ok.gif" alt="OK" border="0" width="60" height="20"></a></td></tr>
</table>
</form>
</body>
</html>
