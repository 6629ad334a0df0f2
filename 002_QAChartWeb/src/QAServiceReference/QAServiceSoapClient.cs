namespace QAChartWeb.QAServiceReference
{
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class QAServiceSoapClient : System.ServiceModel.ClientBase<QAServiceSoap>, QAServiceSoap {
        /// <remarks/>
        public QAServiceSoapClient() {
        }
        
        /// <remarks/>
        public QAServiceSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        /// <remarks/>
        public QAServiceSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public QAServiceSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public QAServiceSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        /// <remarks/>
        public string ServiceCheck() {
            return base.Channel.ServiceCheck();
        }
        
        /// <remarks/>
        public bool UploadPrivileges(System.Data.DataSet ds) {
            return base.Channel.UploadPrivileges(ds);
        }
        
        /// <remarks/>
        public string UploadPrivilegesDebug(System.Data.DataSet ds) {
            return base.Channel.UploadPrivilegesDebug(ds);
        }
        
        /// <remarks/>
        public bool UploadUsers(System.Data.DataSet ds) {
            return base.Channel.UploadUsers(ds);
        }
        
        /// <remarks/>
        public bool UploadEmails(System.Data.DataSet ds) {
            return base.Channel.UploadEmails(ds);
        }
        
        /// <remarks/>
        public bool UploadTraces(System.Data.DataSet ds) {
            return base.Channel.UploadTraces(ds);
        }
        
        /// <remarks/>
        public string UploadParts(System.Data.DataSet ds) {
            return base.Channel.UploadParts(ds);
        }
        
        /// <remarks/>
        public string UploadChars(System.Data.DataSet ds) {
            return base.Channel.UploadChars(ds);
        }
        
        /// <remarks/>
        public bool UploadData(System.Data.DataSet ds) {
            return base.Channel.UploadData(ds);
        }
        
        /// <remarks/>
        public System.Data.DataSet UpdateCustomers(System.Data.DataSet custDS) {
            return base.Channel.UpdateCustomers(custDS);
        }
        
        /// <remarks/>
        public System.Xml.XmlElement getPartNames() {
            return base.Channel.getPartNames();
        }
        
        /// <remarks/>
        public System.Xml.XmlElement getCharNames(int lPartID) {
            return base.Channel.getCharNames(lPartID);
        }
        
        /// <remarks/>
        public string getUser(int lUserID) {
            return base.Channel.getUser(lUserID);
        }
        
        /// <remarks/>
        public string HelloWorld() {
            return base.Channel.HelloWorld();
        }
        
        /// <remarks/>
        public long Multiply(int a, int b) {
            return base.Channel.Multiply(a, b);
        }
        
        /// <remarks/>
        public long StringLength(string strXML) {
            return base.Channel.StringLength(strXML);
        }
        
        /// <remarks/>
        public string DoChart(int lCharID) {
            return base.Channel.DoChart(lCharID);
        }
        
        /// <remarks/>
        public string SPC(string strXML) {
            return base.Channel.SPC(strXML);
        }
    }
}
