/*
 * Main page that hosts a tree view and several update panels for editing users and worksets. A
 * clsTree helper fills the tree's root on the first request and fills child nodes on demand later.
 * Node values encode a nine-character type code followed by a numeric ID, and selecting a node
 * switches which panels are shown. The user panel's refresh and save handlers read the ID from
 * txtID, load the user through the database object, and register startup scripts that enable or
 * rename tree nodes on the client.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Collections.Generic;
using System.Web.Services;
using MIMENO;
using System.Security.Cryptography;

namespace QAChartWeb
{
    public partial class SpcPage : System.Web.UI.Page
    {
        /// <summary>
        /// Backing field for Tree; Page_Load replaces it with a new instance on every request.
        /// </summary>
        private clsTree mTree;
        private clsTree Tree
        {
            get
            {
                if (mTree == null)
                {
                    mTree = new clsTree();
                }

                // Init runs on every read, not just on creation, so the helper is always bound to
                // this request's TreeView1.
                mTree.Init(TreeView1);
                return mTree;
            }

            set
            {
                mTree = value;
            }
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            // A fresh helper each request; on postbacks it is left without Init, and the Tree
            // getter does that binding when it is read.
            mTree = new clsTree();

            if (this.Page.IsPostBack)
            {
                return;
            }

            // Initialize
            mTree.Init(TreeView1);

            //Populate the Tree.
            mTree.PopulateRoot();

            // Client handlers are attached only on the first load; on postbacks the attributes are
            // expected to come back through view state.
            TreeView1.Attributes.Add("ondblclick", "TVDoubleClick();");
            TreeView1.Attributes.Add("onclick", "return OnTreeClick(event)");
        }

        [WebMethod]
        public static string GetDatabaseVersion()
        {
            // Returns a fixed string without touching the database.
            return "3.43 (051)";
        }

        protected void TreeView1_SelectedNodeChanged(object sender, EventArgs e)
        {
            string strText = TreeView1.SelectedNode.Text;
            string strValue = TreeView1.SelectedNode.Value;

            // For a value such as TREE_WORK12, the first nine characters give TREE_WORK and the
            // rest parses to 12; shorter values or non-numeric tails are ignored.
            if (strValue.Length < 9) return;
            string strType = "";
            strType = strValue.Substring(0, 9);
            string strRight = "";
            strRight = TreeView1.SelectedNode.Value.Substring(9);

            int lValue = 0;
            if (!int.TryParse(strRight, out lValue)) return;

            switch (strType)
            {
                // Only the workset type is handled: other panels are hidden and the workset panel
                // is shown.
                case "TREE_WORK":
                    Panel_Anys.Visible = false;
                    Panel_User.Visible = false;
                    Panel_Priv.Visible = false;
                    Panel_Work.Visible = true;

                    MIMENO.clsQADatabase api = new clsQADatabase(false);
                    api.GetDatabaseFromConfig();
                    api.Worksets.Populate(lValue);

                    break;
            }


        }

        // Lazy loading / populate on demand.
        protected void TreeView1_TreeNodePopulate(object sender, TreeNodeEventArgs e)
        {
            // Creates and binds the helper if it is missing; Tree.PopulateNode then calls Init
            // again through the getter.
            if (mTree == null)
            {
                mTree = new clsTree();
                mTree.Init(TreeView1);
            }


            Tree.PopulateNode(e);
        }



        protected void btnSave_Click(object sender, EventArgs e)
        {
            System.Web.UI.WebControls.Button saveBtn = sender as Button;

            if (saveBtn.CommandName == "SaveUser")
            {
                string strID = txtID.Value;
                int lID = 0;
                if (!int.TryParse(strID, out lID)) return;

                MIMENO.clsQADatabase api = new clsQADatabase(false);
                api.GetDatabaseFromConfig();
                if (api.Users.Populate(lID))
                {
                    // Captured before the save so the script can find the node that still shows
                    // the old name.
                    string strOldName = api.Users[0].UserName;

                    MIMENO.QAUser user = api.Users[0];
                    user.UserName = txtName.Value;
                    user.Save(false);

                    TreeNode userNode = new TreeNode();

                    userNode = TreeView1.FindNode("TREEROOT");  // ROOT Node.

                    // The encoding escapes quotes in the name so it stays inside the single-quoted
                    // literal.
                    string strScript = "RenameTreeNode('" + HttpUtility.JavaScriptStringEncode(strOldName) + "');";

                    ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
                }
            }
        }

        protected void btnRefresh_Click(object sender, EventArgs e)
        {
            System.Web.UI.WebControls.Button refreshBtn = sender as Button;

            // Dispatches on the button's CommandName; any value other than RefreshUser does
            // nothing.
            switch (refreshBtn.CommandName)
            {
                case "RefreshUser":
                    RefreshUser();
                    break;
            }
        }

        protected void RefreshUser()
        {
            System.Threading.Thread.Sleep(1000); // for testing...

            string strID = txtID.Value;
            int lID = 0;
            if (!int.TryParse(strID, out lID)) return;

            //******************************************************************
            // Get Users
            //******************************************************************
            long lPrivID = 0;
            MIMENO.clsQADatabase api = new MIMENO.clsQADatabase(false);
            api.GetDatabaseFromConfig();
            if (api.Users.Populate(lID))
            {
                MIMENO.QAUser user = api.Users[0];
                string strName = user.UserName;
                txtName.Value = strName;
                // A fixed mask is shown in place of the stored password.
                txtPassword.Value = "*******";
                txtUserPrivID.Value = user.PrivID.ToString();
                // Stays 0 when no user is found, so a privilege is preselected only if one has ID
                // 0.
                lPrivID = user.PrivID;
            }

            //******************************************************************
            // Get Privilege List, finding index of User's priviledge and selecting it.
            //******************************************************************

            int lTheIndex = -1;
            // The list is rebuilt from scratch each refresh, so it never keeps stale entries.
            PrivList.Items.Clear();

            api.Privileges.Populate();
            foreach (QAPriv priv in api.Privileges)
            {
                PrivList.Items.Add(priv.Name);

                if (lPrivID == priv.ID)
                {
                    // With privilege IDs 3, 5, 9 and a user PrivID of 5, this stores index 1; if
                    // IDs repeat, the last match wins.
                    lTheIndex = PrivList.Items.Count - 1;  // save position.
                }
            }

 
            if (lTheIndex >= 0)
            {
                PrivList.Items[lTheIndex].Selected = true; // select item at position.                   
            }

            //******************************************************************
            // Enable Tree Node
            //******************************************************************
            string strScript = "SetEnabled(\'" + "TREE_USER" + "\');";

            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
        }
    }
}
