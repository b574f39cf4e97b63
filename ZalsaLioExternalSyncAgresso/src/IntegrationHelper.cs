/*
 * Wraps five generated WCF service clients (query engine, import, document archive, project and
 * planning) that all use SERVICE_ENDPOINT. A single instance is cached statically, and either
 * Instance overload rebuilds it when any of the six connection values differ. Each client sends
 * the domain user and password as its WCF user name credentials. Calls to the query engine and
 * archive also carry a WSCredentials holding client, user name and password. GetViewDataAsXML runs
 * a named query template and returns its sanitized result, and GetDocument fetches a document
 * revision from the archive.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.DocArchiveService;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.PlanningService;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.QueryEngineService;
using System;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;
using WebServices = ZalsaLio.ExternalSync.Agresso.Connected_Services;

namespace ZalsaLio.ExternalSync.Agresso
{
    class IntegrationHelper
    {
        // Instance can be refreshed on any config change

        // Singleton for now
        private static IntegrationHelper m_instance;

        private string DOMAIN_USER { get; set; }

        private string DOMAIN_PASSWORD { get; set; }

        private string SERVICE_ENDPOINT { get; set; }

        private string USERNAME { get; set; }

        private string PASSWORD { get; set; }

        private string CLIENT { get; set; }

        private WebServices.QueryEngineService.QueryEngineV201101Client QueryEngineService { get; set; }

        private WebServices.ImportService.ImportV200606Client ImportService { get; set; }

        private WebServices.DocArchiveService.DocArchiveV201101Client DocArchiveService { get; set; }

        private WebServices.ProjectService.ProjectClient ProjectService { get; set; }

        private WebServices.PlanningService.PlanningV201302Client PlanningService { get; set; }

        /// <summary>
        /// These are two types with the same values, because each service proxy namespace declares
        /// its own WSCredentials; one goes with query engine calls and the other with archive
        /// calls.
        /// </summary>
        private WebServices.QueryEngineService.WSCredentials QueryCredentials { get; set; }

        private WebServices.DocArchiveService.WSCredentials DocCredentials { get; set; }

        /// <summary>
        /// Returns the cached instance unless any of the six values differ. In that case a new
        /// instance, with new clients, replaces it for every caller.
        /// </summary>
        public static IntegrationHelper Instance(ExternalSyncConfig syncConfig)
        {
            if (m_instance == null || !m_instance.CredentialsMatch(syncConfig))
            {
                m_instance = new IntegrationHelper(syncConfig);
            }
            return m_instance;
        }

        public static IntegrationHelper Instance(string endpoint, string username, string password, string client, string domainUser, string domainPassword)
        {
            if (m_instance == null || !m_instance.CredentialsMatch(endpoint, username, password, client, domainUser, domainPassword))
            {
                m_instance = new IntegrationHelper(endpoint, username, password, client, domainUser, domainPassword);
            }
            return m_instance;
        }

        /// <summary>
        /// Maps the config fields as follows: str_parameter1 is the endpoint, 2 the user name, 3
        /// the client, 4 the password, 11 the domain user and 12 the domain password. The
        /// comparison is exact, so even a changed password rebuilds all clients.
        /// </summary>
        public bool CredentialsMatch(ExternalSyncConfig syncConfig)
        {
            return SERVICE_ENDPOINT == syncConfig.str_parameter1 && USERNAME == syncConfig.str_parameter2 && PASSWORD == syncConfig.str_parameter4 && CLIENT == syncConfig.str_parameter3 && DOMAIN_USER == syncConfig.str_parameter11 && DOMAIN_PASSWORD == syncConfig.str_parameter12;
        }

        public bool CredentialsMatch(string endpoint, string username, string password, string client, string domainUser, string domainPassword)
        {
            return SERVICE_ENDPOINT == endpoint && USERNAME == username && PASSWORD == password && CLIENT == client && DOMAIN_USER == domainUser && DOMAIN_PASSWORD == domainPassword;
        }

        // Created to use same integrationhelper
        public IntegrationHelper(ExternalSyncConfig syncConfig)
        {
            SERVICE_ENDPOINT = syncConfig.str_parameter1;
            USERNAME = syncConfig.str_parameter2;
            PASSWORD = syncConfig.str_parameter4;
            CLIENT = syncConfig.str_parameter3;
            DOMAIN_USER = syncConfig.str_parameter11;
            DOMAIN_PASSWORD = syncConfig.str_parameter12;
            QueryCredentials = new WebServices.QueryEngineService.WSCredentials { Client = CLIENT, Password = PASSWORD, Username = USERNAME };
            DocCredentials = new WebServices.DocArchiveService.WSCredentials { Client = CLIENT, Password = PASSWORD, Username = USERNAME };
            // Each client takes a named endpoint configuration plus SERVICE_ENDPOINT as its
            // address, so binding settings come from the application configuration and only the
            // address is set here.
            QueryEngineService = new WebServices.QueryEngineService.QueryEngineV201101Client("QueryEngineV201101", SERVICE_ENDPOINT);
            ImportService = new WebServices.ImportService.ImportV200606Client("ImportV200606", SERVICE_ENDPOINT);
            // Only this client gets an EndpointAddress object; the other constructor passes the
            // same endpoint as a string.
            DocArchiveService = new WebServices.DocArchiveService.DocArchiveV201101Client("DocArchiveV201101", new EndpointAddress(SERVICE_ENDPOINT));
            ProjectService = new WebServices.ProjectService.ProjectClient("Project", SERVICE_ENDPOINT);
            PlanningService = new WebServices.PlanningService.PlanningV201302Client("PlanningV201302", SERVICE_ENDPOINT);
            // Has to run after the clients are created, since it sets credentials on them.
            SetCredentials();
        }

        public IntegrationHelper(string endpoint, string username, string password, string client, string domainUser, string domainPassword)
        {
            SERVICE_ENDPOINT = endpoint;
            USERNAME = username;
            PASSWORD = password;
            CLIENT = client;
            DOMAIN_USER = domainUser;
            DOMAIN_PASSWORD = domainPassword;
            QueryCredentials = new WebServices.QueryEngineService.WSCredentials { Client = CLIENT, Password = PASSWORD, Username = USERNAME };
            DocCredentials = new WebServices.DocArchiveService.WSCredentials { Client = CLIENT, Password = PASSWORD, Username = USERNAME };
            QueryEngineService = new WebServices.QueryEngineService.QueryEngineV201101Client("QueryEngineV201101", SERVICE_ENDPOINT);
            ImportService = new WebServices.ImportService.ImportV200606Client("ImportV200606", SERVICE_ENDPOINT);
            DocArchiveService = new WebServices.DocArchiveService.DocArchiveV201101Client("DocArchiveV201101", SERVICE_ENDPOINT);
            ProjectService = new WebServices.ProjectService.ProjectClient("Project", SERVICE_ENDPOINT);
            PlanningService = new WebServices.PlanningService.PlanningV201302Client("PlanningV201302", SERVICE_ENDPOINT);
            SetCredentials();
        }

        /// <summary>
        /// Puts the domain user and password into every client's user name credentials; these are
        /// separate from the WSCredentials passed with each call.
        /// </summary>
        private void SetCredentials()
        {
            QueryEngineService.ClientCredentials.UserName.UserName = DOMAIN_USER;
            QueryEngineService.ClientCredentials.UserName.Password = DOMAIN_PASSWORD;
            ImportService.ClientCredentials.UserName.UserName = DOMAIN_USER;
            ImportService.ClientCredentials.UserName.Password = DOMAIN_PASSWORD;
            DocArchiveService.ClientCredentials.UserName.UserName = DOMAIN_USER;
            DocArchiveService.ClientCredentials.UserName.Password = DOMAIN_PASSWORD;
            ProjectService.ClientCredentials.UserName.UserName = DOMAIN_USER;
            ProjectService.ClientCredentials.UserName.Password = DOMAIN_PASSWORD;
            PlanningService.ClientCredentials.UserName.UserName = DOMAIN_USER;
            PlanningService.ClientCredentials.UserName.Password = DOMAIN_PASSWORD;
        }

        /// <summary>
        /// Finds the template whose name equals strViewName exactly, loads its search criteria and
        /// overlays the supplied ones. It then asks for results without hidden columns and returns
        /// them through Common.SanitizeXmlString. It makes four service calls, each with
        /// QueryCredentials.
        /// </summary>
        public XDocument GetViewDataAsXML(string strViewName, WebServices.QueryEngineService.SearchCriteriaProperties[] searchCriterias = null)
        {
            // Get the template list
            var templateList = QueryEngineService.GetTemplateList(null, null, QueryCredentials);
            var headerInfo = templateList.TemplateHeaderList.FirstOrDefault(x => x.Name == strViewName);
            if (headerInfo == null)
            {
                // An unknown name is logged together with every available template name before the
                // exception is thrown.
                Serilog.Log.Information($"Could not find view {strViewName}");
                Serilog.Log.Information($"Available views: {string.Join(", ", templateList.TemplateHeaderList.Select(x => x.Name).ToArray())}");
                throw new Exception($"Could not find view {strViewName}");
            }
            // Get Search criteria
            var searchCriteria = QueryEngineService.GetSearchCriteria(headerInfo.TemplateId, false, QueryCredentials);

            if (searchCriterias != null)
            {
                // Only FromValue, ToValue and RestrictionType are copied, onto the criterion whose
                // ColumnName matches case-insensitively. Supplied criteria without a match are
                // ignored, and criteria not supplied keep what the service returned.
                foreach (var criteria in searchCriterias)
                {
                    // Find matching import criteria
                    var wsSearchCriteria = searchCriteria.SearchCriteriaPropertiesList.FirstOrDefault(x => x.ColumnName.Equals(criteria.ColumnName, StringComparison.OrdinalIgnoreCase));
                    if (wsSearchCriteria != null)
                    {
                        wsSearchCriteria.FromValue = criteria.FromValue;
                        wsSearchCriteria.ToValue = criteria.ToValue;
                        wsSearchCriteria.RestrictionType = criteria.RestrictionType;
                    }
                }
            }

            var resultOptions = QueryEngineService.GetTemplateResultOptions(QueryCredentials);

            resultOptions.RemoveHiddenColumns = true;

            var input = new InputForTemplateResult { TemplateResultOptions = resultOptions, TemplateId = headerInfo.TemplateId, SearchCriteriaPropertiesList = searchCriteria.SearchCriteriaPropertiesList };

            try
            {
                // A null or empty template result gives an empty XDocument.
                return Common.SanitizeXmlString(QueryEngineService.GetTemplateResultAsXML(input, QueryCredentials).TemplateResult);
            }
            catch (SanitizeXmlStringException ex)
            {
                // A sanitizing failure is logged with the raw XML as the "xml" property. This
                // handler must come before the general one, and both rethrow the original
                // exception.
                Serilog.Log.ForContext("xml", ex.Xml).Error(ex, $"{strViewName}: {ex.Message}");
                throw;
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, $"{strViewName}: {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Gets a document revision through the archive's checkout: a checkout is cancelled,
        /// CheckOut supplies the revision, and the same request cancels the checkout again before
        /// the revision is returned.
        /// </summary>
        public DocumentRevision GetDocument(string docGuid, string docType)
        {
            DocumentRequest checkInfo = new DocumentRequest { DocId = docGuid, DocType = docType };
            DocArchiveService.CancelCheckOut(checkInfo, DocCredentials);
            DocumentRequest checkOutInfo = new DocumentRequest { DocId = docGuid, DocType = docType };
            var response = DocArchiveService.CheckOut(checkOutInfo, DocCredentials);
            DocArchiveService.CancelCheckOut(checkInfo, DocCredentials);

            return response.Revision;
        }
    }
}
