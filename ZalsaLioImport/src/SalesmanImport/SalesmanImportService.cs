/*
 * Imports one salesman. It loads the salesman value mappings, builds a root mapping provider over
 * the incoming model, wraps that provider in a SalesmanImportDto and hands the DTO to the
 * repository. UseExternalReferenceLookup decides which repository call runs, and the repository's
 * result is wrapped in a SalesmanImportModelResult.
 */
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.Constants;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Import.SalesmanImport
{
    public class SalesmanImportService : ISalesmanImportService
    {
        private readonly ISalesmanRepository _salesmanRepository;
        private readonly IModelValueMappingRepository _modelValueMappingRepository;
        private readonly IModelValueMappingFactory _modelValueMappingFactory;

        public SalesmanImportService(
            ISalesmanRepository salesmanRepository,
            IModelValueMappingRepository modelValueMappingRepository,
            IModelValueMappingFactory modelValueMappingFactory
        )
        {
            _salesmanRepository = salesmanRepository;
            _modelValueMappingRepository = modelValueMappingRepository;
            _modelValueMappingFactory = modelValueMappingFactory;
        }
        public ISalesmanImportModelResult Import<TSalesmanModel>
            (ISalesmanDynamicMappingModel<TSalesmanModel> salesman)
            where TSalesmanModel : class
        {
            // ToList hands the factory a concrete list of mappings.
            var propertyValueMapping = _modelValueMappingRepository
                .GetValueMappings(typeof(PropertyName.Salesman))
                .ToList();

            var mappingProvider = _modelValueMappingFactory
                .CreateRoot(salesman, propertyValueMapping);

            var salesmanImportDto = new SalesmanImportDto(mappingProvider);

            // This must follow CreateRoot, because the check reads salesman_id through the new
            // provider; externalReference is used only on the external-reference branch.
            var useExternalReferenceLookup =
                UseExternalReferenceLookup(salesman, mappingProvider, out var externalReference);

            return new SalesmanImportModelResult(
                useExternalReferenceLookup
                    ? _salesmanRepository.ImportByExternalReference(
                        salesmanImportDto,
                        salesman.ExternalSystem,
                        externalReference)
                    : _salesmanRepository.Import(salesmanImportDto)
            );
        }

        private static bool UseExternalReferenceLookup(
            object salesman,
            IModelValueMappingProvider mappingProvider,
            out string externalReference)
        {
            // Only a model that implements ISalesmanExternalReferenceLookup supplies a reference;
            // for any other model the as-cast yields null, so the reference is null.
            externalReference = (salesman as ISalesmanExternalReferenceLookup)?.ExternalReference;
            // Example: reference "X1" with no salesman_id value gives true; the same reference
            // with salesman_id "17" gives false, so a mapped id takes precedence; a null, empty or
            // whitespace reference always gives false.
            return !string.IsNullOrWhiteSpace(externalReference)
                && string.IsNullOrEmpty(mappingProvider.GetMappedValue<string>("salesman_id")?.GetValueOrDefault(null));
        }
    }
}
