using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Newtonsoft.Json;

using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Enums;
using Quarato.Shared.Models;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Quarato.ValbeTra;

namespace ZalsaLio.ExternalSync.Quarato.Import.Logs
{
    /// <summary>
    /// Reads cabinet event logs newer than the stored sync key and forwards them to the backend.
    /// The highest log id seen in each cabinet becomes that cabinet's part of the next sync key.
    /// </summary>
    public class LogImport : BaseExternalSync
    {
        private readonly LogImportConfig _config;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly IQuaratoApiClientV2 _quaratoApiClient;

        public LogImport(LogImportConfig config, IValbeTraClient valbeTraClient, IQuaratoApiClientV2 quaratoApiClient)
        {
            _valbeTraClient = valbeTraClient;
            _quaratoApiClient = quaratoApiClient;
            _config = config;
        }

        /// <summary>
        /// The base class's Run is synchronous, so the async work is awaited by blocking.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            return RunAsync().GetAwaiter().GetResult();
        }

        private async Task<IExternalSyncResult> RunAsync()
        {
            var melroroCabinets = (await _valbeTraClient.CabinetsAsync()).ToArray();
            // With no cabinets the job returns before querying any logs.
            if (!melroroCabinets.Any())
            {
                return NoChanges();
            }

            // Fetch the logs since last sync key
            var hasChanges = false;
            // Each cabinet keeps its own id, starting from its stored one, so a run with no new
            // logs keeps it, and a log that reaches a cabinet already read is not passed by the
            // higher id of a cabinet read after it.
            var latestIds = new Dictionary<string, int?>();
            foreach (var melroroCabinet in melroroCabinets)
            {
                // If importing throws, the run ends before Completed, so no new key is reported
                // and the same logs come back next run.
                var logs = (await GetCabinetLogs(melroroCabinet)).ToList();
                latestIds[melroroCabinet.Idcab] = _config.FetchFromIdOf(melroroCabinet.Idcab);
                if (logs.Any())
                {
                    await ImportCabinetLogs(melroroCabinet, logs);
                    hasChanges = true;
                    // Example: stored key 120 for cabinet A, its highest id 135, gives A a key of
                    // 135. The "?? 0" covers a first run with no stored key.
                    latestIds[melroroCabinet.Idcab] = Math.Max(latestIds[melroroCabinet.Idcab] ?? 0, logs.Max(x => x.Id));
                }
            }

            return Completed(hasChanges, result => result.SyncKey(JsonConvert.SerializeObject(latestIds)));
        }

        private async Task<IEnumerable<LogModel>> GetCabinetLogs(CabinetModelResult melroroCabinet)
        {
            // Every cabinet is queried from its own stored id.
            var command = new ListLogsCommand
            {
                Idcab = melroroCabinet.Idcab,
                IdFrom = _config.FetchFromIdOf(melroroCabinet.Idcab),
            };
            var logs = await _quaratoApiClient.Logs.List(command);
            // A failed query ends the whole run, so later cabinets are not read.
            if (!logs.Success)
            {
                throw new Exception(logs.ErrorMessage);
            }
            // A null result counts as no logs.
            return logs.Result ?? Enumerable.Empty<LogModel>();
        }

        private async Task ImportCabinetLogs(CabinetModelResult melroroCabinet, IEnumerable<LogModel> logs)
        {
            foreach (var log in logs)
            {
                switch (log.LogType)
                {
                    case LogType.ConfigurationChanged:
                        break;
                    case LogType.KeyCheckedIn:
                        await _valbeTraClient.CheckInKeyAsync(new CheckInKeyCommand
                        {
                            KeycardTag = log.KeyTag,
                            Date = log.Time.ToLocalTime()
                        });
                        break;
                    case LogType.KeyCheckedOut:
                        // Check-outs with no key tag are dropped.
                        if (!string.IsNullOrEmpty(log.KeyTag))
                        {
                            await _valbeTraClient.CheckOutKeyAsync(new CheckOutKeyCommand
                            {
                                KeycardTag = log.KeyTag,
                                SalesmanBadge = log.UserTag,
                                Date = log.Time.ToLocalTime()
                            });
                        }
                        break;
                    case LogType.ComputerSessionLogging:
                        break;
                    case LogType.IllegalOpening:
                        await _valbeTraClient.ReportIllegalOpening(new ReportIllegalOpeningCommand
                        {
                            Idcab = melroroCabinet.Idcab,
                            Date = log.Time.ToLocalTime(),
                        });
                        break;
                    case LogType.ServiceDisconnected:
                        break;
                    // Every AlcoholTest log is reported as a failed test.
                    case LogType.AlcoholTest:
                        await _valbeTraClient.AlcotestFail(new AlcotestFailCommand
                        {
                            Idcab = melroroCabinet.Idcab,
                            SalesmanBadge = log.UserTag,
                            Date = log.Time.ToLocalTime()
                        });
                        break;
                    case LogType.SystemRestart:
                        break;
                    case LogType.SystemShutDown:
                        break;
                    // An unlisted log type stops the import, including any logs after it in this
                    // batch.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
        }
    }
}
