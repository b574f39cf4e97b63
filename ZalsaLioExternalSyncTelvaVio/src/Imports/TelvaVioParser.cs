/*
 * Turns one imported order and its articles into dynamic mapping models, where each default
 * mapping pairs a target field key with a function that reads its value from the DTO. The work
 * order model holds the order, its article list and the import config, and exposes each article as
 * a pre-invoice line model. Company and default project come from the config, and the external
 * reference comes from the order's F_id.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public class TelvaVioPreInvoiceLineDynamicMappingModel : IPreInvoiceLineDynamicMappingModel<ImportedArticleDto>
    {
        public ImportedArticleDto Model { get; }
        public string ExternalSystem => "telvavio";
        /// <summary>
        /// Expression-bodied, so each read builds a new array; the lambdas run against an article
        /// DTO later. Quantity can be null, while Price is 0 if pieceprice was sent as null and
        /// null if it was absent. In the name, a null part concatenates as empty, e.g. Category
        /// null, Product "Sofa", Type "Bed" gives " Sofa Bed". The date uses local time, and "/" in
        /// the format is the current culture's date separator.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ImportedArticleDto>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_articleno",(x)=> "möbel"),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_importedarticleno",(x)=> "möbel"),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_quantity", (x) => x.Article.Quantity),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_price",(x) => x.Article.Price),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_Name",(x) => x.Article.Category +" "+ x.Article.Product +" " + x.Article.Type),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_importedname",(x) => x.Article.Category +" "+ x.Article.Product +" " + x.Article.Type),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_unit",(x) =>13),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_unitname",(x) => "ST"),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_producttype",(x) => 1),
            new DymanicMappingDefaultValue<ImportedArticleDto>("preinvoice_line_manual_date",(x) => System.DateTime.Now.ToString("yyyy/MM/dd")),
        };
        public TelvaVioPreInvoiceLineDynamicMappingModel(ImportedArticleDto model)
        {
            Model = model;
        }
    }

    public class TelvavioWorkOrderDynamicMappingModel : IWorkorderDynamicMappingModel<ImportedOrderDto, ImportedArticleDto>
    {
        private readonly IEnumerable<ImportedArticleDto> _articles;
        private readonly IImportOrdersConfig _config;
        public ImportedOrderDto Model { get; }
        public string Specification => "workorder_externalreference";
        public string ExternalSystem => "telvavio";
        /// <summary>
        /// A missing F_id becomes an empty string, but a null Item throws when this is read.
        /// </summary>
        public string ExternalReference => Model.Item.F_id ?? "";
        public int CompanyId => _config.Company;
        public string DefaultProject => _config.DefaultProject;
        public bool AllowUpdate => false;
        /// <summary>
        /// The project mapping passes DeliveryObject through GetDeliveryObjectNumber, so "Storage
        /// hall (4711)" maps to "4711", and a null DeliveryObject throws when that lambda runs.
        /// InvoiceName feeds two keys.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ImportedOrderDto>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_workingsite",(x)=>x.Item.DeliveryAddress),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_str_project",(x)=> TelvaVioParser.GetDeliveryObjectNumber(x.Item.DeliveryObject)),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_time_start",(x)=>x.Item.PickupSlotDate),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_no_separate",(x)=>x.Item.DeliveryOrganisationNumber),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_invoicemarkingseparate",(x)=>x.Item.InvoiceReferenceId),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_invoicename_separate",(x)=>x.Item.InvoiceName),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_contactperson",(x)=> x.Item.DeliveryContactName),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_contactphone",(x)=> x.Item.DeliveryContactPhone),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_contactemail",(x)=> x.Item.DeliveryContactEmail),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_buyeremail_separate",(x)=> x.Item.InvoiceEmailName),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_buyerphone_separate",(x)=> x.Item.OrderResponsibleCellphone),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_buyername_separate",(x)=> x.Item.InvoiceName),
            new DymanicMappingDefaultValue<ImportedOrderDto>("workorder_salesman",(x)=> "system"),
        };
        /// <summary>
        /// Select is deferred and the property is re-evaluated on each read, so every enumeration
        /// creates fresh wrappers over the current article sequence; a null article list throws
        /// here rather than in the constructor.
        /// </summary>
        public IEnumerable<IPreInvoiceLineDynamicMappingModel<ImportedArticleDto>> PreInvoiceLineModels => _articles.Select(x => new TelvaVioPreInvoiceLineDynamicMappingModel(x));

        /// <summary>
        /// Stores the three references without null checks; failures show up only when the
        /// properties are read.
        /// </summary>
        public TelvavioWorkOrderDynamicMappingModel(ImportedOrderDto model, IEnumerable<ImportedArticleDto> articles, IImportOrdersConfig config)
        {
            Model = model;
            _articles = articles;
            _config = config;
        }
    }

}
