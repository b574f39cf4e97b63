// The product's admin web API, as the program calls it (a stand-in, no part of the product); the product's REST
// API on the same port is in ProductApi.cs.
//   GET  api/melroro-service/remote-commands?SystemId&Group&IsExecuted=false   the unexecuted commands ("commands")
//   POST api/melroro-service/remote-commands?SystemId&Group&CommandType        queues a command (1 = shut down)
//   POST api/melroro-service/remote-commands/{id}/executed                     stamps Executed
//   GET  api/MelroroSystem/{id}/api-url        {"systemBaseApiUrl": this port + "/{id}/"} (the product API's base)
//   ZalsaLioExternalSyncESupplierInv, Basic systemid:key: GET api/esupplierinvoice/unprocessed?peppolIds=..  the "esupplierinvoices" items sent To
//     one of the ids, not yet Processed (without their Pdf/Xml); GET .../{id}/pdf -> {"Pdf"}, .../{id}/xml -> {"Xml"}
//     (base64, as handed); PATCH .../{id}/setprocessed stamps Processed
//   ZalsaLioBackgroundWorkersOauth: GET api/oauth/{systemId} the "oauth" items of that system [{id, oauthIdentity}]; POST api/oauth
//     {SystemId, OauthIdentity} adds one; DELETE api/oauth/{id} removes it
// A key is one the database's "system" user holds (str_quicklogin_hash) or one handed in "apikeys" ({"Key"});
// another key gets 401.
using System.Data;
using System.Text;
using System.Text.Json.Nodes;
using Microsoft.Data.SqlClient;

partial class Admin : StandIn
{
    readonly string _sql;
    public Admin(string sql) { _sql = sql; }
    public override string Name => "admin";
    public override int Port => 0;
    public override string[] Hosts => new[] { "api.example" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", "api/melroro-service/remote-commands"))
        {
            await c.Json(Items("commands").OfType<JsonObject>().Where(x => x["Executed"] == null && Text(x["SystemId"]) == c.Q("SystemId") && Text(x["Group"]) == c.Q("Group")).ToList());
            return true;
        }
        if (c.Is("POST", "api/melroro-service/remote-commands"))
        {
            await c.Json(Add("commands", new JsonObject { ["SystemId"] = c.Q("SystemId"), ["Group"] = int.Parse(c.Q("Group")), ["CommandType"] = int.Parse(c.Q("CommandType")), ["Created"] = DateTime.Now.ToString("s") }));
            return true;
        }
        if (c.Is("POST", @"api/melroro-service/remote-commands/(\d+)/executed"))
        {
            lock (Lock) { foreach (var x in Where("commands", "Id", c[1])) x["Executed"] = DateTime.Now.ToString("s"); Save("commands"); }
            await c.Text("");
            return true;
        }
        if (c.Is("GET", @"api/MelroroSystem/([^/]+)/api-url"))
        {
            await c.Json(new { systemBaseApiUrl = $"{Url}/{c[1]}/" });
            return true;
        }
        if (c.Path.StartsWith("api/esupplierinvoice") || c.Path.StartsWith("api/oauth"))
        {
            var basic = c.Header("Authorization").StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(c.Header("Authorization")[6..])).Split(':', 2) : new[] { "" };
            if (c.Path.StartsWith("api/esupplierinvoice") && !(basic.Length == 2 && Keys().Contains(basic[1])))
            {
                await c.Json(new { Message = "Authorization has been denied for this request." }, 401);
                return true;
            }
            return await Invoices(c, basic[0]) || await Oauth(c);
        }
        return await Product(c);
    }

    async Task<bool> Invoices(Call c, string systemId)
    {
        if (c.Is("GET", "api/esupplierinvoice/unprocessed"))
        {
            var peppolIds = c.Ctx.Request.Query["peppolIds"].Select(x => x ?? "").ToList();
            await c.Json(Items("esupplierinvoices").OfType<JsonObject>()
                .Where(x => x["Processed"] == null && peppolIds.Contains(Text(x["To"]) ?? "") && (x["SystemId"] == null || Text(x["SystemId"]) == systemId))
                .Select(x => { var meta = x.DeepClone().AsObject(); meta.Remove("Pdf"); meta.Remove("Xml"); return meta; }).ToList());
            return true;
        }
        if (!c.Is(c.Method, @"api/esupplierinvoice/(\d+)/(pdf|xml|setprocessed)")) return false;
        var invoice = Where("esupplierinvoices", "Id", c[1]).FirstOrDefault();
        if (invoice == null) { await c.Json(new { Message = "No invoice " + c[1] }, 404); return true; }
        if (c[2] == "setprocessed" && c.Method == "PATCH")
        {
            lock (Lock) { invoice["Processed"] = DateTime.Now.ToString("s"); Save("esupplierinvoices"); }
            await c.Text("");
        }
        else if (c.Method == "GET" && c[2] != "setprocessed")
        {
            var key = c[2] == "pdf" ? "Pdf" : "Xml";
            await c.Json(new JsonObject { [key] = invoice[key]?.DeepClone() });
        }
        else return false;
        return true;
    }

    async Task<bool> Oauth(Call c)
    {
        if (c.Is("GET", @"api/oauth/([^/]+)"))
        {
            await c.Json(Where("oauth", "SystemId", c[1]).Select(x => new { id = (int)x["Id"]!, oauthIdentity = Text(x["OauthIdentity"]) }).ToList());
            return true;
        }
        if (c.Is("POST", "api/oauth"))
        {
            var body = c.JsonBody!.AsObject();
            await c.Json(Add("oauth", new JsonObject { ["SystemId"] = Text(body["SystemId"]), ["OauthIdentity"] = Text(body["OauthIdentity"]) }));
            return true;
        }
        if (c.Is("DELETE", @"api/oauth/(\d+)"))
        {
            bool removed;
            lock (Lock) { var x = Where("oauth", "Id", c[1]).FirstOrDefault(); removed = x != null && Items("oauth").Remove(x); Save("oauth"); }
            await c.Text("", status: removed ? 200 : 404);
            return true;
        }
        return false;
    }

    /// <summary>The keys the product takes: the "system" user's quick-login hash in the database and the handed ones.</summary>
    List<string> Keys()
    {
        var keys = Items("apikeys").OfType<JsonObject>().Select(x => Text(x["Key"]) ?? "").ToList();
        if (_sql != "") keys.AddRange(Query("select str_quicklogin_hash from salesman where str_username = @name", ("@name", "system")).Select(r => r[0] as string ?? ""));
        return keys;
    }

    /// <summary>Runs one statement with parameters on the stand-in database and returns its rows.</summary>
    List<object?[]> Query(string sql, params (string Name, object Value)[] parameters)
    {
        if (_sql == "") throw new InvalidOperationException("no database given (--sql)");
        using var connection = new SqlConnection(_sql);
        connection.Open();
        using var command = new SqlCommand(sql, connection);
        foreach (var p in parameters) command.Parameters.AddWithValue(p.Name, p.Value);
        using var reader = command.ExecuteReader();
        var rows = new List<object?[]>();
        while (reader.Read())
        {
            var row = new object?[reader.FieldCount];
            reader.GetValues(row!);
            rows.Add(row.Select(v => v is DBNull ? null : v).ToArray());
        }
        return rows;
    }
}
