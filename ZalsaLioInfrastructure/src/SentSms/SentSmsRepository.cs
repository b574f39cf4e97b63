/*
 * Stores the execution time and status response of a sent SMS on its existing sms row, looked up
 * by the DTO's id; if no row has that id, the call returns without saving.
 */
using ZalsaLio.Core.Infrastructure.SentSms;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.SentSms
{
    public class SentSmsRepository : ISentSmsRepository
    {
        private readonly ISystemOptions _systemOptions;

        public SentSmsRepository(
            ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void UpdateExecuted(ISentSmsDto sentSmsDto)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var sms = entities.sms.Find(sentSmsDto.Id);
                if (sms == null)
                    return;

                sms.tim_sms_executed = sentSmsDto.Executed;
                sms.str_sms_status = sentSmsDto.Response;

                // Whole-row update: every column is written back, including ones not set here.
                entities.Entry(sms).State = EntityState.Modified;
                entities.SaveChanges();
            }
        }
    }
}
