/*
 * Adapts a parsed fault report to the core workorder import service. It supplies the company and
 * default project from the import config, a reference built from the order and row numbers, and a
 * list of default field mappings. Each mapping pairs a workorder field key with a function that
 * reads the report. The mappings are built once per instance, on first access. Address, project,
 * postcode and start values come from the first order row only, while the description combines
 * every row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    public class ImportModel : IWorkorderDynamicMappingModel<Felanmalan>
    {
        private readonly Felanmalan _model;
        private readonly ImportWorkorderConfig _importWorkorderConfig;

        /// <summary>
        /// Null until DefaultMappings is first read.
        /// </summary>
        private IEnumerable<IDymanicMappingDefaultValue<Felanmalan>>? _defaultMappings;

        public ImportModel(Felanmalan model, ImportWorkorderConfig importWorkorderConfig)
        {
            _model = model;
            _importWorkorderConfig = importWorkorderConfig;
        }

        public Felanmalan Model => _model;

        public string ExternalSystem => Constants.ExternalSystem;
        public IEnumerable<IDymanicMappingDefaultValue<Felanmalan>> DefaultMappings => _defaultMappings ??= InitDefaultMappings();

        /// <summary>
        /// Order "1234" with rows "1" and "2" gives "1234:1,2", the format that
        /// Aterrapportering.Create splits apart again on export.
        /// </summary>
        public string ExternalReference => $"{_model.OrderNr}:{string.Join(",", _model.Orderrad.Select(x => x.OrderRadNr))}";

        public int CompanyId => _importWorkorderConfig.CompanyId;
        public string DefaultProject => _importWorkorderConfig.DefaultProject;

        public bool AllowUpdate => false;

        private IEnumerable<IDymanicMappingDefaultValue<Felanmalan>> InitDefaultMappings()
        {
            // FirstOrDefault with ?. gives null for the row-based fields when the report has no
            // rows. The salesman field is always the literal "system".
            return new List<IDymanicMappingDefaultValue<Felanmalan>>
                   {
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_contactperson", x => x.KontaktPerson),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_contactphone", x => x.KontaktTelefon),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_str_project", x => x.Orderrad.FirstOrDefault()?.Fastighet),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_workingsite", x => x.Orderrad.FirstOrDefault()?.Adress),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_city", x => x.Orderrad.FirstOrDefault()?.PostAdress),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_description", x => GetDescription(x)),

                       new DymanicMappingDefaultValue<Felanmalan>("workorder_time_start", x => x.Orderrad.FirstOrDefault()?.OnskatStart),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_postcode", x => x.Orderrad.FirstOrDefault()?.PostNr),
                       new DymanicMappingDefaultValue<Felanmalan>("workorder_salesman", x => "system")
                   };
        }

        /// <summary>
        /// Starts with the Anmarkning paragraph, then adds one block per room text, with each row
        /// on its own line as "EnhetText: AtgardsText (DetaljText, Notering)" and empty parts
        /// dropped. E.g. Anmarkning "Läcker" plus one row with room Kök, unit Kran, action "Byt
        /// packning" and detail Dropp gives "Läcker", a blank line, "Kök", then "Kran: Byt packning
        /// (Dropp)".
        /// </summary>
        private string GetDescription(Felanmalan felanmalan)
        {
            var description = new StringBuilder();
            if (!string.IsNullOrEmpty(felanmalan.Anmarkning))
            {
                description.AppendLine(felanmalan.Anmarkning);
                description.AppendLine("");
            }

            // GroupBy keeps the order in which each room text first appears. Rows with the same
            // room text are gathered under one heading even when they are not adjacent.
            var grouped = felanmalan.Orderrad.GroupBy(x => x.UtrymmeText);
            foreach (var group in grouped)
            {
                description.AppendLine(group.Key);
                foreach (var orderrad in group)
                {
                    var strings = new List<string>();
                    var detaljar = new List<string>();
                    if (!string.IsNullOrEmpty(orderrad.EnhetText))
                    {
                        strings.Add(orderrad.EnhetText + ":");
                    }

                    if (!string.IsNullOrEmpty(orderrad.AtgardsText))
                    {
                        strings.Add(orderrad.AtgardsText);
                    }

                    if (!string.IsNullOrEmpty(orderrad.DetaljText))
                    {
                        detaljar.Add(orderrad.DetaljText);
                    }

                    if (!string.IsNullOrEmpty(orderrad.Notering))
                    {
                        detaljar.Add(orderrad.Notering);
                    }

                    if (detaljar.Any())
                    {
                        strings.Add($"({string.Join(", ", detaljar)})");
                    }

                    description.AppendLine(string.Join(" ", strings));
                }

                description.AppendLine("");
            }

            // Trim drops the trailing blank line added after the last group.
            return description.ToString().Trim();
        }
    }
}
