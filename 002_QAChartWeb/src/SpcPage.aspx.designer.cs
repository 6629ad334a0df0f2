namespace QAChartWeb {
    
    
    public partial class SpcPage {
        
        /// <summary>
        /// form1 control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        /// <summary>
        /// MainScriptManager control.
        /// </summary>
        protected global::System.Web.UI.ScriptManager MainScriptManager;

        /// <summary>
        /// TreeView1 control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TreeView TreeView1;

        /// <summary>
        /// txtTEMP control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox txtTEMP;

        /// <summary>
        /// UpdateProgress1 control.
        /// </summary>
        protected global::System.Web.UI.UpdateProgress UpdateProgress1;

        /// <summary>
        /// Panel_Char control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel Panel_Char;

        /// <summary>
        /// qaChart control.
        /// </summary>
        protected global::QAChartWeb.Chart qaChart;

        /// <summary>
        /// div_chartab control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel div_chartab;

        /// <summary>
        /// TabContainer1 control.
        /// </summary>
        protected global::AjaxControlToolkit.TabContainer TabContainer1;

        /// <summary>
        /// TabPanel1 control.
        /// </summary>
        protected global::AjaxControlToolkit.TabPanel TabPanel1;

        /// <summary>
        /// TabPanel2 control.
        /// </summary>
        protected global::AjaxControlToolkit.TabPanel TabPanel2;

        /// <summary>
        /// Image2 control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Image Image2;

        /// <summary>
        /// TabPanel3 control.
        /// </summary>
        protected global::AjaxControlToolkit.TabPanel TabPanel3;

        /// <summary>
        /// TabPanel4 control.
        /// </summary>
        protected global::AjaxControlToolkit.TabPanel TabPanel4;

        /// <summary>
        /// Panel_User control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel Panel_User;

        /// <summary>
        /// txtXML control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox txtXML;

        /// <summary>
        /// btnRefresh_User control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_User;

        /// <summary>
        /// btnSave control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave;

        /// <summary>
        /// txtID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtID;

        /// <summary>
        /// txtName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtName;

        /// <summary>
        /// txtPassword control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPassword;

        /// <summary>
        /// txtUserPrivID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtUserPrivID;

        /// <summary>
        /// PrivList control.
        /// </summary>
        protected global::System.Web.UI.WebControls.DropDownList PrivList;

        /// <summary>
        /// Panel_Priv control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel Panel_Priv;

        /// <summary>
        /// txtPrivID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPrivID;

        /// <summary>
        /// txtPrivName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPrivName;

        /// <summary>
        /// Panel_Work control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel Panel_Work;

        /// <summary>
        /// qaWS control.
        /// </summary>
        protected global::QAChartWeb.DefineWorkset qaWS;

        /// <summary>
        /// Panel_Anys control.
        /// </summary>
        protected global::System.Web.UI.UpdatePanel Panel_Anys;

        /// <summary>
        /// qaAnys control.
        /// </summary>
        protected global::QAChartWeb.DefineAnalysis qaAnys;
    }
}
