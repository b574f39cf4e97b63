/*
 * Declares the reads this sync needs from Next: work orders and salesmen, each taken from a given
 * DateTime.
 */
using ZalsaLio.ExternalSync.Next.Imports.Salesman;
using ZalsaLio.ExternalSync.Next.Imports.Workorder;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public interface INextApiClient
    {
        IEnumerable<ImportedNextWorkorder> GetWorkOrders(DateTime fetchFrom);
        IEnumerable<NextSalesman> GetSalesmen(DateTime fetchFrom);
    }
}
