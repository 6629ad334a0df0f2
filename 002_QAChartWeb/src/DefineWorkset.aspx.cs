/*
 * Code-behind for the workset editor control, which shows and renames one workset chosen by the ID
 * in txtWorksetID. Each handler parses the ID, creates a database object, loads its connection
 * settings from config, and fills api.Worksets with the matching record, then reads the first
 * entry. Refresh copies the name into txtWorksetName and registers a script that enables the
 * workset tree node. Save writes the new name and registers a script that renames the tree node
 * that still bears the old name.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace QAChartWeb
{
    public partial class DefineWorkset : System.Web.UI.UserControl
    {
        protected void Page_Load(object sender, EventArgs e)
        {
        }

        protected void btnRefresh_Click(object sender, EventArgs e)
        {
            System.Threading.Thread.Sleep(2000); // for testing...

            // A blank or non-numeric ID ends the handler here, with no script sent.
            string strID = txtWorksetID.Value;
            int lID = 0;
            if (!int.TryParse(strID, out lID)) return;


            MIMENO.clsQADatabase api = new MIMENO.clsQADatabase(false);
            api.GetDatabaseFromConfig();
            //******************************************************************
            // Get Workset detail
            //******************************************************************
            MIMENO.QAWorkset item = null;
            // Populate returns a success flag and puts results in the collection; index 0 is read
            // only when it reports success.
            if (api.Worksets.Populate(lID))
            {
                item = api.Worksets[0];

                string strNewName = item.WorksetName;
                txtWorksetName.Value = strNewName;
            }

            //******************************************************************
            // Enable Tree Node
            //******************************************************************
            string strScript = "SetEnabled(\'" + "TREE_WORK" + "\');";

            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
        }

        protected void btnSave_Click(object sender, EventArgs e)
        {
            System.Web.UI.WebControls.Button saveBtn = sender as Button;

            if (saveBtn.CommandName == "SaveWorkset")
            {
                string strID = txtWorksetID.Value;
                int lID = 0;
                if (!int.TryParse(strID, out lID)) return;

                MIMENO.clsQADatabase api=new MIMENO.clsQADatabase(false);
                api.GetDatabaseFromConfig();
                if (api.Worksets.Populate(lID))
                {
                    // Read before the name is changed, so the client-side script can find the node
                    // that still shows it.
                    string strOld = api.Worksets[0].WorksetName;

                    MIMENO.QAWorkset item=api.Worksets[0];
                    item.WorksetName = txtWorksetName.Value;
                    item.Save(false);

                    string strScript = "RenameTreeNode('" + HttpUtility.JavaScriptStringEncode(strOld) + "');";

                    ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
                }
            }
        }

    }
}
