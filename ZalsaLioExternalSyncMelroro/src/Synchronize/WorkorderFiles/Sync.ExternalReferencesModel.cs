/*
 * Supplies the company id and external system name from the workorder files config; the name is
 * slot 4 as stored, with no default fallback.
 */
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderFiles
{
    public class ExternalReferencesModel : IExternalReferencesModel
    {
        private readonly IImportWorkorderFilesConfig _config;

        public int CompanyId => _config.CompanyId;
        public string ExternalSystem => _config.ExternalMelroroSystemName;

        public ExternalReferencesModel(IImportWorkorderFilesConfig config)
        {
            _config = config;
        }
    }
}
