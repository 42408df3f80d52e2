<%@ Application Language="C#" Inherits="ZalteRex.Web.GUI.Global" %>
