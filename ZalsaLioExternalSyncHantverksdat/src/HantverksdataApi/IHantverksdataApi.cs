/*
 * Read operations on Hantverksdata: work orders updated after a given time, and users of a
 * company.
 */
using System.Collections.Generic;
using ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public interface IHantverksdataApi
	{
		IEnumerable<ImportedWorkorderDto> GetWorkOrders(global::System.DateTime fetchFrom);
		IEnumerable<User> GetUsers(int entreCompanyId);
	}
}
