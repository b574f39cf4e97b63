// Stand-in for the PrilaTra customer API (base URL = Parameter1), read by ZalsaLioExternalSyncPrilaTra's customer import (439). None of this is
// part of the product. It holds "customers" (CustomerNumber, OrganizationName, OrganizationNumber) and "users"
// (username, password: who may sign in with Basic credentials).
//   GET {any path}[?continuationToken=T]: one page of the customers, {Count, Items, ContinuationToken}; the token
//   names the next page and is left out on the last one. Basic credentials of a user it doesn't hold, or a Bearer
//   token the Entra ID stand-in (EntraId.cs) did not issue, get 401.
using System.Text;
using System.Text.Json.Nodes;

class PrilaTra : StandIn
{
    public override string Name => "prilatra";
    public override int Port => 26;
    const int PageSize = 2;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Method != "GET") return false;
        var auth = c.Header("Authorization");
        var basic = auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) ? Encoding.UTF8.GetString(Convert.FromBase64String(auth[6..])).Split(':', 2) : null;
        if (!(auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) && EntraId.Current?.Signed(c) == true || basic is { Length: 2 } && Where("users", "username", basic[0]).Any(u => Text(u["password"]) == basic[1])))
        { await c.Json(new { error = "Unauthorized" }, 401); return true; }
        var customers = Items("customers").OfType<JsonObject>().ToList();
        int from = int.TryParse(c.Q("continuationToken"), out var n) ? n : 0;
        var page = customers.Skip(from).Take(PageSize).Select(x => x.DeepClone()).ToArray();
        var result = new JsonObject { ["Count"] = page.Length, ["Items"] = new JsonArray(page) };
        if (from + PageSize < customers.Count) result["ContinuationToken"] = (from + PageSize).ToString();
        await c.Json(result);
        return true;
    }
}
