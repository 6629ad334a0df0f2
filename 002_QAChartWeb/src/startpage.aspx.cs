/*
 * Start page that, on every load, reads SampleData.xml from the application folder into the txtXML
 * text box.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.IO;

namespace QAChartWeb
{
    public partial class startpage : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            GetXMLFromFile();
        }

        protected void GetXMLFromFile()
        {
            // MapPath resolves the name against the current request's path, so the file must sit
            // beside this page.
            string strPath = Server.MapPath("SampleData.xml");
            StreamReader objReader = File.OpenText(strPath);
            txtXML.Text = objReader.ReadToEnd();
            objReader.Close();
        }

    }
}
