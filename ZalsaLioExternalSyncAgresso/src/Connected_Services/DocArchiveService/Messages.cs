/*
 * SOAP message and data contracts for the document archive service, all in the one XML namespace
 * that Ns holds. Each operation pairs a request type with a response type. The request's Body
 * carries a request object and WSCredentials, and the response's Body holds a single field named
 * after the operation plus Result. For CheckOut and CancelCheckOut, unwrapped message contracts
 * make the body object itself the top element of the SOAP body. The data contracts inside set the
 * element order and drop null members.
 */
namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService {
    using System.Runtime.Serialization;
    using System.ServiceModel;

    // The message and data types Reference.cs names. CheckOut, CancelCheckOut and About, the
    // operations this part calls, carry their SOAP shape (elements in the service namespace);
    // the other operations' types only hold the fields the client sets and reads.
    static class Ns { public const string Value = "http://services.agresso.com/DocArchiveService/DocArchiveV201101"; }

    /// <summary>
    /// Credentials go out as Username, Client, Password in that order. EmitDefaultValue = false
    /// leaves a null member out of the XML entirely instead of writing a nil element.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class WSCredentials {
        [DataMember(EmitDefaultValue = false, Order = 0)] public string Username { get; set; }
        [DataMember(EmitDefaultValue = false, Order = 1)] public string Client { get; set; }
        [DataMember(EmitDefaultValue = false, Order = 2)] public string Password { get; set; }
    }

    /// <summary>
    /// Identifies the document by type and id. As with the credentials, the Order values put
    /// DocType before DocId on the wire.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class DocumentRequest {
        [DataMember(EmitDefaultValue = false, Order = 0)] public string DocType { get; set; }
        [DataMember(EmitDefaultValue = false, Order = 1)] public string DocId { get; set; }
    }

    /// <summary>
    /// FileContent is reached from a checkout reply through CheckOutResult and then Revision. With
    /// a single member no Order is needed.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class DocumentRevision { [DataMember(EmitDefaultValue = false)] public string FileContent { get; set; } }

    [DataContract(Namespace = Ns.Value)]
    public class DocumentRevisionResponse { [DataMember(EmitDefaultValue = false)] public DocumentRevision Revision { get; set; } }

    /// <summary>
    /// Empty contract that serves as the CancelCheckOut result and as the plain CheckIn and
    /// AddDocumentLink results. It has no members for a reply to fill.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class Response { }

    /// <summary>
    /// Unlike the types above, these four and the plain operation types further down carry no
    /// contract attributes.
    /// </summary>
    public class DocumentTypeRequest { }
    public class DocumentTypeResponse { }
    public class DocumentPropertiesRequest { }
    public class DocumentPropertiesResponse { }

    /// <summary>
    /// IsWrapped = false adds no operation wrapper. The Body member, named CheckOut in the service
    /// namespace, becomes the top element of the SOAP body, with request and then credentials as
    /// its children.
    /// </summary>
    [MessageContract(IsWrapped = false)]
    public class CheckOutRequest { [MessageBodyMember(Name = "CheckOut", Namespace = Ns.Value, Order = 0)] public CheckOutRequestBody Body; }

    [DataContract(Namespace = Ns.Value)]
    public class CheckOutRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)] public DocumentRequest request;
        [DataMember(EmitDefaultValue = false, Order = 1)] public WSCredentials credentials;
    }

    [MessageContract(IsWrapped = false)]
    public class CheckOutResponse { [MessageBodyMember(Name = "CheckOutResponse", Namespace = Ns.Value, Order = 0)] public CheckOutResponseBody Body; }

    /// <summary>
    /// The checked-out file is read as Body.CheckOutResult.Revision.FileContent, and each step on
    /// that path is a reference that can be null.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class CheckOutResponseBody { [DataMember(EmitDefaultValue = false, Order = 0)] public DocumentRevisionResponse CheckOutResult; }

    [MessageContract(IsWrapped = false)]
    public class CancelCheckOutRequest { [MessageBodyMember(Name = "CancelCheckOut", Namespace = Ns.Value, Order = 0)] public CancelCheckOutRequestBody Body; }

    /// <summary>
    /// Same fields and order as the CheckOut body, so one DocumentRequest and one set of
    /// credentials can serve both calls.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class CancelCheckOutRequestBody {
        [DataMember(EmitDefaultValue = false, Order = 0)] public DocumentRequest request;
        [DataMember(EmitDefaultValue = false, Order = 1)] public WSCredentials credentials;
    }

    [MessageContract(IsWrapped = false)]
    public class CancelCheckOutResponse { [MessageBodyMember(Name = "CancelCheckOutResponse", Namespace = Ns.Value, Order = 0)] public CancelCheckOutResponseBody Body; }

    /// <summary>
    /// The cancel reply's result is the empty Response, so it carries no values back to the caller.
    /// </summary>
    [DataContract(Namespace = Ns.Value)]
    public class CancelCheckOutResponseBody { [DataMember(EmitDefaultValue = false, Order = 0)] public Response CancelCheckOutResult; }

    [MessageContract(IsWrapped = false)]
    public class AboutRequest { [MessageBodyMember(Name = "About", Namespace = Ns.Value, Order = 0)] public AboutRequestBody Body; }

    public class GetDocumentTypesRequest { public GetDocumentTypesRequestBody Body; }
    public class GetDocumentTypesRequestBody { public DocumentTypeRequest request; public WSCredentials credentials; }
    public class GetDocumentTypesResponse { public GetDocumentTypesResponseBody Body; }
    public class GetDocumentTypesResponseBody { public DocumentTypeResponse GetDocumentTypesResult; }
    public class GetDocumentPropertiesRequest { public GetDocumentPropertiesRequestBody Body; }
    public class GetDocumentPropertiesRequestBody { public DocumentPropertiesRequest request; public WSCredentials credentials; }
    public class GetDocumentPropertiesResponse { public GetDocumentPropertiesResponseBody Body; }
    public class GetDocumentPropertiesResponseBody { public DocumentPropertiesResponse GetDocumentPropertiesResult; }
    public class GetDocumentRevisionRequest { public GetDocumentRevisionRequestBody Body; }
    public class GetDocumentRevisionRequestBody { public DocumentRequest request; public WSCredentials credentials; }
    public class GetDocumentRevisionResponse { public GetDocumentRevisionResponseBody Body; }
    public class GetDocumentRevisionResponseBody { public DocumentRevisionResponse GetDocumentRevisionResult; }
    /// <summary>
    /// AddDocument and CheckIn send a DocumentRevision, the type that carries FileContent. The read
    /// operations send a DocumentRequest naming DocType and DocId.
    /// </summary>
    public class AddDocumentRequest { public AddDocumentRequestBody Body; }
    public class AddDocumentRequestBody { public DocumentRevision newDocument; public WSCredentials credentials; }
    public class AddDocumentResponse { public AddDocumentResponseBody Body; }
    public class AddDocumentResponseBody { public DocumentPropertiesResponse AddDocumentResult; }
    public class CheckInRequest { public CheckInRequestBody Body; }
    public class CheckInRequestBody { public DocumentRevision request; public WSCredentials credentials; }
    public class CheckInResponse { public CheckInResponseBody Body; }
    public class CheckInResponseBody { public Response CheckInResult; }
    public class AddDocumentLinkRequest { public AddDocumentLinkRequestBody Body; }
    public class AddDocumentLinkRequestBody { public DocumentPropertiesRequest request; public WSCredentials credentials; }
    public class AddDocumentLinkResponse { public AddDocumentLinkResponseBody Body; }
    public class AddDocumentLinkResponseBody { public Response AddDocumentLinkResult; }
}
