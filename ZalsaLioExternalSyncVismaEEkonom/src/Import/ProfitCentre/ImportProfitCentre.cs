/*
 * Imports job-type profit centres. On resync it clears the company's stored ones. It then fetches
 * profit-centre groups with FetchFrom, keeps the groups whose Number is 1, and hands each nested
 * item to the service as an ImportProfitCenterModel.
 */
using System.Linq;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ProfitCentre;

public class ImportProfitCentre : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedProfitCenterService _importedProfitCenterService;
    private readonly ImportProfitCentreConfig _config;

    public ImportProfitCentre(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedProfitCenterService importedProfitCenterService, ImportProfitCentreConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedProfitCenterService = importedProfitCenterService;
        _config = config;
    }

    /// <summary>
    /// Imports a list of profit centers from Visma EEkonomi (job type) and imports them into Melroro
    /// </summary>
    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            // Cleared before the fetch, so a resync, whose FetchFrom is null, imports into an
            // empty store.
            _importedProfitCenterService.DeleteAll(_config.CompanyId);
        }

        var importedNew = false;

        var projectCenters = _vismaEEkonomiRepository.GetProfitCentres(_config.FetchFrom);

        //Import only profit centers of type Job
        //1: Job
        //2: Labour, 3: Equipment, 4: Material, 5: OperatingUnit
        foreach (var item in projectCenters.Where(x => x.Number == 1))
        {
            foreach (var itemJob in item.Items)
            {
                _importedProfitCenterService.Import(new ImportProfitCenterModel(itemJob, _config));
                // True once any nested job item is handed over, regardless of how the service
                // handles it.
                importedNew = true;
            }
        }

        return Completed(importedNew);
    }
}
