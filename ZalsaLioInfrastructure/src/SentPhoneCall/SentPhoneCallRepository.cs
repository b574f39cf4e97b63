/*
 * Records the outcome of a sent phone call on its existing phonecall row, copying the execution
 * time and response data from the DTO; an unknown id is ignored and nothing is saved.
 */
using ZalsaLio.Core.Infrastructure.SentPhoneCall;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.SentPhoneCall
{
    public class SentPhoneCallRepository : ISentPhoneCallRepository
    {
        private readonly ISystemOptions _systemOptions;

        public SentPhoneCallRepository(
            ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void UpdateExecuted(ISentPhoneCallDto sentPhoneCallDto)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var phoneCall = entities.phonecall.Find(sentPhoneCallDto.Id);
                if (phoneCall == null)
                    return;

                phoneCall.time_executed = sentPhoneCallDto.Executed;
                phoneCall.str_responsedata = sentPhoneCallDto.ResponseData;

                // Setting Modified writes all columns of the row, not just the two assigned above.
                entities.Entry(phoneCall).State = EntityState.Modified;
                entities.SaveChanges();
            }
        }
    }
}
