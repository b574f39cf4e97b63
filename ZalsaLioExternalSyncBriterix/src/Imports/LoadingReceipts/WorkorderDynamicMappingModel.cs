/*
 * Describes how one loading receipt becomes a workorder. It supplies the external reference, the
 * company, the default project, and the field defaults, plus one pre-invoice line built from the
 * same receipt.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts
{
    public class WorkorderDynamicMappingModel : IWorkorderDynamicMappingModel<LoadingReceipt, LoadingReceipt>
    {
        private readonly IImportLoadingReceiptsConfig _config;
        public LoadingReceipt Model { get; }
        public string Specification => "workorder_externalreference";
        public string ExternalSystem => "Briterix";
        /// <summary>
        /// Combines machine and weight number, for example MachineId "M1" and WeightNumber "1042"
        /// give "M1_1042".
        /// </summary>
        public string ExternalReference => Model.MachineId + "_" + Model.WeightNumber;
        public int CompanyId => _config.Company;
        public string DefaultProject => _config.DefaultProject;
        /// <summary>
        /// Existing workorders are not updated by this import.
        /// </summary>
        public bool AllowUpdate => false;
        public IEnumerable<IDymanicMappingDefaultValue<LoadingReceipt>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_workingsite", x => x.Adress),
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_str_project", x => x.Project),
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_time_start", x => DateTime.Now),
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_salesman", x => "Melroro - Support"),
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_status", x => 2),
            new DymanicMappingDefaultValue<LoadingReceipt>("workorder_ordermarking", x => x.Littera),
        };

        /// <summary>
        /// Exactly one line per workorder, built from the same receipt.
        /// </summary>
        public IEnumerable<IPreInvoiceLineDynamicMappingModel<LoadingReceipt>> PreInvoiceLineModels => new[]
        {
            new PreInvoiceLineDynamicMappingModel(Model)
        };

        public WorkorderDynamicMappingModel(LoadingReceipt model, IImportLoadingReceiptsConfig config)
        {
            Model = model;
            _config = config;
        }
    }
}
