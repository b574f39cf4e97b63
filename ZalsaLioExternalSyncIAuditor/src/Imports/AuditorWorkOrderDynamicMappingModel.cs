/*
 * Describes how one imported action becomes a workorder. The import service gets the external
 * system and reference that identify the action, the company and default project from config, and
 * the project number parsed from the site name. It also gets a fixed set of field defaults, each a
 * lambda evaluated against the action. No pre-invoice lines are produced.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public class AuditorWorkOrderDynamicMappingModel: IWorkorderDynamicMappingModel<IAuditorWebApi.ActionDto>
    {
        private readonly IImportOrderSyncConfig _config;
        public IAuditorWebApi.ActionDto Model { get; }
        public string Specification => "workorder_externalreference";
        public string ExternalSystem => "iauditor";
        /// <summary>
        /// Hyphens are removed from the task id, so "01234567-89ab-..." becomes
        /// "action_0123456789ab..."; TaskId.ToString reverses this.
        /// </summary>
        public string ExternalReference => $"action_{Model.Task.TaskId.Replace("-", "")}";
        public int CompanyId => _config.Company;
        public string DefaultProject => _config.DefaultProject;

        public bool AllowUpdate => false;
        /// <summary>
        /// Empty when the site name has no hyphen or its tail is not numeric; ImportOrderSync then
        /// skips the import.
        /// </summary>
        public string ProjectNo => AuditorSiteParser.GetProjectNumber(Model.Task.Site.Name);

        public IEnumerable<IDymanicMappingDefaultValue<IAuditorWebApi.ActionDto>> DefaultMappings
        {
            get 
            {
                // Working site and project come from the site name through Model rather than the
                // lambda argument. The start time is the creation time converted to the local time
                // zone, and the remaining fields are constants or the task title.
                return new[]
                {
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>
                        ("workorder_workingsite", 
                        x => AuditorSiteParser.GetWorkingSite(Model.Task.Site.Name)),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_ordertype", x => 5),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_str_project", x => ProjectNo),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_time_start", x => x.Task.CreatedAt.ToLocalTime()),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_salesman",  x => "system"),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_debitmethod",  x => 1),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_description",  x => x.Task.Title),
                    new DymanicMappingDefaultValue<IAuditorWebApi.ActionDto>("workorder_contactperson",  x => "-"),
                };
            }
        }

        public IEnumerable<IPreInvoiceLineDynamicMappingModel<IAuditorWebApi.ActionDto>> PreInvoiceLineModels => Enumerable.Empty<IPreInvoiceLineDynamicMappingModel<IAuditorWebApi.ActionDto>>();

        public AuditorWorkOrderDynamicMappingModel(IAuditorWebApi.ActionDto model, IImportOrderSyncConfig config)
        {
            Model = model;
            _config = config;
        }
    }
}
