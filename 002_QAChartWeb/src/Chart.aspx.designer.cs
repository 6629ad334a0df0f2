namespace QAChartWeb {
    
    
    public partial class Chart {
        
        /// <summary>
        /// btnDraw control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnDraw;

        /// <summary>
        /// btnChart control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnChart;

        /// <summary>
        /// btnRefresh control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh;

        /// <summary>
        /// txtCharID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtCharID;

        /// <summary>
        /// txtCharXML control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox txtCharXML;
    }
}
