/*
 * Process-wide cache of subaccount segment definitions per company, used to build sub account
 * mappers for exports. The first request for a company fetches the dimension from the remote API
 * and keeps its segments. Later requests reuse them until Reset drops that company's entry.
 */
namespace ZalsaLio.ExternalSync.VismaNet;

using System;
using System.Collections.Generic;
using System.Linq;

using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.ExternalSync.VismaNet.Export;

public class MelroroSubAccountStore
{
    private static readonly IList<CompanySubAccountSetup> Store = new List<CompanySubAccountSetup>();

    /// <summary>
    /// Returns a fresh mapper on each call, sharing only the cached segment array; any failure
    /// while fetching is rethrown wrapped in VismaNetSubAccountException.
    /// </summary>
    public static MelroroSubAccounts GetSubAccountsForCompany(ExportConfig config, IVismaNetApiClient client)
    {
        var store = Store.FirstOrDefault(x => x.CompanyId == config.Company);

        if (store != null)
        {
            return new MelroroSubAccounts(config, store.ActiveSubAccounts);
        }

        var endpoint = new Endpoint(config.Url, "v1/dimension/subaccount");

        Dimension response;
        try
        {
            response = client.Get<Dimension>(endpoint).Result;
        }
        catch (Exception e)
        {
            throw new VismaNetSubAccountException(e);
        }

        store = new CompanySubAccountSetup(config.Company, response.segments);

        Store.Add(store);

        return new MelroroSubAccounts(config, store.ActiveSubAccounts);
    }

    /// <summary>
    /// Forces the next request for this company to refetch; a company with no entry is ignored.
    /// </summary>
    public static void Reset(ExportConfig config)
    {
        var store = Store.FirstOrDefault(x => x.CompanyId == config.Company);

        if (store != null)
        {
            Store.Remove(store);
        }
    }

    private class CompanySubAccountSetup
    {
        public readonly SpecificSubAccount[] ActiveSubAccounts;

        public readonly int? CompanyId;

        public CompanySubAccountSetup(int? companyId, SpecificSubAccount[] activeSubAccounts)
        {
            this.CompanyId = companyId;
            this.ActiveSubAccounts = activeSubAccounts;
        }
    }
}
