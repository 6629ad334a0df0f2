namespace QAChartWeb {
    
    
    public partial class DefineWorkset {
        
        /// <summary>
        /// btnRefresh_Workset control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Workset;

        /// <summary>
        /// btnSave_Workset control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Workset;

        /// <summary>
        /// txtWorksetID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtWorksetID;

        /// <summary>
        /// txtWorksetName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtWorksetName;
    }
}
