// Stand-in for Microsoft Entra ID's token endpoint (login.microsoftonline.com), not part of the product: the
// client-credential sign-in of ZalsaLioExternalSyncBusinessCent Business Central, ZalsaLioExternalSyncMicrosoftEnt Entra and ZalsaLioExternalSyncPlanon Planon, ZalsaLioExternalSyncBusinessCent's and ZalsaLioExternalSyncPlanon's made through the Microsoft token library. That library refuses http, so
// this service listens with https (the stand-in certificate the start command trusts). Collections:
//   clients: the app registrations it knows, {"client_id","client_secret"} and optionally "tenant" (else any tenant)
//   tokens:  the tokens it issued ({client, tenant, scope, access_token, issued}); other stand-ins check bearers here
// POST {tenant}/oauth2/v2.0/token (form grant_type=client_credentials, client_id, client_secret, scope) issues a token
// to a held client; an unknown client, a wrong secret or another grant gets 401 invalid_client.
using System.Text.Json.Nodes;

class EntraId : StandIn
{
    public static EntraId? Current { get; private set; }
    public EntraId() => Current = this;

    public override string Name => "entraid";
    public override int Port => 51;
    public override bool Https => true;
    public override string[] Hosts => new[] { "login.microsoftonline.com" };

    /// <summary>True when the Authorization header carries a bearer token this service issued.</summary>
    public bool Signed(Call c) =>
        c.Header("Authorization") is var auth && auth.StartsWith("Bearer ") && Where("tokens", "access_token", auth.Substring(7)).Count > 0;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", @"([^/]+)(?:/[^/]+)?/oauth2/v2\.0/token")) return false;
        var form = c.Form;
        string tenant = c[1], id = form.GetValueOrDefault("client_id") ?? "", secret = form.GetValueOrDefault("client_secret") ?? "";
        var client = Where("clients", "client_id", id).FirstOrDefault(x => Text(x["client_secret"]) == secret && (x["tenant"] == null || Text(x["tenant"]) == tenant));
        if (form.GetValueOrDefault("grant_type") != "client_credentials" || client == null)
        {
            await c.Json(new { error = "invalid_client", error_description = $"Client '{id}' is not registered in tenant '{tenant}' with this secret." }, 401);
            return true;
        }
        // an app token carries no refresh token (the token library refuses one in this flow)
        string token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd('=');
        Add("tokens", new JsonObject { ["client"] = id, ["tenant"] = tenant, ["scope"] = form.GetValueOrDefault("scope"), ["access_token"] = token,
            ["issued"] = DateTime.Now.ToString("s") }, null!);
        await c.Json(new { token_type = "Bearer", expires_in = 3600, ext_expires_in = 3600, access_token = token });
        return true;
    }
}
