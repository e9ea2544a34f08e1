<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.Users" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<title>User Infomation</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="frmUsers" method="post" runat="server">
<table width="100%" border="0" cellspacing="0" cellpadding="2">
  <tr><td><asp:Label id="lblPageNav" runat="server"></asp:Label></td></tr>
  <tr><td><b><asp:Label id="lblPageSubject" runat="server"></asp:Label></b></td></tr>
</table>

<table width="100%" border="1" cellspacing="0" cellpadding="3">
  <tr>
    <td width="25%"><asp:Label id="lblLogonID" runat="server"></asp:Label></td>
    <td><asp:Label id="lblLoginValue" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblName" runat="server"></asp:Label></td>
    <td><asp:Label id="lblNameValue" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblTitle" runat="server"></asp:Label></td>
    <td><asp:Label id="lblTitleValue" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblDivision" runat="server"></asp:Label></td>
    <td><asp:Label id="lblDivisionValue" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblSkillGroup" runat="server"></asp:Label></td>
    <td><asp:Label id="lblLevel1Skill" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblSkill" runat="server"></asp:Label></td>
    <td><asp:Label id="lblLevel2Skill" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblSubSkillGroup" runat="server"></asp:Label></td>
    <td><asp:Label id="lblSubLevel1Skill" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblSubSkill" runat="server"></asp:Label></td>
    <td><asp:Label id="lblSubLevel2Skill" runat="server"></asp:Label></td>
  </tr>
  <tr>
    <td><asp:Label id="lblAdditionalSkill" runat="server"></asp:Label></td>
    <td><asp:Label id="lblLevel3Skill" runat="server"></asp:Label></td>
  </tr>
</table>
</form>
</body>
</html>
