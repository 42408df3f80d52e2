<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.Attachments" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="UploadControl" Src="UploadControl.ascx" %>
<html><head><title>Attachments</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" enctype="multipart/form-data" runat="server">
<h2><asp:Label id="lblTitle" runat="server" /></h2>
<uc:UploadControl id="Uploader" runat="server" />
<p><a href="javascript:window.close()">Close</a></p>
</form>
</body></html>
