namespace ZalsaLio.ExternalSync.BriljantAsp.Connected_Services.BriljantAspSoap
{
    using System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="Briljant", ConfigurationName="BriljantAspSoap.BriljantASPSoap")]
    public interface BriljantASPSoap
    {
        [System.ServiceModel.OperationContractAttribute(Action="Briljant/GetData", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Data.DataTable GetData(string strDb, int iID, string strSQL);
        
        [System.ServiceModel.OperationContractAttribute(Action="Briljant/GetData", ReplyAction="*")]
        System.Threading.Tasks.Task<System.Data.DataTable> GetDataAsync(string strDb, int iID, string strSQL);
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class BriljantASPSoapClient : System.ServiceModel.ClientBase<ZalsaLio.ExternalSync.BriljantAsp.Connected_Services.BriljantAspSoap.BriljantASPSoap>, ZalsaLio.ExternalSync.BriljantAsp.Connected_Services.BriljantAspSoap.BriljantASPSoap
    {
        
        public BriljantASPSoapClient()
        {
        }
        
        public BriljantASPSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }
        
        public BriljantASPSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public BriljantASPSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public BriljantASPSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }
        
        public System.Data.DataTable GetData(string strDb, int iID, string strSQL)
        {
            return base.Channel.GetData(strDb, iID, strSQL);
        }
        
        public System.Threading.Tasks.Task<System.Data.DataTable> GetDataAsync(string strDb, int iID, string strSQL)
        {
            return base.Channel.GetDataAsync(strDb, iID, strSQL);
        }
    }
}
