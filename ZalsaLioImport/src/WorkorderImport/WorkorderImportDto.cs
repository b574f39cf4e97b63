/*
 * Presents one imported workorder as typed fields read through a model-value mapping provider,
 * plus settings taken from a dynamic mapping model. Most properties pass a fixed key to the
 * provider on every read and return its field object. The project segments are parsed once and
 * cached. Two methods derive how the separate invoice is handled from two of those fields. The
 * base class yields no pre-invoice lines. The two-parameter subclass builds one line DTO per line
 * model, each rooted through a mapping factory on that line model.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using ZalsaLio.Core.Types.ProjectSegments;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Import.WorkorderImport
{
    /// <summary>
    /// TModel is only a type argument for the dynamic mapping model; the class reads no TModel
    /// instance directly.
    /// </summary>
    public class WorkorderImportDto<TModel> : IWorkorderImportDto where TModel : class
    {
        private readonly IModelValueMappingProvider _mappingProvider;
        private readonly IProjectSegmentsParser _projectSegmentsParser;
        /// <summary>
        /// Supplies values that are not read through the provider: company id, default project,
        /// external system and reference defaults, and the update permission.
        /// </summary>
        private readonly IWorkorderDynamicMappingModel<TModel> _dynamicMappingModel;
        /// <summary>
        /// Lazily filled cache for Project; it stays null until Project is first read.
        /// </summary>
        private IProjectSegments _project;

        public WorkorderImportDto(IModelValueMappingProvider mappingProvider, IProjectSegmentsParser projectSegmentsParser,
            IWorkorderDynamicMappingModel<TModel> dynamicMappingModel)
        {
            _mappingProvider = mappingProvider;
            _projectSegmentsParser = projectSegmentsParser;
            _dynamicMappingModel = dynamicMappingModel;
        }

        public int CompanyId => _dynamicMappingModel.CompanyId;
        /// <summary>
        /// The first read parses the mapped project string, passing null when no value is mapped,
        /// and stores the result. A null parse result is not cached, so the parser is called again
        /// on the next read. The text is read once here, so later changes to the mapping do not
        /// reach an already cached value.
        /// </summary>
        public IProjectSegments Project => _project ?? (_project = _projectSegmentsParser.Parse(_mappingProvider.GetMappedModelValue<string>("workorder_str_project").GetValueOrDefault(null)));
        /// <summary>
        /// Unlike Project, this is parsed again on every read and never cached.
        /// </summary>
        public IProjectSegments DefaultProject => _projectSegmentsParser.Parse(_dynamicMappingModel.DefaultProject);

        /// <summary>
        /// Each specification passes a pair of keys to GetMappedSpecification and returns the
        /// string it produces. For example, the workorder one pairs workorder_id with
        /// workorder_externalreference.
        /// </summary>
        public string WorkorderSpecification => _mappingProvider.GetMappedSpecification("workorder_id", "workorder_externalreference");
        public string ProjectSpecification => _mappingProvider.GetMappedSpecification("workorder_str_project", "workorder_str_project");
        public string ManagerSpecification => _mappingProvider.GetMappedSpecification("workorder_manager", "workorder_manager");
        public string SalesmanSpecification => _mappingProvider.GetMappedSpecification("workorder_salesman", "salesman_name");

        /// <summary>
        /// Same key as Project, but returns the raw mapped string rather than parsed segments.
        /// </summary>
        public IModelValueMappingField<string> ProjectNumber => _mappingProvider.GetMappedModelValue<string>("workorder_str_project");
        /// <summary>
        /// Status, the Custom1 to Custom30 fields, OrderType and DebitMethod go through
        /// GetMappedPropertyValueNo rather than GetMappedModelValue, and each yields an int? field.
        /// </summary>
        public IModelValueMappingField<int?> Status => _mappingProvider.GetMappedPropertyValueNo("workorder_status");
        /// <summary>
        /// The dynamic mapping model's ExternalSystem is passed as the second argument of the
        /// OrDefault call, and ExternalReference is handled the same way on the next line.
        /// </summary>
        public IModelValueMappingField<string> ExternalSystem => _mappingProvider.GetMappedModelValueOrDefault<string,string>("workorder_externalsystem", _dynamicMappingModel.ExternalSystem);
        public IModelValueMappingField<string> ExternalReference => _mappingProvider.GetMappedModelValueOrDefault<string, string>("workorder_externalreference", _dynamicMappingModel.ExternalReference);

        public IModelValueMappingField<string> Salesman => _mappingProvider.GetMappedModelValue<string>("workorder_salesman");
        public IModelValueMappingField<string> Manager => _mappingProvider.GetMappedModelValue<string>("workorder_manager");
        public IModelValueMappingField<string> ContactEmail => _mappingProvider.GetMappedModelValue<string>("workorder_contactemail");
        public IModelValueMappingField<string> ContactPerson => _mappingProvider.GetMappedModelValue<string>("workorder_contactperson");
        public IModelValueMappingField<string> ContactPhone => _mappingProvider.GetMappedModelValue<string>("workorder_contactphone");
        public IModelValueMappingField<string> Description => _mappingProvider.GetMappedModelValue<string>("workorder_description");
        public IModelValueMappingField<string> Comment => _mappingProvider.GetMappedModelValue<string>("workorder_comment");
        /// <summary>
        /// The property name and its key differ (PriceListSeperate reads workorder_price), so
        /// search by key when tracing a mapping.
        /// </summary>
        public IModelValueMappingField<string> PriceListSeperate => _mappingProvider.GetMappedModelValue<string>("workorder_price");
        public IModelValueMappingField<string> InvoiceMarkingSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_invoicemarkingseparate");
        public IModelValueMappingField<string> Workingsite => _mappingProvider.GetMappedModelValue<string>("workorder_workingsite");
        public IModelValueMappingField<string> City => _mappingProvider.GetMappedModelValue<string>("workorder_city");
        public IModelValueMappingField<string> Postcode => _mappingProvider.GetMappedModelValue<string>("workorder_postcode");
        /// <summary>
        /// The only date field; it is requested as DateTime? and is separate from the string-typed
        /// Time field below.
        /// </summary>
        public IModelValueMappingField<System.DateTime?> Start => _mappingProvider.GetMappedModelValue<System.DateTime?>("workorder_time_start");
        public IModelValueMappingField<string> Time => _mappingProvider.GetMappedModelValue<string>("workorder_time");
        public IModelValueMappingField<int?> Custom1 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom1");
        public IModelValueMappingField<int?> Custom2 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom2");
        public IModelValueMappingField<int?> Custom3 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom3");
        public IModelValueMappingField<int?> Custom4 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom4");
        public IModelValueMappingField<int?> Custom5 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom5");
        public IModelValueMappingField<int?> Custom6 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom6");
        public IModelValueMappingField<int?> Custom7 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom7");
        public IModelValueMappingField<int?> Custom8 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom8");
        public IModelValueMappingField<int?> Custom9 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom9");
        public IModelValueMappingField<int?> Custom10 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom10");
        public IModelValueMappingField<int?> Custom11 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom11");
        public IModelValueMappingField<int?> Custom12 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom12");
        public IModelValueMappingField<int?> Custom13 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom13");
        public IModelValueMappingField<int?> Custom14 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom14");
        public IModelValueMappingField<int?> Custom15 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom15");
        public IModelValueMappingField<int?> Custom16 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom16");
        public IModelValueMappingField<int?> Custom17 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom17");
        public IModelValueMappingField<int?> Custom18 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom18");
        public IModelValueMappingField<int?> Custom19 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom19");
        public IModelValueMappingField<int?> Custom20 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom20");
        public IModelValueMappingField<int?> Custom21 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom21");
        public IModelValueMappingField<int?> Custom22 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom22");
        public IModelValueMappingField<int?> Custom23 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom23");
        public IModelValueMappingField<int?> Custom24 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom24");
        public IModelValueMappingField<int?> Custom25 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom25");
        public IModelValueMappingField<int?> Custom26 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom26");
        public IModelValueMappingField<int?> Custom27 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom27");
        public IModelValueMappingField<int?> Custom28 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom28");
        public IModelValueMappingField<int?> Custom29 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom29");
        public IModelValueMappingField<int?> Custom30 => _mappingProvider.GetMappedPropertyValueNo("workorder_custom30");
        /// <summary>
        /// CustomText1 to CustomText30 are plain strings, while Custom1 to Custom30 above are int?
        /// values from GetMappedPropertyValueNo.
        /// </summary>
        public IModelValueMappingField<string> CustomText1 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext1");
        public IModelValueMappingField<string> CustomText2 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext2");
        public IModelValueMappingField<string> CustomText3 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext3");
        public IModelValueMappingField<string> CustomText4 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext4");
        public IModelValueMappingField<string> CustomText5 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext5");
        public IModelValueMappingField<string> CustomText6 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext6");
        public IModelValueMappingField<string> CustomText7 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext7");
        public IModelValueMappingField<string> CustomText8 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext8");
        public IModelValueMappingField<string> CustomText9 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext9");
        public IModelValueMappingField<string> CustomText10 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext10");
        public IModelValueMappingField<string> CustomText11 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext11");
        public IModelValueMappingField<string> CustomText12 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext12");
        public IModelValueMappingField<string> CustomText13 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext13");
        public IModelValueMappingField<string> CustomText14 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext14");
        public IModelValueMappingField<string> CustomText15 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext15");
        public IModelValueMappingField<string> CustomText16 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext16");
        public IModelValueMappingField<string> CustomText17 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext17");
        public IModelValueMappingField<string> CustomText18 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext18");
        public IModelValueMappingField<string> CustomText19 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext19");
        public IModelValueMappingField<string> CustomText20 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext20");
        public IModelValueMappingField<string> CustomText21 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext21");
        public IModelValueMappingField<string> CustomText22 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext22");
        public IModelValueMappingField<string> CustomText23 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext23");
        public IModelValueMappingField<string> CustomText24 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext24");
        public IModelValueMappingField<string> CustomText25 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext25");
        public IModelValueMappingField<string> CustomText26 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext26");
        public IModelValueMappingField<string> CustomText27 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext27");
        public IModelValueMappingField<string> CustomText28 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext28");
        public IModelValueMappingField<string> CustomText29 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext29");
        public IModelValueMappingField<string> CustomText30 => _mappingProvider.GetMappedModelValue<string>("workorder_customtext30");
        public IModelValueMappingField<int?> OrderType => _mappingProvider.GetMappedPropertyValueNo("workorder_ordertype");
        public IModelValueMappingField<int?> DebitMethod => _mappingProvider.GetMappedPropertyValueNo("workorder_debitmethod");
        /// <summary>
        /// Virtual, so a subclass can change how the customer number is obtained; no other field
        /// property here is virtual.
        /// </summary>
        public virtual IModelValueMappingField<string> CustomerNumber => _mappingProvider.GetMappedModelValue<string>("workorder_customernumber");
        public IModelValueMappingField<string> OrderMarking => _mappingProvider.GetMappedModelValue<string>("workorder_ordermarking");
        /// <summary>
        /// This field decides between the two invoice-separate methods below.
        /// </summary>
        public IModelValueMappingField<string> CorporateNoSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_no_separate"); 
        public IModelValueMappingField<string> InvoiceNameSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_invoicename_separate");
        public IModelValueMappingField<string> BuyerNameSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_buyername_separate");
        public IModelValueMappingField<string> BuyerPhoneSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_buyerphone_separate");
        public IModelValueMappingField<string> BuyerEmailSeparate => _mappingProvider.GetMappedModelValue<string>("workorder_buyeremail_separate");

        /// <summary>
        /// Read straight from the dynamic mapping model on each access and not from the mapping
        /// provider.
        /// </summary>
        public bool AllowUpdate => _dynamicMappingModel.AllowUpdate;
        /// <summary>
        /// True only when an invoice marking is present and no corporate number is present. For
        /// example, marking "X" with an empty or missing corporate number gives true here and false
        /// in ShouldSetCustomerToInvoiceSeparate. A missing value counts as empty because of the
        /// string.Empty default.
        /// </summary>
        public bool ShouldCopyInvoiceToInvoiceSeparate()
        {
            return !string.IsNullOrEmpty(InvoiceMarkingSeparate.GetValueOrDefault(string.Empty)) 
                && string.IsNullOrEmpty(CorporateNoSeparate.GetValueOrDefault(string.Empty));
        }

        /// <summary>
        /// Differs from ShouldCopyInvoiceToInvoiceSeparate only in requiring a corporate number, so
        /// at most one of the two is true. For example, marking "X" with number "123" gives true
        /// here. Both methods are false when the marking is empty.
        /// </summary>
        public bool ShouldSetCustomerToInvoiceSeparate()
        {
            return !string.IsNullOrEmpty(InvoiceMarkingSeparate.GetValueOrDefault(string.Empty))
                && !string.IsNullOrEmpty(CorporateNoSeparate.GetValueOrDefault(string.Empty));
        }

        /// <summary>
        /// Uses GetMappedValue rather than GetMappedModelValue, the only field here read that way.
        /// </summary>
        public IModelValueMappingField<int?> OfficeId => _mappingProvider.GetMappedValue<int?>("workorder_office");

        /// <summary>
        /// The base class has no line models, so it yields an empty sequence; the subclass
        /// overrides this.
        /// </summary>
        public virtual IEnumerable<IPreInvoiceLineManualImportDto> PreInvoiceLineManualImportDtos => Enumerable.Empty<IPreInvoiceLineManualImportDto>();
    }

    /// <summary>
    /// Adds pre-invoice lines. It needs a dynamic mapping model that also carries line models of
    /// TPreInvoiceLineModel, plus a factory and mapping definitions to read each line.
    /// </summary>
    public class WorkorderImportDto<TModel, TPreInvoiceLineModel> : WorkorderImportDto<TModel> where TModel : class where TPreInvoiceLineModel : class
    {
        /// <summary>
        /// The same object passed to the base constructor, kept here under its more specific type
        /// so PreInvoiceLineModels is reachable.
        /// </summary>
        private readonly IWorkorderDynamicMappingModel<TModel, TPreInvoiceLineModel> _dynamicMappingModel;
        private readonly IModelValueMappingFactory _modelValueMappingFactory;
        /// <summary>
        /// Mapping definitions handed unchanged to the factory for every line, so all lines share
        /// one set of mappings.
        /// </summary>
        private readonly IEnumerable<IModelValueMappingDtoResult> _mappings;
        public WorkorderImportDto(IModelValueMappingProvider mappingProvider, IProjectSegmentsParser projectSegmentsParser, 
            IWorkorderDynamicMappingModel<TModel, TPreInvoiceLineModel> dynamicMappingModel, IModelValueMappingFactory modelValueMappingFactory,
            IEnumerable<IModelValueMappingDtoResult> mappings) : base(mappingProvider, projectSegmentsParser, dynamicMappingModel)
        {
            _dynamicMappingModel = dynamicMappingModel;
            _modelValueMappingFactory = modelValueMappingFactory;
            _mappings = mappings;
        }
        /// <summary>
        /// Select is deferred, so every enumeration calls CreateRoot again for each line model and
        /// produces new DTO instances. Cache the result with ToList if the same lines are needed
        /// twice. The result has one DTO per element of PreInvoiceLineModels, in the same order.
        /// </summary>
        public override IEnumerable<IPreInvoiceLineManualImportDto> PreInvoiceLineManualImportDtos =>
            _dynamicMappingModel.PreInvoiceLineModels.Select(x=> new PreInvoiceLineManualImportDto(_modelValueMappingFactory.CreateRoot<TPreInvoiceLineModel>(x, _mappings)) );
    }
}
