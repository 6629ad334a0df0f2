/*
 * Code-behind for a user control whose Page_Load handler is empty, so loading the control runs no
 * code of its own.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace QAChartWeb
{
   public partial class DefineDocument : System.Web.UI.UserControl
   {
      protected void Page_Load(object sender, EventArgs e)
      {

      }
   }
}
