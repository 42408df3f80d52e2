<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TimeEntryBarChart" AutoEventWireup="false" %>
