<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineTrace.aspx.cs" Inherits="QAChartWeb.DefineTrace" %>
Trace ID: <input type="text" id="txtTraceID" runat="server" />
Name: <input type="text" id="txtTraceName" runat="server" />
<asp:Button ID="btnRefresh_Trace" runat="server" Text="Refresh" />
<asp:Button ID="btnSave_Trace" runat="server" Text="Save" />
