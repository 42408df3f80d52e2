<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.GanttRepImage" AutoEventWireup="false" %>
