<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefinePrivilege.aspx.cs" Inherits="QAChartWeb.DefinePrivilege" %>
Privilege ID: <input type="text" id="txtPrivID" runat="server" />
Name: <input type="text" id="txtPrivName" runat="server" />
<asp:Button ID="btnRefresh_Priv" runat="server" Text="Refresh" />
<asp:Button ID="btnSave_Prvi" runat="server" Text="Save" />
