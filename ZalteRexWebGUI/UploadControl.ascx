<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.UploadControl" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<asp:PlaceHolder id="placeHolderTitle" runat="server"><h3>Attachments</h3></asp:PlaceHolder>
<table id="tblNote" visible="false" runat="server"><tr><td>Attachments are turned off.</td></tr></table>
<table id="tblFiles" runat="server"><tr><td>
<asp:DataGrid id="dgFiles" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="File" DataField="FileName" />
<asp:BoundColumn HeaderText="Type" DataField="ContentType" />
<asp:BoundColumn HeaderText="Size" DataField="Size" />
<asp:ButtonColumn CommandName="Delete" Text="Delete" ButtonType="LinkButton" />
<asp:ButtonColumn CommandName="Select" Text="Download" ButtonType="LinkButton" />
</Columns></asp:DataGrid>
<table id="tblNoData" class="nodata" runat="server"><tr><td>No attachments.</td></tr></table>
</td></tr></table>
<table id="tblPickFile" runat="server"><tr><td><input type="file" id="fileAttach" runat="server" />
<sc:MyImageButton id="UploadBtn" ImageUrl="images/custom_fields.gif" AlternateText="Upload" CausesValidation="false" runat="server" />
<asp:Label id="ErrLbl" CssClass="err" Visible="false" runat="server" /></td></tr></table>
