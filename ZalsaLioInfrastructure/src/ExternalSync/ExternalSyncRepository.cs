/*
 * Reads and updates rows of an external sync table, opening a new SQL Server context from the
 * configured connection string on each call and disposing it before returning. Each query is
 * materialised with ToList, so callers get plain result objects that no longer depend on the
 * disposed context. Unfinished rows for a company and a set of object types are listed in id
 * order. UpdateExecuted, UpdateCompleted and Error stamp progress on a single row. GetReadBacks
 * lists rows with a positive read-back value until ReadBackCompleted clears it, and
 * DeleteExternalSyncs purges old finished rows in chunks.
 */
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.EntityFramework;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
namespace ZalsaLio.Infrastructure.ExternalSync
{
    public class ExternalSyncRepository : IExternalSyncRepository
    {
        private readonly ISystemOptions _systemOptions;
        public ExternalSyncRepository(ISystemOptions systemOptions) => _systemOptions = systemOptions;
        public IEnumerable<ExternalSyncReadBack> GetReadBacks(int companyId)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // A row stays in this list until its read-back value drops to zero or below, which
            // ReadBackCompleted does by setting it to 0.
            return context.ExternalSyncs.Where(x => x.int_readback > 0 && x.int_company == companyId).Select(x => new ExternalSyncReadBack
            {
                ExternalSyncId = x.id,
                ObjectType = (Core.Types.Enums.ExternalSyncObjectType)x.int_objecttype,
                WriteBackId = x.WriteBackId,
                ReadBackId = x.int_readback,
                GuidId = x.guid_id,
                Created = x.time_created
            }).ToList();
        }
        
        public void ReadBackCompleted(int syncid)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var sync = context.ExternalSyncs.Find(syncid);
            // An unknown id is ignored silently rather than raising an error, and the same holds
            // in the three update methods below.
            if (sync == null)
                return;
            sync.int_readback = 0;
            // Marking the entry Modified makes SaveChanges write the row even if change tracking
            // missed the edit.
            context.Entry(sync).State = System.Data.Entity.EntityState.Modified;
            context.SaveChanges();
        }
        
        public IEnumerable<IExternalSyncDtoResult> GetExternalSyncsToExecute(IExternalSyncToExecuteDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // The enum values are cast to int so Contains can compare them with the integer object
            // type column inside the query.
            var syncObjectTypes = dto.ExternalSyncObjectTypes.Select(x => (int)x);
            // Only rows with no completion time are returned, ordered by ascending id.
            return context.ExternalSyncs.Where(x => x.time_completed == null && x.int_company == dto.CompanyId && syncObjectTypes.Contains((int)x.int_objecttype)).OrderBy(x => x.id).Select(x => new ExternalSyncDtoResult
            {
                Id = x.id,
                Salesman = x.int_salesman,
                CompanyId = x.int_company,
                Created = x.time_created,
                ObjectType = (Core.Types.Enums.ExternalSyncObjectType)x.int_objecttype,
                Error = x.str_error,
                ExternalSyncConfig = x.int_external_sync_config,
                Completed = x.time_completed,
                Data = x.str_data,
                Attempts = x.int_attempts,
                DebugData = x.str_debugdata,
                Executed = x.time_executed,
                NoRetry = x.int_noretry,
                Readback = x.int_readback,
                Task = x.int_task,
                Updateid = x.str_updateid,
                WritebackId = x.WriteBackId
            }).ToList();
        }

        public int? GetNewerExternalSyncId(int id,int? companyId, int objectType, string writeBackId)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Returns the smallest id above the given one that has the same company, object type
            // and write-back id, or null if there is none. For example, id 10 with matching rows
            // 12 and 15 gives 12.
            return context.ExternalSyncs.Where(x => x.id > id && x.int_company == companyId && x.int_objecttype == objectType && x.WriteBackId == writeBackId).OrderBy(x=>x.id).Select(x=>(int?)x.id).FirstOrDefault();
        }

        public void DeleteExternalSyncs(int chunkSize)
        {
            // Rows with these object type values are never purged.
            int[] objectTypeIDsNotDelete = { 2, 3, 11, 12, 20 };
            // The cutoff is local time minus 18 months; only completed rows created before it
            // qualify.
            DateTime date = DateTime.Now.AddMonths(-18);
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // With no ordering, at most chunkSize matching rows are taken in whatever order the
            // database returns them. Repeated calls remove the backlog one chunk at a time.
            context.ExternalSyncs.RemoveRange(context.ExternalSyncs.Where(x => x.time_created < date && x.time_completed != null && !objectTypeIDsNotDelete.Contains((int)x.int_objecttype)).Take(chunkSize));
            context.SaveChanges();
        }

        public void UpdateExecuted(IExternalSyncExecutedDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var sync = context.ExternalSyncs.FirstOrDefault(x => x.id == dto.Id);
            if (sync == null)
                return;
            // A null attempt count counts as 0, so the first execution stores 1.
            sync.int_attempts = (sync.int_attempts ?? 0) + 1;
            sync.time_executed = DateTime.Now;
            context.Entry(sync).State = System.Data.Entity.EntityState.Modified;
            context.SaveChanges();
        }

        public void UpdateCompleted(IExternalSyncCompletedDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var sync = context.ExternalSyncs.FirstOrDefault(x => x.id == dto.Id);
            if (sync == null)
                return;
            sync.str_debugdata = dto.DebugData;
            sync.time_completed = DateTime.Now;
            // Storing a positive read-back value here is what makes the row appear in
            // GetReadBacks.
            sync.int_readback = dto.ReadBackId;
            sync.guid_id = dto.GuidId;
            sync.str_updateid = dto.UpdateId;
            context.Entry(sync).State = System.Data.Entity.EntityState.Modified;
            context.SaveChanges();
        }

        public void Error(IExternalSyncErrorDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var sync = context.ExternalSyncs.FirstOrDefault(x => x.id == dto.Id);
            if (sync == null)
                return;
            sync.str_error = dto.Error;
            context.Entry(sync).State = System.Data.Entity.EntityState.Modified;
            context.SaveChanges();
        }

        public string GetExternalSyncData(int id)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var es = context.ExternalSyncs.FirstOrDefault(x => x.id == id);
            // A missing row and a row with null data both yield an empty string.
            return es?.str_data ?? string.Empty;
        }
    }
}
