<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI._Header" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="BulletLink" Src="BulletLink.ascx" %>
<div class="header"><uc:BulletLink id="Link" runat="server" /></div>
