#pragma warning disable 1591

namespace QAChartWeb.QAServiceReference {
    using System.Data;
    using System.Web.Services;
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace = "http://www.lantelin.example/", ConfigurationName = "QAServiceReference.QAServiceSoap")]
    public interface QAServiceSoap {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/ServiceCheck", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string ServiceCheck();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadPrivileges", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        bool UploadPrivileges(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadPrivilegesDebug", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string UploadPrivilegesDebug(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadUsers", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        bool UploadUsers(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadEmails", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        bool UploadEmails(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadTraces", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        bool UploadTraces(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadParts", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string UploadParts(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadChars", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string UploadChars(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UploadData", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        bool UploadData(System.Data.DataSet ds);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/UpdateCustomers", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Data.DataSet UpdateCustomers(System.Data.DataSet custDS);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/getPartNames", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Xml.XmlElement getPartNames();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/getCharNames", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Xml.XmlElement getCharNames(int lPartID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/getUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string getUser(int lUserID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/HelloWorld", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string HelloWorld();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/Multiply", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        long Multiply(int a, int b);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/StringLength", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        long StringLength(string strXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/DoChart", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string DoChart(int lCharID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.lantelin.example/SPC", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string SPC(string strXML);
    }
}
#pragma warning restore 1591
