<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="test.aspx.cs" Inherits="QAChartWeb.testpage" %>
<!DOCTYPE html>
<html>
<head>
    <title>SPC chart</title>
    <script type="text/javascript">
        // Sends the XML to the service's SPC method and shows the chart image it returns.
        function DrawChart() {
            QAChartWeb.QAService.SPC(document.getElementById('txtXML').value, function (url) {
                document.getElementById('imgChart').src = url;
            });
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server">
            <Services><asp:ServiceReference Path="~/QADataService.asmx" /></Services>
        </asp:ScriptManager>
        <asp:TextBox ID="txtXML" runat="server" TextMode="MultiLine" Rows="12" Columns="80" />
        <input type="button" value="Chart" onclick="DrawChart();" />
        <br />
        <asp:Image ID="imgChart" runat="server" />
    </form>
</body>
</html>
