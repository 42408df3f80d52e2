<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI._Default" AutoEventWireup="false" %>
<html><head><title>ZalteRex</title><link rel="stylesheet" href="style.css"></head>
<body><p class="info"><a href="Authentication.aspx">Sign in</a></p></body></html>
