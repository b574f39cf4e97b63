/*
 * Wraps each imported work order, plain or additional, in a mapping model for the core work order
 * import service. Each model supplies the external system name, a reference built from the project
 * number and the order's number, and default values for the project, description and status
 * columns. The two classes differ only in which number goes into the reference, so a plain order
 * and an additional order keep separate keys. Status is the Invoiced value only when the sync has
 * set the Invoiced flag, and null otherwise.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Next.Imports.Workorder
{
    /// <summary>
    /// A Next work order as a Melroro work order, found again as "projectnumber:workorderno"; an invoiced one gets status Invoiced.
    /// </summary>
    internal class NextWorkOrderMapping : IWorkorderDynamicMappingModel<ImportedNextWorkorder>
    {
        /// <summary>
        /// CompanyId is not set here and stays 0 unless the code that builds the mapping assigns
        /// it.
        /// </summary>
        public NextWorkOrderMapping(ImportedNextWorkorder workorder)
        {
            Model = workorder;
        }

        public ImportedNextWorkorder Model { get; }
        public string ExternalSystem => Configuration.SYNC_SYSTEM_NAME;
        /// <summary>
        /// Project number and work order number joined by a colon, e.g. project "P1" and order 42
        /// give "P1:42"; the tests read stored orders back by this key.
        /// </summary>
        public string ExternalReference => $"{Model.ProjectNumber}:{Model.WorkorderNo}";
        public int CompanyId { get; set; }
        public string DefaultProject => null;
        public bool AllowUpdate => true;

        /// <summary>
        /// A new array is built on each get. Description falls back to Name only when Description
        /// is null, not when it is empty. The cast to int? gives the conditional a nullable type,
        /// so an order that is not invoiced maps to null rather than to a status.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ImportedNextWorkorder>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ImportedNextWorkorder>("workorder_str_project", x => x.ProjectNumber),
            new DymanicMappingDefaultValue<ImportedNextWorkorder>("workorder_description", x => x.Description ?? x.Name),
            new DymanicMappingDefaultValue<ImportedNextWorkorder>("workorder_status", x => x.Invoiced ? (int?)WorkorderStatus.Invoiced : null),
        };
    }

    /// <summary>
    /// The same for an additional work order.
    /// </summary>
    internal class NextExtraWorkOrderMapping : IWorkorderDynamicMappingModel<ImportedNextExtraWorkorder>
    {
        public NextExtraWorkOrderMapping(ImportedNextExtraWorkorder workorder)
        {
            Model = workorder;
        }

        public ImportedNextExtraWorkorder Model { get; }
        public string ExternalSystem => Configuration.SYNC_SYSTEM_NAME;
        /// <summary>
        /// AdditionalWorkorderNo is a string that can carry a suffix, so "P1" with "42A" gives
        /// "P1:42A", which cannot clash with plain order 42's "P1:42".
        /// </summary>
        public string ExternalReference => $"{Model.ProjectNumber}:{Model.AdditionalWorkorderNo}";
        public int CompanyId { get; set; }
        public string DefaultProject => null;
        public bool AllowUpdate => true;

        public IEnumerable<IDymanicMappingDefaultValue<ImportedNextExtraWorkorder>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ImportedNextExtraWorkorder>("workorder_str_project", x => x.ProjectNumber),
            new DymanicMappingDefaultValue<ImportedNextExtraWorkorder>("workorder_description", x => x.Description ?? x.Name),
            new DymanicMappingDefaultValue<ImportedNextExtraWorkorder>("workorder_status", x => x.Invoiced ? (int?)WorkorderStatus.Invoiced : null),
        };
    }
}
