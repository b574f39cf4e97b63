/*
 * Exposes the fields of one manual pre-invoice line as typed values read through a mapping
 * provider supplied at construction. Each property asks that provider for one fixed key and one
 * target type, such as string, decimal? or int?, and hands back the provider's field object
 * unchanged. The class holds no other state. The workorder import creates one instance per
 * pre-invoice line model, each with its own provider.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Import.WorkorderImport
{
    public class PreInvoiceLineManualImportDto : IPreInvoiceLineManualImportDto
    {
        /// <summary>
        /// The only state; every property reads through this provider, so what it is rooted on
        /// decides which line the values come from.
        /// </summary>
        private readonly IModelValueMappingProvider _mappingProvider;

        public PreInvoiceLineManualImportDto(
            IModelValueMappingProvider mappingProvider)
        {
            _mappingProvider = mappingProvider;
        }

        /// <summary>
        /// An expression-bodied property, so each read calls the provider again and nothing is
        /// cached here.
        /// </summary>
        public IModelValueMappingField<string> Date => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_date");
        public IModelValueMappingField<string> ArticleNo => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_articleno");
        public IModelValueMappingField<string> Name => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_Name");
        /// <summary>
        /// Numeric amounts such as quantity, price, buy price and discount are requested as
        /// decimal?, so the field can represent a missing value.
        /// </summary>
        public IModelValueMappingField<decimal?> Quantity => _mappingProvider.GetMappedModelValue<decimal?>("preinvoice_line_manual_quantity");
        public IModelValueMappingField<string> UnitName => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_unitname");
        public IModelValueMappingField<int?> Unit => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_unit");
        public IModelValueMappingField<decimal?> Price => _mappingProvider.GetMappedModelValue<decimal?>("preinvoice_line_manual_price");
        public IModelValueMappingField<decimal?> PriceBuy => _mappingProvider.GetMappedModelValue<decimal?>("preinvoice_line_manual_pricebuy");
        public IModelValueMappingField<decimal?> Discount => _mappingProvider.GetMappedModelValue<decimal?>("preinvoice_line_manual_discount");
        /// <summary>
        /// Exclude, Flags, NoCost, SummaryExtra and ProductType are requested as int? and not as
        /// bool, so any integer the provider yields is passed on as it stands.
        /// </summary>
        public IModelValueMappingField<int?> Exclude => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_exclude");
        public IModelValueMappingField<int?> Flags => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_flags");
        public IModelValueMappingField<int?> NoCost => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_nocost");
        public IModelValueMappingField<int?> SummaryExtra => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_summaryextra");
        public IModelValueMappingField<int?> ProductType => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_producttype");

        public IModelValueMappingField<int?> Supplier => _mappingProvider.GetMappedModelValue<int?>("preinvoice_line_manual_supplier");

        /// <summary>
        /// The imported article number and name have keys separate from ArticleNo and Name, so both
        /// pairs can be mapped independently.
        /// </summary>
        public IModelValueMappingField<string> ImportedArticleNo => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_importedarticleno");

        public IModelValueMappingField<string> ImportedName => _mappingProvider.GetMappedModelValue<string>("preinvoice_line_manual_importedname");
    }
}
