<%@ Page Language="C#" AutoEventWireup="false" Inherits="PMS.Images" %>
