<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineAnalysis.aspx.cs" Inherits="QAChartWeb.DefineAnalysis" %>
Analysis ID: <input type="text" id="txtAnalysisID" runat="server" />
Name: <input type="text" id="txtAnalysisName" runat="server" />
<asp:Button ID="btnRefresh_Analysis" runat="server" Text="Refresh" OnClick="btnRefresh_Click" />
<asp:Button ID="btnSave_Analysis" runat="server" Text="Save" OnClick="btnSave_Click" CommandName="SaveAnalysis" />
