/*
 * Wraps one fetched workorder record for the import service. It adds the shared field mappings and
 * the settings the import takes from config: company, system name, default project and the update
 * flag.
 */
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public class WorkorderDynamicMappingModel : IWorkorderDynamicMappingModel<WorkorderDtoResult>
    {
        private readonly IImportMelroroWorkorderConfig _config;
        public WorkorderDtoResult Model { get; }
        public string ExternalSystem => _config.ExternalMelroroSystemName;
        public IEnumerable<IDymanicMappingDefaultValue<WorkorderDtoResult>> DefaultMappings { get; }
        /// <summary>
        /// Both are always null; the record id reaches the import through the
        /// "workorder_externalreference" default mapping.
        /// </summary>
        public string Specification => null;
        public string ExternalReference => null;
        public int CompanyId => _config.CompanyId;
        public string DefaultProject => _config.DefaultProject;
        public bool AllowUpdate => _config.AllowUpdate;

        public WorkorderDynamicMappingModel(IImportMelroroWorkorderConfig config, WorkorderDtoResult model, IEnumerable<IDymanicMappingDefaultValue<WorkorderDtoResult>> defaultMappings)
        {
            _config = config;
            Model = model;
            DefaultMappings = defaultMappings;
        }
    }
}
