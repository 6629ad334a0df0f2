namespace QAChartWeb {
    
    
    public partial class DefineGage {
        
        /// <summary>
        /// btnRefresh_Gage control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnRefresh_Gage;

        /// <summary>
        /// btnSave_Gage control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button btnSave_Gage;

        /// <summary>
        /// txtGageID control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtGageID;

        /// <summary>
        /// txtGageName control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlInputText txtGageName;
    }
}
