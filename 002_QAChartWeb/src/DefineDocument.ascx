<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineDocument.ascx.cs" Inherits="QAChartWeb.DefineDocument" %>
Document ID: <input type="text" id="txtDocumentID" runat="server" />
Name: <input type="text" id="txtDocumentName" runat="server" />
<asp:Button ID="btnRefresh_Document" runat="server" Text="Refresh" />
<asp:Button ID="btnSave_Document" runat="server" Text="Save" />
