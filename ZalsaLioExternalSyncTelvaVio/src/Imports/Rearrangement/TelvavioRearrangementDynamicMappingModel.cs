/*
 * Adapts one ImportedRearrangement for the workorder import service. It exposes the company and
 * default project from config, and the record's FId as the external reference under the system
 * name telvavioRearrangement. It also supplies default mappings from workorder field keys to
 * selector functions over the record. AllowUpdate is always false.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class TelvaVioRearrangementDynamicMappingModel : IWorkorderDynamicMappingModel<ImportedRearrangement>
    {
        private readonly IImportOrdersConfig _config;

        public int CompanyId => _config.Company;
        public string DefaultProject => _config.DefaultProject;
        public bool AllowUpdate => false;
        /// <summary>
        /// A null FId becomes an empty string rather than null.
        /// </summary>
        public string ExternalReference => Model.FId ?? "";
        public ImportedRearrangement Model { get; }

        public string ExternalSystem => "telvavioRearrangement";

        /// <summary>
        /// The array is rebuilt on every read of this property. Each entry pairs a target field key
        /// with a selector applied to the record. Salesman is always "system", and the separate
        /// invoice-marking and number fields are always a dash.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ImportedRearrangement>> DefaultMappings => new DymanicMappingDefaultValue<ImportedRearrangement>[]
            {
                new ("workorder_workingsite",x => GetWorkingSite(x)),
                new ("workorder_city", x => x.City),
                new ("workorder_description", x => GetDescription(x)),
                new ("workorder_contactperson", x => x.ContactPerson),
                new ("workorder_contactphone", x => x.ContactPhoneNumber),
                new ("workorder_contactemail", x => x.ContactEmail),
                new ("workorder_salesman", x => "system"), 
                new ("workorder_invoicemarkingseparate", x => "-"),
                new ("workorder_no_separate", x => "-"),
                new ("workorder_buyeremail_separate", x => x.ContactEmail),
                new ("workorder_buyerphone_separate", x => x.ContactPhoneNumber),
                new ("workorder_buyername_separate", x => x.ContactPerson)
                
            }; 

        private string GetWorkingSite(ImportedRearrangement importedRearrangement)
        {
            // Example: CompanyName "North Depot" and Address "Street 1" give "North Depot, Street
            // 1". Concatenation turns a null part into empty text, which leaves a bare leading or
            // trailing comma.
            return (importedRearrangement.CompanyName + ", " + importedRearrangement.Address);
        }

        private string GetDescription(ImportedRearrangement importedRearrangementDto)
        {
            // Puts the two free-text fields under fixed headings separated by newlines. A null
            // field becomes empty text under its heading.
            return ("Produktbehov:\n " + importedRearrangementDto.ProductDescription + " \n Övrig information: \n " + importedRearrangementDto.OtherInformation);
        }

        /// <summary>
        /// Both the record and the config are stored as given. Every property reads from them
        /// lazily.
        /// </summary>
        public TelvaVioRearrangementDynamicMappingModel(ImportedRearrangement model, IImportOrdersConfig config)
        {
            _config = config;
            Model = model;
        }
    }
}
