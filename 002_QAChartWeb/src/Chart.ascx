<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="Chart.aspx.cs" Inherits="QAChartWeb.Chart" %>
Characteristic ID: <input type="text" id="txtCharID" runat="server" />
<asp:Button ID="btnDraw" runat="server" Text="Draw" />
<asp:Button ID="btnChart" runat="server" Text="Chart" />
<asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
<br />
<asp:TextBox ID="txtCharXML" runat="server" TextMode="MultiLine" Rows="6" Columns="60" />
