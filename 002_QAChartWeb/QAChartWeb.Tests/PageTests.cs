/*
 * Drives the site's pages over HTTP the way a browser would, through the SpcPage helper, and
 * checks what they store through Db against the server database. Each test adds its own rows under
 * Db.Unique names, so rows from earlier runs cannot match, since nothing here deletes them. A tree
 * node's children come from the populate callback (Expand), not from the first page load. Expand
 * keeps the returned event validation and tree states for the next Expand or Post, so a tree test
 * must expand a node before it selects that node. Panel controls are posted under names joined by
 * "$" and read back by client IDs joined by "_".
 */
using System.Net;
using Xunit;

namespace QAChartWeb.Tests
{
    /// <summary>The pages as a browser uses them: SpcPage's tree and panels, startpage and test.</summary>
    public class PageTests
    {
        /// <summary>
        /// Runs once for each page with a plain GET and no postback.
        /// </summary>
        [Theory, InlineData("startpage.aspx"), InlineData("test.aspx")]
        public void StartAndTestPages_ShowSampleData(string page)
        {
            string html = Web.Get(page);
            // The sample XML is shown as text, so it is matched in its HTML-escaped form rather
            // than as tags.
            Assert.Contains("&lt;VisitID&gt;V1001&lt;/VisitID&gt;", html);
            Assert.Contains("id=\"imgChart\"", html);
        }

        /// <summary>
        /// Seeds one row per category, then opens each category through the populate callback, in
        /// the same order as the category list below.
        /// </summary>
        [Fact]
        public void Tree_ShowsTheCategoriesAndLoadsEachOnExpanding()
        {
            string user = Db.Unique("U"), priv = Db.Unique("Priv"), part = Db.Unique("Part"), workset = Db.Unique("WS"),
                analysis = Db.Unique("A"), trace = Db.Unique("T"), gage = Db.Unique("G");
            Db.Insert("INSERT INTO [User] (UserName) VALUES (@p0)", user);
            int privID = Db.Insert("INSERT INTO Privilege (PrivName) VALUES (@p0)", priv);
            int partID = Db.Insert("INSERT INTO Part (PartName) VALUES (@p0)", part);
            // Ties a characteristic to the part so that the part's own node has a child to expand.
            Db.Insert("INSERT INTO Characteristic (CharName, PartID) VALUES ('Diameter', @p0)", partID);
            Db.Insert("INSERT INTO Workset (WorksetName) VALUES (@p0)", workset);
            Db.Insert("INSERT INTO Analysis (AnalysisName) VALUES (@p0)", analysis);
            Db.Insert("INSERT INTO Trace (TraceName) VALUES (@p0)", trace);
            Db.Insert("INSERT INTO Gage (UserGageID) VALUES (@p0)", gage);

            var page = new SpcPage();
            foreach (string category in new[] { "User", "Privilege", "Part", "Workset", "Analysis", "Traceability", "Gage", "Document" })
                Assert.Contains(">" + category + "</a>", page.Html);
            // Child nodes are not rendered on the first load, so the new user's name must not
            // appear yet.
            Assert.DoesNotContain(user, page.Html);

            // Node IDs are paths such as "0_3", where 0 is the root and 3 is the fourth category.
            // The second argument is the value the callback uses to pick which rows to list.
            Assert.Contains(">" + user + "<", page.Expand("0_0", "TREEROOT_USER"));
            // Privilege nodes link by ID through the nodeClick script, so the check looks for the
            // ID, not the name.
            Assert.Contains("javascript:nodeClick(" + privID + ")", page.Expand("0_1", "TREEROOT_PRIV"));
            string parts = page.Expand("0_2", "TREEROOT_PART");
            // The part node's ID is not known ahead of time, so NodeId finds it by the part's name
            // in the expanded HTML. This second callback carries the state that the first Expand
            // stored.
            Assert.Contains(">Diameter<", page.Expand(SpcPage.NodeId(parts, part), "TREE_PART" + partID));
            Assert.Contains(">" + workset + "<", page.Expand("0_3", "TREEROOT_WORK"));
            Assert.Contains(">" + analysis + "<", page.Expand("0_4", "TREEROOT_ANYS"));
            Assert.Contains(">" + trace + "<", page.Expand("0_5", "TREEROOT_TRAC"));
            Assert.Contains(">" + gage + "<", page.Expand("0_6", "TREEROOT_GAGE"));
            // "*" means no child nodes; no documents were seeded.
            Assert.Equal("*", page.Expand("0_7", "TREEROOT_DOCS"));
        }

        [Fact]
        public void UserPanel_RefreshShowsTheUserAndSelectsItsPrivilege()
        {
            string user = Db.Unique("U"), priv = Db.Unique("Priv");
            int privID = Db.Insert("INSERT INTO Privilege (PrivName) VALUES (@p0)", priv);
            int userID = Db.Insert("INSERT INTO [User] (UserName, PrivID) VALUES (@p0, @p1)", user, privID);
            var page = new SpcPage();
            // Posting the button's name with its text is what marks that button as the one that
            // was clicked.
            page.Post("txtID", userID.ToString(), "btnRefresh_User", "Refresh");
            Assert.Equal(user, page.Value("txtName"));
            // The privilege is shown twice: its ID in a text box and its name as the selected
            // option in a list.
            Assert.Equal(privID.ToString(), page.Value("txtUserPrivID"));
            Assert.Contains("<option selected=\"selected\" value=\"" + priv + "\">", page.Html);
            // The reply includes a script call for the user node type.
            Assert.Contains("SetEnabled('TREE_USER');", page.Html);
        }

        [Fact]
        public void UserPanel_SaveRenamesTheUser()
        {
            // The row is added under the old name, and the new name is posted, so each name can be
            // told apart.
            string name = Db.Unique("U"), old = Db.Unique("U");
            int userID = Db.Insert("INSERT INTO [User] (UserName) VALUES (@p0)", old);
            string html = new SpcPage().Post("txtID", userID.ToString(), "txtName", name, "btnSave", "Save");
            Assert.Equal(name, Db.Scalar("SELECT UserName FROM [User] WHERE UserID=@p0", userID));
            // The rename script gets the old name, not the new one.
            Assert.Contains("RenameTreeNode('" + old + "');", html);
        }

        [Fact]
        public void SelectingAWorksetNode_ShowsOnlyTheWorksetPanel()
        {
            string workset = Db.Unique("WS");
            Db.Insert("INSERT INTO Workset (WorksetName) VALUES (@p0)", workset);
            var page = new SpcPage();
            // Expands the workset category so the node exists and the event validation it needs is
            // stored, then looks up the new workset's node ID by name.
            string node = SpcPage.NodeId(page.Expand("0_3", "TREEROOT_WORK"), workset);
            // __EVENTTARGET and __EVENTARGUMENT are the WebForms postback fields; "sel|" followed
            // by a node ID selects that node.
            page.Post("__EVENTTARGET", "TreeView1", "__EVENTARGUMENT", "sel|" + node);
            Assert.True(page.Shows("Panel_Work"));
            // Shows only checks that an ID is present, so a panel counts as hidden only when it is
            // not rendered at all.
            Assert.False(page.Shows("Panel_User") || page.Shows("Panel_Priv") || page.Shows("Panel_Anys"));
        }

        [Fact]
        public void WorksetPanel_RefreshShowsTheName()
        {
            string workset = Db.Unique("WS");
            int id = Db.Insert("INSERT INTO Workset (WorksetName) VALUES (@p0)", workset);
            var page = new SpcPage();
            // Workset controls sit inside qaWS: the posted name uses "$", while the rendered ID
            // read on the next line uses "_".
            page.Post("qaWS$txtWorksetID", id.ToString(), "qaWS$btnRefresh_Workset", "Refresh");
            Assert.Equal(workset, page.Value("qaWS_txtWorksetName"));
            Assert.Contains("SetEnabled('TREE_WORK');", page.Html);
        }

        [Fact]
        public void WorksetPanel_SaveRenamesTheWorkset()
        {
            string name = Db.Unique("WS"), old = Db.Unique("WS");
            int id = Db.Insert("INSERT INTO Workset (WorksetName) VALUES (@p0)", old);
            string html = new SpcPage().Post("qaWS$txtWorksetID", id.ToString(), "qaWS$txtWorksetName", name, "qaWS$btnSave_Workset", "Save");
            Assert.Equal(name, Db.Scalar("SELECT WorksetName FROM Workset WHERE WorksetID=@p0", id));
            Assert.Contains("RenameTreeNode('" + old + "');", html);
        }

        [Fact]
        public void AnalysisPanel_RefreshShowsTheName()
        {
            string analysis = Db.Unique("A");
            int id = Db.Insert("INSERT INTO Analysis (AnalysisName) VALUES (@p0)", analysis);
            var page = new SpcPage();
            page.Post("qaAnys$txtAnalysisID", id.ToString(), "qaAnys$btnRefresh_Analysis", "Refresh");
            Assert.Equal(analysis, page.Value("qaAnys_txtAnalysisName"));
            Assert.Contains("SetEnabled('TREE_ANYS');", page.Html);
        }

        [Fact]
        public void AnalysisPanel_SaveRenamesTheAnalysis()
        {
            string name = Db.Unique("A"), old = Db.Unique("A");
            int id = Db.Insert("INSERT INTO Analysis (AnalysisName) VALUES (@p0)", old);
            string html = new SpcPage().Post("qaAnys$txtAnalysisID", id.ToString(), "qaAnys$txtAnalysisName", name, "qaAnys$btnSave_Analysis", "Save");
            Assert.Equal(name, Db.Scalar("SELECT AnalysisName FROM Analysis WHERE AnalysisID=@p0", id));
            Assert.Contains("RenameTreeNode('" + old + "');", html);
        }

        [Fact]
        public void GetDatabaseVersion_AnswersAsAPageMethod()
        {
            using (var wc = new WebClient())
            {
                // With a JSON content type the request reaches the page method, and the answer is
                // wrapped in a "d" member.
                wc.Headers["Content-Type"] = "application/json; charset=utf-8";
                Assert.Equal("{\"d\":\"3.43 (051)\"}", wc.UploadString(Web.Url + "SpcPage.aspx/GetDatabaseVersion", "{}"));
            }
        }

        // A blank or non-numeric ID stops each refresh before the database. An unknown ID loads no
        // name; the user and workset refreshes still send their SetEnabled script, the analysis one does not.
        [Theory]
        [InlineData("txtID", "btnRefresh_User", "txtName", "TREE_USER", "abc", false)]
        [InlineData("txtID", "btnRefresh_User", "txtName", "TREE_USER", "999999", true)]
        [InlineData("qaWS$txtWorksetID", "qaWS$btnRefresh_Workset", "qaWS_txtWorksetName", "TREE_WORK", "abc", false)]
        [InlineData("qaWS$txtWorksetID", "qaWS$btnRefresh_Workset", "qaWS_txtWorksetName", "TREE_WORK", "999999", true)]
        [InlineData("qaAnys$txtAnalysisID", "qaAnys$btnRefresh_Analysis", "qaAnys_txtAnalysisName", "TREE_ANYS", "abc", false)]
        [InlineData("qaAnys$txtAnalysisID", "qaAnys$btnRefresh_Analysis", "qaAnys_txtAnalysisName", "TREE_ANYS", "999999", false)]
        public void Refresh_WithoutAKnownID_LoadsNothing(string idField, string button, string nameBox, string type, string id, bool enables)
        {
            var page = new SpcPage();
            page.Post(idField, id, button, "Refresh");
            // Value gives "" both for an empty box and for an input with no value attribute.
            Assert.Equal("", page.Value(nameBox));
            // The expected flag differs by panel, as the comment above the test describes.
            Assert.Equal(enables, page.Html.Contains("SetEnabled('" + type + "');"));
        }

        // Saves with a non-numeric or unknown ID change nothing and rename no tree node.
        [Theory]
        [InlineData("txtID", "txtName", "btnSave", "abc")]
        [InlineData("txtID", "txtName", "btnSave", "999999")]
        [InlineData("qaWS$txtWorksetID", "qaWS$txtWorksetName", "qaWS$btnSave_Workset", "999999")]
        [InlineData("qaAnys$txtAnalysisID", "qaAnys$txtAnalysisName", "qaAnys$btnSave_Analysis", "abc")]
        [InlineData("qaAnys$txtAnalysisID", "qaAnys$txtAnalysisName", "qaAnys$btnSave_Analysis", "999999")]
        public void Save_WithoutAKnownID_ChangesNothing(string idField, string nameField, string button, string id)
        {
            // A fresh name cannot already exist, so a count of 0 in all three tables shows that no
            // save wrote it anywhere.
            string name = Db.Unique("N");
            string html = new SpcPage().Post(idField, id, nameField, name, button, "Save");
            Assert.DoesNotContain("RenameTreeNode('", html);
            foreach (string sql in new[] { "SELECT COUNT(*) FROM [User] WHERE UserName=@p0", "SELECT COUNT(*) FROM Workset WHERE WorksetName=@p0", "SELECT COUNT(*) FROM Analysis WHERE AnalysisName=@p0" })
                Assert.Equal(0, System.Convert.ToInt32(Db.Scalar(sql, name)));
        }

        // Only workset nodes switch panels: selecting the root leaves every panel shown.
        [Fact]
        public void SelectingTheRoot_LeavesThePanels()
        {
            var page = new SpcPage();
            // "sel|0" selects the root node itself.
            page.Post("__EVENTTARGET", "TreeView1", "__EVENTARGUMENT", "sel|0");
            Assert.True(page.Shows("Panel_User") && page.Shows("Panel_Priv") && page.Shows("Panel_Work") && page.Shows("Panel_Anys"));
        }
    }
}
