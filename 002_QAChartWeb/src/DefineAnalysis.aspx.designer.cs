namespace QAChartWeb {
    
    
    public partial class DefineAnalysis {
        
        /// <summary>
        /// btnRefresh_Analysis control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Analysis;

        /// <summary>
        /// btnSave_Analysis control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Analysis;

        /// <summary>
        /// txtAnalysisID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtAnalysisID;

        /// <summary>
        /// txtAnalysisName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtAnalysisName;
    }
}
