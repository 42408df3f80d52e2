<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.DoLogoff" AutoEventWireup="false" %>
