/*
 * Adapts one fetched errand to the workorder import service. It supplies the errand itself as the
 * model, the Pythagoras system name, the errand id as the external reference, and the company and
 * default project from the import config.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Import.Errand
{

    public class ErrandDynamicMappingModel : IWorkorderDynamicMappingModel<ErrandDataInfo>
    {
        private readonly ImportErrandsConfig _config;

        public ErrandDataInfo Model { get; }

        public string ExternalSystem
        {
            get { return Configuration.SYNC_SYSTEM_NAME; }
        }

        // Standard mapping.
        public IEnumerable<IDymanicMappingDefaultValue<ErrandDataInfo>> DefaultMappings
        {
            get
            {
                // Empty, so this model adds no default field values of its own.
                return Enumerable.Empty<IDymanicMappingDefaultValue<ErrandDataInfo>>();
            }
        }

        public string ExternalReference
        {
            // The export parses this string back with Convert.ToInt32 to find the errand to
            // update.
            get { return Model.Id.ToString(); }
        }

        public int CompanyId
        {
            get { return _config.CompanyId; }
        }

        public string DefaultProject
        {
            get { return _config.DefaultProject; }
        }

        // Set the flag to true to update existing workorders once they are changed
        // in the external system.
        public bool AllowUpdate
        {
            // Fixed to false, so the import service is told not to update a workorder for an
            // errand it has already imported.
            get { return false; }
        }

        public ErrandDynamicMappingModel(ImportErrandsConfig config, ErrandDataInfo model)
        {
            _config = config;
            Model = model;
        }
    }
}
