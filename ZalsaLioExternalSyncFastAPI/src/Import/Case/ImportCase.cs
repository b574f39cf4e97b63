/*
 * Imports FastAPI cases as workorders through ValbeTra. Run fetches the cases for the configured
 * FetchFrom, looks up each case's property and sends an import command carrying both, blocking on
 * every async call. One PropertyFinder serves the whole run.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Case;

public class ImportCase : BaseExternalSync
{
    private readonly IFastApiClient _fastApiClient;
    private readonly IValbeTraClient _valbeTraClient;
    private readonly ImportCaseConfig _importCaseConfig;

    public ImportCase(IFastApiClient fastApiClient, IValbeTraClient valbeTraClient, ImportCaseConfig importCaseConfig)
    {
        _fastApiClient = fastApiClient;
        _valbeTraClient = valbeTraClient;
        _importCaseConfig = importCaseConfig;
    }

    public override IExternalSyncResult Run()
    {
        // ToList enumerates the fetched cases once, so the None check and the loop work on the
        // same list.
        var fi2Cases = _fastApiClient.GetCasesAsync(_importCaseConfig.FetchFrom).GetAwaiter().GetResult().ToList();
        if (fi2Cases.None())
        {
            return NoChanges();
        }

        var propertyFinder = PropertyFinder.Create(_fastApiClient);
        foreach (var fi2Case in fi2Cases)
        {
            var fi2Property = fi2Case.FindPropertyAsync(propertyFinder).GetAwaiter().GetResult();
            // Cases are imported one at a time; the command's result is not read, and an exception
            // here stops the loop, leaving later cases unimported.
            _valbeTraClient.Workorder.Commands.ImportAsync(new ImportWorkorderCommand
            {
                Data = new ImportCaseData(fi2Case, fi2Property),
                CompanyId = _importCaseConfig.CompanyId,
                DefaultProject = _importCaseConfig.DefaultProject,
                ExternalSystem = _importCaseConfig.SystemName,
                UpdateIfExists = false,
                ExistingProjectRequired = true
            }).GetAwaiter().GetResult();
        }

        // Reached whenever at least one case was fetched, whatever the imports returned.
        return CompletedWithChanges();
    }
}

public class ImportCaseData
{
    public Fi2Case Fi2Case { get; }
    public Fi2Property Fi2Property { get; }
    
    public ImportCaseData(Fi2Case fi2Case, Fi2Property fi2Property)
    {
        Fi2Case = fi2Case;
        Fi2Property = fi2Property;
    }
}
