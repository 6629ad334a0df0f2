namespace QAChartWeb {
    
    
    public partial class startpage {
        
        /// <summary>
        /// form1 control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        /// <summary>
        /// ScriptManager1 control.
        /// </summary>
        protected global::System.Web.UI.ScriptManager ScriptManager1;

        /// <summary>
        /// imgChart control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Image imgChart;

        /// <summary>
        /// txtXML control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox txtXML;
    }
}
