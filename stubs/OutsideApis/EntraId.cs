// Stand-in for the Microsoft Entra ID token host (login.microsoftonline.com) that part 018's Business Central sign-in
// calls through MSAL, which takes only an https authority: this service listens with https on localhost (see
// Https in StandIn.cs). Not part of the product.
//   POST {tenant}/oauth2/v2.0/token (client_credentials, client_id, client_secret, scope): a bearer token; when
//   "clients" holds records, only a client_id/client_secret (and tenant, when the record has one) found there gets
//   one (400 invalid_client otherwise). The Business Central stand-in accepts the tokens given here.
using System.Text.Json.Nodes;

class EntraId : StandIn
{
    static EntraId? _instance;
    public EntraId() => _instance = this;

    public override string Name => "entraid";
    public override int Port => 17;
    public override bool Https => true;
    public override string[] Hosts => new[] { "login.microsoftonline.com" };

    /// <summary>Whether this service issued the token.</summary>
    public static bool Issued(string token) => _instance != null && _instance.Where("tokens", "access_token", token).Count > 0;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", @"([^/]+)(?:/[^/]+)?/oauth2/v2\.0/token")) return false;
        var f = c.Form;
        f.TryGetValue("client_id", out var id);
        string tenant = c[1];
        if (Items("clients").Count > 0 && !Items("clients").OfType<JsonObject>().Any(x => Text(x["client_id"]) == id
                && Text(x["client_secret"]) == f.GetValueOrDefault("client_secret") && (x["tenant"] == null || Text(x["tenant"]) == tenant)))
        {
            await c.Json(new { error = "invalid_client", error_description = $"AADSTS7000215: Invalid client secret provided for {id}." }, 400);
            return true;
        }
        await Token(c, id ?? "");
        return true;
    }
}
