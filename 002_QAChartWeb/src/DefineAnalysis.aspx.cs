/*
 * Code-behind for the analysis editor control, which loads one analysis record by the ID in
 * txtAnalysisID and saves a renamed one. Both handlers parse the ID, build a database object and
 * fetch the record through api.Analysis.Populate, stopping quietly if the ID is not an integer or
 * no record comes back. After their work they register a startup script that calls client-side
 * tree functions: refresh enables the analysis tree node, save renames the node that still carries
 * the old name.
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
    public partial class DefineAnalysis : System.Web.UI.UserControl
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        protected void btnRefresh_Click(object sender, EventArgs e)
        {
            // Blocks the request thread for two seconds before any work, so every refresh takes at
            // least that long.
            System.Threading.Thread.Sleep(2000);
            string strID = txtAnalysisID.Value;
            int lID = 0;
            if (!int.TryParse(strID, out lID)) return;


            // Built with true and with no GetDatabaseFromConfig call, unlike the workset control,
            // which passes false and then loads settings from config.
            MIMENO.clsQADatabase api = new MIMENO.clsQADatabase(true);

            //******************************************************************
            // Get Analysis detail
            //******************************************************************
            MIMENO.QAAnalysis item = null;
            // Populate here returns the record itself or null, rather than a success flag.
            item = api.Analysis.Populate(lID);
            if (item == null) return;

            string strNewName = item.Name;
            txtAnalysisName.Value = strNewName;

            //******************************************************************
            // Enable Tree Node
            //******************************************************************
            string strScript = "SetEnabled(\'" + "TREE_ANYS" + "\');";

            // Under the key "script" for this control's type, only the first such registration in
            // a request is kept.
            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
        }

        protected void btnSave_Click(object sender, EventArgs e)
        {
            System.Web.UI.WebControls.Button saveBtn = sender as Button;

            if (saveBtn.CommandName == "SaveAnalysis")
            {
                string strID = txtAnalysisID.Value;
                int lID = 0;
                if (!int.TryParse(strID, out lID)) return;

                MIMENO.clsQADatabase api = new MIMENO.clsQADatabase(true);
                MIMENO.QAAnalysis item = null;
                item = api.Analysis.Populate(lID);
                if (item == null) return;

                // Captured before the save, from the loaded record, so it is the name the tree shows.
                string strOld = item.Name;

                item.Name = txtAnalysisName.Value;
                item.Save(false);

                // JavaScriptStringEncode escapes quotes and backslashes, so a name such as O'Neil
                // cannot end the single-quoted literal early.
                string strScript = "RenameTreeNode('" + HttpUtility.JavaScriptStringEncode(strOld) + "');";

                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "script", strScript, true);
            }
        }

    }
}
