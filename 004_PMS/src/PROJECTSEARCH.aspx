<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.ProjectSearch" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>Project Search</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<frameset rows="120,*">
  <frame name="frSearchTop" src="PROJECTSEARCHTOP.aspx" scrolling="no">
  <frameset cols="280,*">
    <frame name="frProjectList" src="ProjectList.aspx">
    <frame name="frProjectDetail" src="about:blank">
  </frameset>
</frameset>
</html>
