/*
 * Turns changed Momentum workorders into XML files in a configured folder. Run asks the workorder
 * service to export rows shaped as ExportAterrapportering, using a MomentumExportAsModel built
 * from the same config. Each row becomes an Aterrapportering through Create, and rows failing
 * IsValidToExport are dropped. Each remaining order is written as its own XML file, and the result
 * tells the framework whether anything was produced.
 */
using System;
using System.IO.Abstractions;
using System.Linq;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public class ExportWorkorder : BaseExternalSync
    {
        private readonly ExportWorkorderConfig _config;
        private readonly IFileSystem _fileSystem;
        private readonly IWorkorderService _workorderService;

        public ExportWorkorder(ExportWorkorderConfig config, IFileSystem fileSystem, IWorkorderService workorderService)
        {
            _config = config;
            _fileSystem = fileSystem;
            _workorderService = workorderService;
        }

        public override IExternalSyncResult Run()
        {
            // ToList runs the export query once, so Any and the loop below do not repeat it.
            var orders = _workorderService
                .ExportAs<ExportAterrapportering>(new MomentumExportAsModel(_config))
                .Select(x => { return Aterrapportering.Create(x.ExportResult, _config); })
                .Where(x => { return x.IsValidToExport(); })
                .ToList();

            // Returning here, before the directory is created, leaves the file system untouched
            // when nothing qualifies.
            if (!orders.Any())
            {
                return NoChanges();
            }

            _fileSystem.Directory.CreateDirectory(_config.Folder);

            bool hasChanges = false;
            foreach (var order in orders)
            {
                // The GUID suffix keeps file names unique when one order number is exported again,
                // so earlier files are not overwritten.
                var filename = $"{order.OrderNr}_{Guid.NewGuid().ToString()}.xml";
                var path = System.IO.Path.Combine(_config.Folder, filename);
                var xml = order.ToXml();
                _fileSystem.File.WriteAllText(path, xml);
                hasChanges = true;
            }

            return Completed(hasChanges);
        }
    }
}
