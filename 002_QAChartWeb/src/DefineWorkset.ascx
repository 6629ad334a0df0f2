<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineWorkset.aspx.cs" Inherits="QAChartWeb.DefineWorkset" %>
Workset ID: <input type="text" id="txtWorksetID" runat="server" />
Name: <input type="text" id="txtWorksetName" runat="server" />
<asp:Button ID="btnRefresh_Workset" runat="server" Text="Refresh" OnClick="btnRefresh_Click" />
<asp:Button ID="btnSave_Workset" runat="server" Text="Save" OnClick="btnSave_Click" CommandName="SaveWorkset" />
