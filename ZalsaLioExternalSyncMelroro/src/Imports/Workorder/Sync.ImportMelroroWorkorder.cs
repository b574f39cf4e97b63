/*
 * Imports new workorders from the external repository into the internal workorder service. Run
 * reads the records once through a filter built from config. It then hands each record to the
 * import service with a shared set of field mappings that say which record value fills each
 * internal workorder field. Config also supplies the company, the system name and the update flag.
 */
using ZalsaLio.Core.SharedKernel;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public class ImportMelroroWorkorder : BaseExternalSync
    {
        private readonly IValbeTraRepository _valbeTraRepository;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IImportMelroroWorkorderConfig _config;

        public ImportMelroroWorkorder(IValbeTraRepository valbeTraRepository, IWorkorderImportService workorderImportService, IImportMelroroWorkorderConfig config)
        {
            _valbeTraRepository = valbeTraRepository;
            _workorderImportService = workorderImportService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // ToList runs the fetch once, so the emptiness check and the import loop see the same
            // records.
            var workorders = _valbeTraRepository.GetNewWorkorders(new NewWorkordersDto(_config)).ToList();

            if (!workorders.Any())
                return NoChanges();

            // Each entry pairs an internal field key with a selector over the record. Company
            // comes from config and salesman is the constant "system", whatever the record holds.
            // The list is built once and shared by every model.
            var defaultMappings = new List<IDymanicMappingDefaultValue<WorkorderDtoResult>>
            {
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_company", x => _config.CompanyId),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_time_start", x => x.Start),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_time", x => x.Time),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_ordermarking", x => x.OrderMarking),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_contactperson", x => x.ContactPerson),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_contactemail", x => x.ContactEmail),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_contactphone", x => x.ContactPhone),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_workingsite", x => x.Workingsite),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_description", x => x.Description),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_externalreference", x => x.Id),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_str_project", x => x.ProjectNumber),
                new DymanicMappingDefaultValue<WorkorderDtoResult>("workorder_salesman", x => "system")
            };

            foreach (var model in workorders)
            {
                _workorderImportService.Import(new WorkorderDynamicMappingModel(_config, model, defaultMappings));
            }

            // Changes are reported whenever at least one record was fetched; import outcomes are
            // not checked here.
            return CompletedWithChanges();
        }        
    }
}
