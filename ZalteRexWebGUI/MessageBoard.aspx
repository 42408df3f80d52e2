<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.MessageBoard" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="TaskMessageBoard" Src="TaskMessageBoard.ascx" %>
<%@ Register TagPrefix="zr" Namespace="ZalteRex.Web.GUI" Assembly="ZalteRex.Web.GUI" %>
<html><head><title>Messages</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<table id="tblMsgBoard" class="card" runat="server"><tr><td><h2><asp:Label id="ParLbl" runat="server" /> #<asp:Label id="ParIDLbl" runat="server" />: <asp:Label id="Descr" runat="server" /></h2></td></tr>
<tr><td><uc:TaskMessageBoard id="MsgBoard" runat="server" /><zr:PleaseWait id="ucPleaseWait" runat="server" /></td></tr></table>
<p><a href="javascript:window.close()">Close</a></p>
</form>
</body></html>
