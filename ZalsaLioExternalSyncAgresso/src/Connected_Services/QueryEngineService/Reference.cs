/*
 * SOAP client for four query engine operations, serialized with XmlSerializer. The return types
 * let the calls feed one another. A TemplateHeader's TemplateId goes to GetSearchCriteria, and
 * that id, the returned criteria list and the result options together fill InputForTemplateResult
 * for GetTemplateResultAsXML. That call answers with XML text in a string. The client class only
 * forwards each call to the WCF channel.
 */
namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.QueryEngineService {
    using System.ServiceModel;
    using System.Xml;
    using System.Xml.Serialization;

    // Client for the ERP's QueryEngineV201101 SOAP service (document/literal, XmlSerializer), cut
    // to the operations IntegrationHelper calls. Criteria and options read from the service keep
    // the elements this code does not name (Any), so they go back to it whole.
    [ServiceContract(Namespace = Ns.Value, ConfigurationName = "QueryEngineService.QueryEngineV201101")]
    public interface QueryEngineV201101 {
        /// <summary>
        /// Each action is the service namespace plus a slash and the operation name. ReplyAction =
        /// "*" accepts a reply with any action, and SupportFaults = true lets the XmlSerializer
        /// also read SOAP fault details.
        /// </summary>
        [OperationContract(Action = Ns.Value + "/GetTemplateList", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        TemplateList GetTemplateList(string formList, string descrList, WSCredentials credentials);

        [OperationContract(Action = Ns.Value + "/GetSearchCriteria", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        SearchCriteria GetSearchCriteria(long templateId, bool hideUnused, WSCredentials credentials);

        [OperationContract(Action = Ns.Value + "/GetTemplateResultOptions", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        TemplateResultOptions GetTemplateResultOptions(WSCredentials credentials);

        [OperationContract(Action = Ns.Value + "/GetTemplateResultAsXML", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        TemplateResultAsXML GetTemplateResultAsXML(InputForTemplateResult input, WSCredentials credentials);
    }

    /// <summary>
    /// A const so that the attribute arguments above, which must be compile-time constants, can
    /// concatenate it into actions.
    /// </summary>
    static class Ns { public const string Value = "http://services.agresso.com/QueryEngineService/QueryEngineV201101"; }

    /// <summary>
    /// XmlSerializer writes these public fields as elements in this namespace. This type is
    /// separate from the DocArchive and ProjectService WSCredentials.
    /// </summary>
    [XmlType(Namespace = Ns.Value)]
    public class WSCredentials { public string Username; public string Client; public string Password; }

    [XmlType(Namespace = Ns.Value)]
    public class TemplateList { public TemplateHeader[] TemplateHeaderList; }

    [XmlType(Namespace = Ns.Value)]
    public class TemplateHeader { public long TemplateId; public string Name; }

    [XmlType(Namespace = Ns.Value)]
    public class SearchCriteria { public SearchCriteriaProperties[] SearchCriteriaPropertiesList; }

    [XmlType(Namespace = Ns.Value)]
    public class SearchCriteriaProperties {
        public string ColumnName; public string RestrictionType; public string FromValue; public string ToValue;
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(Namespace = Ns.Value)]
    public class TemplateResultOptions { public bool RemoveHiddenColumns; [XmlAnyElement] public XmlElement[] Any; }

    [XmlType(Namespace = Ns.Value)]
    public class InputForTemplateResult {
        /// <summary>
        /// The criteria list has the element type GetSearchCriteria returns, so its entries can be
        /// passed straight in after setting FromValue and ToValue.
        /// </summary>
        public long TemplateId; public TemplateResultOptions TemplateResultOptions; public SearchCriteriaProperties[] SearchCriteriaPropertiesList;
    }

    /// <summary>
    /// TemplateResult holds the result as XML text inside a string, and the serializer does not
    /// parse it further.
    /// </summary>
    [XmlType(Namespace = Ns.Value)]
    public class TemplateResultAsXML { public string TemplateResult; }

    /// <summary>
    /// Each member forwards to Channel, the proxy that ClientBase builds from the named endpoint
    /// configuration and the given address.
    /// </summary>
    public class QueryEngineV201101Client : ClientBase<QueryEngineV201101>, QueryEngineV201101 {
        public QueryEngineV201101Client(string endpointConfigurationName, string remoteAddress) : base(endpointConfigurationName, remoteAddress) { }

        public TemplateList GetTemplateList(string formList, string descrList, WSCredentials credentials) => Channel.GetTemplateList(formList, descrList, credentials);

        public SearchCriteria GetSearchCriteria(long templateId, bool hideUnused, WSCredentials credentials) => Channel.GetSearchCriteria(templateId, hideUnused, credentials);

        public TemplateResultOptions GetTemplateResultOptions(WSCredentials credentials) => Channel.GetTemplateResultOptions(credentials);

        public TemplateResultAsXML GetTemplateResultAsXML(InputForTemplateResult input, WSCredentials credentials) => Channel.GetTemplateResultAsXML(input, credentials);
    }
}
