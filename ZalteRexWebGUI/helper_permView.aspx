<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.helper_permView" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="PermissionEditor" Src="PermissionEditor.ascx" %>
<html><head><title>Permissions</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"></head>
<body><form id="mainForm" runat="server"><uc:PermissionEditor id="PermEditor" runat="server" /></form></body></html>
