namespace QAChartWeb {
    
    
    public partial class DefineTrace {
        
        /// <summary>
        /// btnRefresh_Trace control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Trace;

        /// <summary>
        /// btnSave_Trace control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Trace;

        /// <summary>
        /// txtTraceID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtTraceID;

        /// <summary>
        /// txtTraceName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtTraceName;
    }
}
