/*
 * Counts, per company, the salesmen active in the last five minutes using an SQL query, and maps
 * the result columns by alias onto ActiveUsersDtoResult.
 */
using ZalsaLio.Core.Infrastructure.ActiveUser;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System;
using System.Threading.Tasks;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.ActiveUser
{
    public class ActiveUserRepository: IActiveUserRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ActiveUserRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public async Task<IActiveUsersDtoResult> GetActiveUsers()
        {
            // The inner query groups login rows by salesman, so a salesman with activity under 300
            // seconds ago counts once however many logins they have. The user named system is left
            // out, and NOLOCK reads login without shared locks.
            var query =
                "SELECT salesman.int_company AS CompanyId, COUNT(*) AS ActiveUsers, GETDATE() AS Timestamp FROM salesman INNER JOIN (SELECT login.int_salesman FROM login WITH(NOLOCK) "
                + "WHERE DATEDIFF(s, time_lastactivity, GETDATE()) < 300 GROUP BY login.int_salesman) AS tmp ON salesman.id = tmp.int_salesman WHERE str_username NOT IN ('system') "
                + "GROUP BY int_company";

	        // Only the first row is returned, or null when nobody is active.
	        using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
		        return await db.Database.SqlQuery<ActiveUsersDtoResult>(query).FirstOrDefaultAsync();
        }
    }

	public class ActiveUsersDtoResult: IActiveUsersDtoResult
	{
		public int? CompanyId { get; set; }
		public int? ActiveUsers { get; set; }
		public DateTime Timestamp { get; set; }
	}
}
