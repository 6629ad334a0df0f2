namespace QAChartWeb
{
   public partial class DefineDocument
   {
      protected global::System.Web.UI.WebControls.Button btnRefresh_Document;
      protected global::System.Web.UI.WebControls.Button btnSave_Document;
      protected global::System.Web.UI.HtmlControls.HtmlInputText txtDocumentID;
      protected global::System.Web.UI.HtmlControls.HtmlInputText txtDocumentName;
   }
}
