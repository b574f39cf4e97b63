/*
 * Adapts one ImportedWorkorderDto into the dynamic mapping input of the workorder import service.
 * The company comes from config and the external reference from OrderNumber, and updates are
 * always allowed. Default values are supplied for the working site, salesman, status, contact
 * person and office fields.
 */
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public class HantverksdataWorkOrderDynamicMappingModel : IWorkorderDynamicMappingModel<ImportedWorkorderDto>
    {
        private readonly IImportWorkorderSyncConfig _config;

        public int CompanyId => _config.Company;
        public string DefaultProject => "";
        public bool AllowUpdate => true;
        /// <summary>
        /// OrderNumber is already a string; it is the same value logged by ImportWorkOrderSync when
        /// an import fails.
        /// </summary>
        public string ExternalReference => Model.OrderNumber.ToString();

        public ImportedWorkorderDto Model { get; }

        public string ExternalSystem => "hantverksdata";

        /// <summary>
        /// A new array is built on each read, and its lambdas read Model and _config only when they
        /// run. For status, Deleted 1 with Status 90 gives 5, while Deleted 0 with Status 90 gives
        /// 1 through ParseStatus. For office, int.Parse throws FormatException when Parameter4 is
        /// not an integer.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ImportedWorkorderDto>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ImportedWorkorderDto>("workorder_workingsite", x=> x.Mark),
            new DymanicMappingDefaultValue<ImportedWorkorderDto>("workorder_salesman", x=> "system"),
            new DymanicMappingDefaultValue<ImportedWorkorderDto>("workorder_status", x=> Model.Deleted > 0 ? 5 : HantverksdataImportParser.ParseStatus(Model.Status)),
            new DymanicMappingDefaultValue<ImportedWorkorderDto>("workorder_contactperson", x=> "-"),
            new DymanicMappingDefaultValue<ImportedWorkorderDto>("workorder_office", x=> int.Parse(_config.Office)),
        };

        public HantverksdataWorkOrderDynamicMappingModel(ImportedWorkorderDto model, IImportWorkorderSyncConfig config)
        {
            _config = config;
            Model = model;
        }
    }
}
