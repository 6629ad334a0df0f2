<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineGage.aspx.cs" Inherits="QAChartWeb.DefineGage" %>
Gage ID: <input type="text" id="txtGageID" runat="server" />
Name: <input type="text" id="txtGageName" runat="server" />
<asp:Button ID="btnRefresh_Gage" runat="server" Text="Refresh" />
<asp:Button ID="btnSave_Gage" runat="server" Text="Save" />
