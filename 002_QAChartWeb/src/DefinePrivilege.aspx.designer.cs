namespace QAChartWeb {
    
    
    public partial class DefinePrivilege {
        
        /// <summary>
        /// btnRefresh_Priv control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Priv;

        /// <summary>
        /// btnSave_Prvi control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Prvi;

        /// <summary>
        /// txtPrivID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPrivID;

        /// <summary>
        /// txtPrivName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPrivName;
    }
}
