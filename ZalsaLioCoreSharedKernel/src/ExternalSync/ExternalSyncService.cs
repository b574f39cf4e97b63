/*
 * Service layer over the external sync repository. It fetches pending syncs for a company and its
 * object types, removes those not yet due under a retry schedule, and wraps the rest as result
 * models. It also reads a sync's stored XML payload and attachment ids, and finds a newer sync
 * sharing the same writeback id. Most other methods only wrap a model in a repository DTO and
 * forward the call.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public class ExternalSyncService : IExternalSyncService
    {
        private readonly IExternalSyncRepository _externalSyncRepository;

        public ExternalSyncService(IExternalSyncRepository externalSyncRepository)
        {
            _externalSyncRepository = externalSyncRepository;
        }

        public IEnumerable<ExternalSyncReadBack> GetReadBacks(int companyId)
        {
            return _externalSyncRepository.GetReadBacks(companyId);
        }

        public void ReadBackCompleted(int readbackId)
        {
            _externalSyncRepository.ReadBackCompleted(readbackId);
        }
        
        public IEnumerable<IExternalSyncModelResult> GetExternalSyncsToExecute(IExternalSyncModel model)
        {
            var list = _externalSyncRepository.GetExternalSyncsToExecute(new ExternalSyncToExecuteDto(model)).ToList();

            // Drops any entry that has been attempted at least once and has NoRetry equal to 1. A
            // null Attempts counts as zero, so entries that were never tried stay.
            list.RemoveAll(x => x.Attempts.GetValueOrDefault() > 0 && x.NoRetry.GetValueOrDefault() == 1);
            // Entries with more than three attempts are never returned again.
            list.RemoveAll(x => x.Attempts.GetValueOrDefault() > 3);

            // Backoff measured from Executed in local time: after one attempt wait 10 minutes,
            // after two wait 2 hours, after three wait 20 hours. For example, Attempts 2 executed
            // at 09:00 is skipped until 11:00. If Executed is null, the lifted comparison is false
            // and the entry stays.
            list.RemoveAll(x => x.Attempts.GetValueOrDefault() == 3 && x.Executed?.Add(System.TimeSpan.FromHours(20)) > System.DateTime.Now);
            list.RemoveAll(x => x.Attempts.GetValueOrDefault() == 2 && x.Executed?.Add(System.TimeSpan.FromHours(2)) > System.DateTime.Now);
            list.RemoveAll(x => x.Attempts.GetValueOrDefault() == 1 && x.Executed?.Add(System.TimeSpan.FromMinutes(10)) > System.DateTime.Now);
            
            return list.Select(x => new ExternalSyncModelResult(x));
        }

        public XElement GetData(int externalSyncId)
        {
            var dataXml = _externalSyncRepository.GetExternalSyncData(externalSyncId);
            if (!string.IsNullOrWhiteSpace(dataXml))
            {
                // The stored data is a fragment of sibling elements. Wrapping it in root gives
                // XDocument.Parse the single root it needs. Malformed XML throws from Parse. Null,
                // empty or whitespace data returns null.
                dataXml = $"<root>{dataXml}</root>";

                XDocument xdoc = XDocument.Parse(dataXml);
                return xdoc.Root;
            }
            return null;
        }
        
        public IEnumerable<int> GetAttachments(int externalSyncId)
        {
            var el = GetData(externalSyncId);
            // Returns null when there is no data. Otherwise it yields the integer value of every
            // int_supplierinvoice_included_id child. The sequence is lazy, so a non-numeric value
            // throws only when the result is enumerated.
            return el?.Elements("int_supplierinvoice_included_id").Select(x => int.Parse(x.Value));         
        }

        public int? GetNewerExternalSyncId(IExternalSyncModelResult model)
        {
            // Without a writeback id there is nothing to match against, so the repository is not
            // queried.
            if (string.IsNullOrWhiteSpace(model.WriteBackId))
            {
                return null;
            }
            
            return _externalSyncRepository.GetNewerExternalSyncId(model.Id, model.CompanyId, (int)model.ObjectType, model.WriteBackId);
        }
        
        public void UpdateExecuted(IExternalSyncExecutedModel model)
        {
            _externalSyncRepository.UpdateExecuted(new ExternalSyncExecutedDto(model));
        }
        
        public void UpdateCompleted(IExternalSyncCompletedModel model)
        {
            _externalSyncRepository.UpdateCompleted(new ExternalSyncCompletedDto(model));
        }
        
        public void Error(IExternalSyncErrorModel model)
        {
            _externalSyncRepository.Error(new ExternalSyncErrorDto(model));
        }
    }
}
