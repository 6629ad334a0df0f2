namespace QAChartWeb {
    
    
    public partial class DefinePart {
        
        /// <summary>
        /// btnRefresh_Part control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Part;

        /// <summary>
        /// btnSave_Part control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Part;

        /// <summary>
        /// txtPartID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPartID;

        /// <summary>
        /// txtPartName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtPartName;
    }
}
