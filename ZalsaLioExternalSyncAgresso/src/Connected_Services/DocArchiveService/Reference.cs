namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService {
    using System.Runtime.Serialization;
    using System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class AboutRequestBody {
        
        public AboutRequestBody() {
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class AboutResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="AboutResponse", Namespace="http://services.agresso.com/DocArchiveService/DocArchiveV201101", Order=0)]
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponseBody Body;
        
        public AboutResponse() {
        }
        
        public AboutResponse(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponseBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://services.agresso.com/DocArchiveService/DocArchiveV201101")]
    public class AboutResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public string AboutResult;
        
        public AboutResponseBody() {
        }
        
        public AboutResponseBody(string AboutResult) {
            this.AboutResult = AboutResult;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://services.agresso.com/DocArchiveService/DocArchiveV201101", ConfigurationName="DocArchiveService.DocArchiveV201101")]
    public interface DocArchiveV201101 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentTypes" +
            "", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse GetDocumentTypes(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentTypes" +
            "", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse> GetDocumentTypesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentPropert" +
            "ies", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse GetDocumentProperties(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentPropert" +
            "ies", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse> GetDocumentPropertiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentRevisio" +
            "n", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse GetDocumentRevision(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/GetDocumentRevisio" +
            "n", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse> GetDocumentRevisionAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/AddDocument", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse AddDocument(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/AddDocument", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse> AddDocumentAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CheckIn", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse CheckIn(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CheckIn", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse> CheckInAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CheckOut", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse CheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CheckOut", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse> CheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CancelCheckOut", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse CancelCheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/CancelCheckOut", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse> CancelCheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/AddDocumentLink", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse AddDocumentLink(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/AddDocumentLink", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse> AddDocumentLinkAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/About", ReplyAction="*")]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse About(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/DocArchiveService/DocArchiveV201101/About", ReplyAction="*")]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse> AboutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class DocArchiveV201101Client : System.ServiceModel.ClientBase<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101>, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101 {
        
        public DocArchiveV201101Client() {
        }
        
        public DocArchiveV201101Client(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public DocArchiveV201101Client(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public DocArchiveV201101Client(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public DocArchiveV201101Client(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentTypes(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest request) {
            return base.Channel.GetDocumentTypes(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentTypeResponse GetDocumentTypes(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentTypeRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentTypes(inValue);
            return retVal.Body.GetDocumentTypesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentTypesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest request) {
            return base.Channel.GetDocumentTypesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesResponse> GetDocumentTypesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentTypeRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentTypesRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentTypesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentProperties(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest request) {
            return base.Channel.GetDocumentProperties(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesResponse GetDocumentProperties(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentProperties(inValue);
            return retVal.Body.GetDocumentPropertiesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentPropertiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest request) {
            return base.Channel.GetDocumentPropertiesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesResponse> GetDocumentPropertiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentPropertiesRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentPropertiesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentRevision(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest request) {
            return base.Channel.GetDocumentRevision(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevisionResponse GetDocumentRevision(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentRevision(inValue);
            return retVal.Body.GetDocumentRevisionResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.GetDocumentRevisionAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest request) {
            return base.Channel.GetDocumentRevisionAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionResponse> GetDocumentRevisionAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.GetDocumentRevisionRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).GetDocumentRevisionAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.AddDocument(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest request) {
            return base.Channel.AddDocument(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesResponse AddDocument(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevision newDocument, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequestBody();
            inValue.Body.newDocument = newDocument;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).AddDocument(inValue);
            return retVal.Body.AddDocumentResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.AddDocumentAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest request) {
            return base.Channel.AddDocumentAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentResponse> AddDocumentAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevision newDocument, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentRequestBody();
            inValue.Body.newDocument = newDocument;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).AddDocumentAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CheckIn(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest request) {
            return base.Channel.CheckIn(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.Response CheckIn(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevision request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CheckIn(inValue);
            return retVal.Body.CheckInResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CheckInAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest request) {
            return base.Channel.CheckInAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInResponse> CheckInAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevision request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckInRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CheckInAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest request) {
            return base.Channel.CheckOut(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRevisionResponse CheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CheckOut(inValue);
            return retVal.Body.CheckOutResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest request) {
            return base.Channel.CheckOutAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutResponse> CheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CheckOutRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CheckOutAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CancelCheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest request) {
            return base.Channel.CancelCheckOut(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.Response CancelCheckOut(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CancelCheckOut(inValue);
            return retVal.Body.CancelCheckOutResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.CancelCheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest request) {
            return base.Channel.CancelCheckOutAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutResponse> CancelCheckOutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.CancelCheckOutRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).CancelCheckOutAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.AddDocumentLink(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest request) {
            return base.Channel.AddDocumentLink(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.Response AddDocumentLink(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).AddDocumentLink(inValue);
            return retVal.Body.AddDocumentLinkResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.AddDocumentLinkAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest request) {
            return base.Channel.AddDocumentLinkAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkResponse> AddDocumentLinkAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocumentPropertiesRequest request, ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AddDocumentLinkRequestBody();
            inValue.Body.request = request;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).AddDocumentLinkAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.About(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest request) {
            return base.Channel.About(request);
        }
        
        public string About() {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequestBody();
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).About(inValue);
            return retVal.Body.AboutResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101.AboutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest request) {
            return base.Channel.AboutAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutResponse> AboutAsync() {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.AboutRequestBody();
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService.DocArchiveV201101)(this)).AboutAsync(inValue);
        }
    }
}
