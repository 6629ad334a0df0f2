<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="SpcPage.aspx.cs" Inherits="QAChartWeb.SpcPage" EnableEventValidation="false" %>
<%-- Event validation is off: under Mono, once the tree has loaded the privilege nodes (links to nodeClick, not postbacks) by callback, every later post fails it. --%>
<%@ Register TagPrefix="qa" TagName="Chart" Src="~/Chart.ascx" %>
<%@ Register TagPrefix="qa" TagName="DefineWorkset" Src="~/DefineWorkset.ascx" %>
<%@ Register TagPrefix="qa" TagName="DefineAnalysis" Src="~/DefineAnalysis.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>SPC</title>
    <script type="text/javascript">
        // The panel whose button posted last; RenameTreeNode reads the saved name there.
        var postPanel = null;

        // While a panel loads a record the tree is dimmed; the server's SetEnabled('TREE_...') brightens it again.
        function pageLoad(sender, args) {
            if (!args.get_isPartialLoad())
                Sys.WebForms.PageRequestManager.getInstance().add_beginRequest(function (s, e) {
                    document.getElementById('TreeView1').style.opacity = '0.5';
                    postPanel = e.get_postBackElement().parentNode;
                });
        }

        function SetEnabled(type) {
            document.getElementById('TreeView1').style.opacity = '';
        }

        // A click on the tree waits until no panel is loading: its postback would cut the load short.
        function OnTreeClick(event) {
            return !Sys.WebForms.PageRequestManager.getInstance().get_isInAsyncPostBack();
        }

        // A double click expands or collapses the selected node.
        function TVDoubleClick() {
            var a = document.querySelector('#TreeView1 a.selected');
            var toggle = a && a.parentNode.parentNode.querySelector('a[href*="TreeView_ToggleExpand"]');
            if (toggle) toggle.click();
        }

        // Shows the name saved in the posting panel on the node that showed the old name.
        function RenameTreeNode(oldName) {
            var links = document.querySelectorAll('#TreeView1 a');
            for (var i = 0; i < links.length; i++)
                if (links[i].textContent == oldName) {
                    links[i].textContent = postPanel.querySelector('input[id$="Name"]').value;
                    return;
                }
        }

        // Privilege nodes link here with their ID.
        function nodeClick(id) {
            document.getElementById('txtPrivID').value = id;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="MainScriptManager" runat="server" EnablePageMethods="true" />
        <table>
            <tr>
                <td valign="top">
                    <asp:TreeView ID="TreeView1" runat="server" ExpandDepth="1" PopulateNodesFromClient="true" SelectedNodeStyle-CssClass="selected"
                        OnSelectedNodeChanged="TreeView1_SelectedNodeChanged" OnTreeNodePopulate="TreeView1_TreeNodePopulate" />
                    <asp:TextBox ID="txtTEMP" runat="server" />
                </td>
                <td valign="top">
                    <asp:UpdateProgress ID="UpdateProgress1" runat="server">
                        <ProgressTemplate>Loading...</ProgressTemplate>
                    </asp:UpdateProgress>
                    <asp:UpdatePanel ID="Panel_Char" runat="server">
                        <ContentTemplate>
                            <qa:Chart ID="qaChart" runat="server" />
                        </ContentTemplate>
                    </asp:UpdatePanel>
                    <asp:UpdatePanel ID="div_chartab" runat="server">
                        <ContentTemplate>
                            <ajaxToolkit:TabContainer ID="TabContainer1" runat="server" ActiveTabIndex="0">
                                <ajaxToolkit:TabPanel ID="TabPanel1" runat="server" HeaderText="Chart">
                                    <ContentTemplate></ContentTemplate>
                                </ajaxToolkit:TabPanel>
                                <ajaxToolkit:TabPanel ID="TabPanel2" runat="server" HeaderText="Image">
                                    <ContentTemplate><asp:Image ID="Image2" runat="server" /></ContentTemplate>
                                </ajaxToolkit:TabPanel>
                                <ajaxToolkit:TabPanel ID="TabPanel3" runat="server" HeaderText="Data">
                                    <ContentTemplate></ContentTemplate>
                                </ajaxToolkit:TabPanel>
                                <ajaxToolkit:TabPanel ID="TabPanel4" runat="server" HeaderText="Statistics">
                                    <ContentTemplate></ContentTemplate>
                                </ajaxToolkit:TabPanel>
                            </ajaxToolkit:TabContainer>
                        </ContentTemplate>
                    </asp:UpdatePanel>
                    <asp:UpdatePanel ID="Panel_User" runat="server">
                        <ContentTemplate>
                            <asp:TextBox ID="txtXML" runat="server" />
                            User ID: <input type="text" id="txtID" runat="server" />
                            Name: <input type="text" id="txtName" runat="server" />
                            Password: <input type="text" id="txtPassword" runat="server" />
                            Privilege ID: <input type="text" id="txtUserPrivID" runat="server" />
                            <asp:DropDownList ID="PrivList" runat="server" />
                            <asp:Button ID="btnRefresh_User" runat="server" Text="Refresh" OnClick="btnRefresh_Click" CommandName="RefreshUser" />
                            <asp:Button ID="btnSave" runat="server" Text="Save" OnClick="btnSave_Click" CommandName="SaveUser" />
                        </ContentTemplate>
                    </asp:UpdatePanel>
                    <asp:UpdatePanel ID="Panel_Priv" runat="server">
                        <ContentTemplate>
                            Privilege ID: <input type="text" id="txtPrivID" runat="server" />
                            Name: <input type="text" id="txtPrivName" runat="server" />
                        </ContentTemplate>
                    </asp:UpdatePanel>
                    <asp:UpdatePanel ID="Panel_Work" runat="server">
                        <ContentTemplate>
                            <qa:DefineWorkset ID="qaWS" runat="server" />
                        </ContentTemplate>
                    </asp:UpdatePanel>
                    <asp:UpdatePanel ID="Panel_Anys" runat="server">
                        <ContentTemplate>
                            <qa:DefineAnalysis ID="qaAnys" runat="server" />
                        </ContentTemplate>
                    </asp:UpdatePanel>
                </td>
            </tr>
        </table>
    </form>
</body>
</html>
