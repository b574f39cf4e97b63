/*
 * Imports a workorder in one of two forms and returns the repository's result. Both Import
 * overloads take the same steps: load value mappings, build a root mapping provider over the
 * incoming model, wrap it with the project segments parser and the model in a WorkorderImportDto,
 * pass that DTO to the repository, and wrap the result in a WorkorderImportResult. The overload
 * with pre-invoice lines also loads the manual pre-invoice line mappings and passes the factory
 * and the full mapping list to its DTO. WorkorderModelResult wraps an IWorkorderDtoResult and
 * exposes only its Id.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.Constants;
using ZalsaLio.Core.Types.DynamicMapping.ModelValueMapping;
using ZalsaLio.Core.Types.ModelValueMapping;
using System.Linq;

namespace ZalsaLio.Import.WorkorderImport
{
    public class WorkorderImportService : IWorkorderImportService
    {
        private readonly IWorkorderRepository _workorderRepository;
        private readonly IModelValueMappingRepository _modelValueMappingRepository;
        private readonly IModelValueMappingFactory _modelValueMappingFactory;
        /// <summary>
        /// Passed to every WorkorderImportDto this service creates.
        /// </summary>
        private readonly ZalsaLio.Core.SharedKernel.ProjectSegments.IProjectSegmentsParser _projectSegmentsParser;

        public WorkorderImportService(
            IWorkorderRepository workorderRepository,
            IModelValueMappingRepository modelValueMappingRepository,
            IModelValueMappingFactory modelValueMappingFactory,
            ZalsaLio.Core.SharedKernel.ProjectSegments.IProjectSegmentsParser projectSegmentsParser
        )
        {
            _workorderRepository = workorderRepository;
            _modelValueMappingRepository = modelValueMappingRepository;
            _modelValueMappingFactory = modelValueMappingFactory;
            _projectSegmentsParser = projectSegmentsParser;
        }

        /// <summary>
        /// Loads only the workorder property set, and its DTO receives no factory or mapping list.
        /// </summary>
        public IWorkorderImportResult Import<TWorkorderModel>
            (IWorkorderDynamicMappingModel<TWorkorderModel> workorder)
            where TWorkorderModel : class
        {
            var propertyValueMapping = _modelValueMappingRepository
                .GetValueMappings(typeof(PropertyName.Workorder))
                .ToList();

            var mappingProvider = _modelValueMappingFactory
                .CreateRoot(workorder, propertyValueMapping);

            var workorderImportDto =
                new WorkorderImportDto<TWorkorderModel>(mappingProvider, _projectSegmentsParser, workorder);

            return new WorkorderImportResult(_workorderRepository.Import(workorderImportDto));
        }

        /// <summary>
        /// Mappings for the workorder and the manual pre-invoice line property sets come back in
        /// one call. That same list goes to the root provider and, together with the factory, to
        /// the DTO.
        /// </summary>
        public IWorkorderImportResult Import<TWorkorderModel, TPreInvoiceLineModel>
            (IWorkorderDynamicMappingModel<TWorkorderModel, TPreInvoiceLineModel> workorder)
            where TWorkorderModel : class
            where TPreInvoiceLineModel : class
        {
            var propertyValueMapping = _modelValueMappingRepository
                .GetValueMappings(typeof(PropertyName.Workorder), typeof(PropertyName.PreInvoiceLineManual))
                .ToList();

            var mappingProvider = _modelValueMappingFactory
                .CreateRoot(workorder, propertyValueMapping);

            var workorderImportDto =
                new WorkorderImportDto<TWorkorderModel, TPreInvoiceLineModel>
                    (mappingProvider, _projectSegmentsParser, workorder, _modelValueMappingFactory, propertyValueMapping);

            return new WorkorderImportResult(_workorderRepository.Import(workorderImportDto));
        }
    }

    /// <summary>
    /// Keeps the IWorkorderDtoResult passed to the constructor and reads Id from it on every
    /// access.
    /// </summary>
    public class WorkorderModelResult : IWorkorderModelResult
    {
        private readonly IWorkorderDtoResult _workorder;
        public int Id => _workorder.Id;

        public WorkorderModelResult
            (IWorkorderDtoResult workorder)
        {
            _workorder = workorder;
        }
    }
}
