<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefinePart.aspx.cs" Inherits="QAChartWeb.DefinePart" %>
Part ID: <input type="text" id="txtPartID" runat="server" />
Name: <input type="text" id="txtPartName" runat="server" />
<asp:Button ID="btnRefresh_Part" runat="server" Text="Refresh" />
<asp:Button ID="btnSave_Part" runat="server" Text="Save" />
