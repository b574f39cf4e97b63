// Stand-ins for Visma's online services that ZalsaLioExternalSyncVismaEEkonom calls; no part of the product:
//   VismaIdentity (identity.vismaonline.com, fixed in ZalsaLioExternalSyncVismaEEkonom's salary parts; also what P4 names for eEkonomi): OAuth tokens.
//     Data: "clients" ({client_id, client_secret}); "grants" ({client_id, refresh_token} or {client_id, code}: a consent the
//     user gave). POST /connect/token (Basic client auth; grant_type refresh_token or authorization_code) -> a new token,
//     kept in "tokens" (its refresh_token refreshes again); 400 invalid_grant / 401 invalid_client otherwise.
//   VismaEEkonomi (the eAccounting API v2 at P1) and VismaSalary (vlsapi.vismaonline.com, the payroll API, fixed): one
//     collection per resource path ("customers", "salespricelists.prices", "shortcuts.hoursworked"), records as the API
//     gives them with an "Id". Take only tokens VismaIdentity issued.
//     GET  /v2/{path}?$page&$pagesize&$filter -> {Meta, Data}: the records the OData filter keeps (eq, ne, gt, ge, lt, le,
//          in, startswith, and/or, parentheses)
//     GET  /v2/{path}/{id} -> the record; GET /v2/customerinvoices/{id}/pdf -> {Url} of the invoice's "pdfs" record
//          ({InvoiceId, Content (base64)}), served at /files/{id}
//     POST /v2/{path} -> the record stored with a new Id and ModifiedUtc (a customer without a CustomerNumber the next one;
//          a supplier invoice also gets its voucher, series C, in "vouchers"); PUT /v2/{path}/{id} -> updated; DELETE -> removed
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

class VismaIdentity : StandIn
{
    public static VismaIdentity? Current;
    public VismaIdentity() => Current = this;
    public override string Name => "vismaidentity";
    public override int Port => 44;
    public override string[] Hosts => new[] { "identity.vismaonline.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "connect/token")) return false;
        var basic = c.Header("Authorization").StartsWith("Basic ") ? System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(c.Header("Authorization").Substring(6))).Split(':', 2) : new[] { "", "" };
        var client = Where("clients", "client_id", basic[0]).FirstOrDefault();
        if (client == null || Text(client["client_secret"]) != basic.ElementAtOrDefault(1))
        {
            await c.Json(new { error = "invalid_client" }, 401);
            return true;
        }
        var form = c.Form;
        bool granted = form.GetValueOrDefault("grant_type") switch
        {
            "refresh_token" => Items("grants").Concat(Items("tokens")).OfType<JsonObject>().Any(g => Text(g["refresh_token"]) == form.GetValueOrDefault("refresh_token") && (Text(g["client_id"]) ?? Text(g["client"])) == basic[0]),
            "authorization_code" => Items("grants").OfType<JsonObject>().Any(g => Text(g["code"]) == form.GetValueOrDefault("code") && Text(g["client_id"]) == basic[0]),
            _ => false,
        };
        if (!granted)
        {
            await c.Json(new { error = "invalid_grant" }, 400);
            return true;
        }
        await Token(c, basic[0]);
        return true;
    }

    public bool Issued(string authorization) =>
        authorization.StartsWith("Bearer ") && Where("tokens", "access_token", authorization.Substring(7)).Count > 0;
}

abstract class VismaApi : StandIn
{
    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", @"files/([^/]+)"))
        {
            var pdf = Where("pdfs", "InvoiceId", c[1]).FirstOrDefault();
            if (pdf == null) return false;
            c.Ctx.Response.ContentType = "application/pdf";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(pdf["Content"]) ?? ""));
            return true;
        }
        if (!c.Path.StartsWith("v2/")) return false;
        if (VismaIdentity.Current?.Issued(c.Header("Authorization")) != true)
        {
            await c.Json(new { Message = "Unauthorized" }, 401);
            return true;
        }
        var parts = c.Path.Substring(3).Split('/');
        string all = string.Join('.', parts), parent = string.Join('.', parts.Take(parts.Length - 1));
        var item = parts.Length > 1 ? Where(parent, "Id", parts[^1]).FirstOrDefault() : null;
        if (c.Method == "GET" && parts.Length > 2 && parts[^1] == "pdf" && (item = Where(string.Join('.', parts.Take(parts.Length - 2)), "Id", parts[^2]).FirstOrDefault()) != null)
        {
            if (Where("pdfs", "InvoiceId", parts[^2]).Count == 0) { await c.Json(new { Message = "No pdf for the invoice" }, 404); return true; }
            await c.Json(new { Url = $"{Url}/files/{parts[^2]}" });
            return true;
        }
        switch (c.Method)
        {
            case "GET" when item != null:
                await c.Json(item);
                return true;
            case "GET" when parts.Length > 1 && Items(all).Count == 0 && Items(parent).Count > 0:
                await c.Json(new { Message = $"No {parent} with id {parts[^1]}" }, 404);
                return true;
            case "GET":
                var rows = Items(all).OfType<JsonObject>().Where(ODataFilter.Parse(c.Q("$filter"))).ToList();
                int page = int.TryParse(c.Q("$page"), out var p) && p > 0 ? p : 1, size = int.TryParse(c.Q("$pagesize"), out var s) && s > 0 ? s : 50;
                await c.Json(new JsonObject
                {
                    ["Meta"] = new JsonObject { ["CurrentPage"] = page, ["PageSize"] = size, ["TotalNumberOfPages"] = (rows.Count + size - 1) / size, ["TotalNumberOfResults"] = rows.Count, ["ServerTimeUtc"] = DateTime.UtcNow.ToString("o") },
                    ["Data"] = new JsonArray(rows.Skip((page - 1) * size).Take(size).Select(r => (JsonNode)r.DeepClone()).ToArray()),
                });
                return true;
            case "POST":
                var created = c.JsonBody?.DeepClone().AsObject() ?? new JsonObject();
                created["Id"] = Guid.NewGuid().ToString();
                created["CreatedUtc"] = DateTime.UtcNow.ToString("o");
                created["ModifiedUtc"] = DateTime.UtcNow.ToString("o");
                Created(all, created);
                await c.Json(Add(all, created), 201);
                return true;
            case "PUT" when item != null:
                lock (Lock)
                {
                    foreach (var f in c.JsonBody?.AsObject().ToList() ?? new()) item[f.Key] = f.Value?.DeepClone();
                    item["Id"] = parts[^1];
                    item["ModifiedUtc"] = DateTime.UtcNow.ToString("o");
                    Save(parent);
                }
                await c.Json(item);
                return true;
            case "DELETE" when item != null:
                lock (Lock) { Items(parent).Remove(item); Save(parent); }
                await c.Text("", status: 204);
                return true;
        }
        return false;
    }

    /// <summary>What the service does beside storing a record it is sent.</summary>
    protected virtual void Created(string collection, JsonObject record) { }
}

class VismaEEkonomi : VismaApi
{
    public override string Name => "vismaeekonomi";
    public override int Port => 43;

    /// <summary>A customer without a number gets the next one; a supplier invoice is booked: its voucher (series C, the next
    /// number) is stored and named on the invoice.</summary>
    protected override void Created(string collection, JsonObject invoice)
    {
        if (collection == "customers" && invoice["CustomerNumber"] == null)
            invoice["CustomerNumber"] = (Items("customers").Select(x => int.TryParse(Text(x?["CustomerNumber"]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
        if (collection != "supplierinvoices") return;
        int number = Items("vouchers").Count(v => Text(v?["NumberAndNumberSeries"])?.StartsWith("C ") == true) + 1;
        var voucher = Add("vouchers", new JsonObject
        {
            ["Id"] = Guid.NewGuid().ToString(), ["VoucherDate"] = invoice["InvoiceDate"]?.DeepClone(), ["VoucherText"] = "Leverantörsfaktura " + Text(invoice["InvoiceNumber"]),
            ["NumberAndNumberSeries"] = "C " + number, ["VoucherType"] = invoice["IsCreditInvoice"]?.GetValue<bool>() == true ? 13 : 12, ["SourceId"] = Text(invoice["Id"]),
            ["ModifiedUtc"] = DateTime.UtcNow.ToString("o"),
            ["Rows"] = new JsonArray((invoice["Rows"] as JsonArray ?? new JsonArray()).OfType<JsonObject>().Select(r => (JsonNode)new JsonObject
            {
                ["AccountNumber"] = r["AccountNumber"]?.DeepClone(), ["DebitAmount"] = r["DebetAmount"]?.DeepClone(), ["CreditAmount"] = r["CreditAmount"]?.DeepClone(),
                ["TransactionText"] = r["TransactionText"]?.DeepClone(), ["ProjectId"] = r["ProjectId"]?.DeepClone(),
            }).ToArray()),
        });
        invoice["VoucherId"] = Text(voucher["Id"]);
        invoice["VoucherNumber"] = "C " + number;
    }
}

class VismaSalary : VismaApi
{
    public override string Name => "vismasalary";
    public override int Port => 45;
    public override string[] Hosts => new[] { "vlsapi.vismaonline.com" };
}

/// <summary>The OData $filter a Visma API takes, read into a test on a record (field names case-insensitive).</summary>
static class ODataFilter
{
    public static Func<JsonObject, bool> Parse(string filter)
    {
        if (string.IsNullOrWhiteSpace(filter)) return _ => true;
        var tokens = Regex.Matches(filter, @"'(?:[^']|'')*'|\(|\)|,|[^\s(),]+").Select(m => m.Value).ToList();
        int i = 0;
        return Or();

        Func<JsonObject, bool> Or()
        {
            var left = And();
            while (i < tokens.Count && tokens[i].Equals("or", StringComparison.OrdinalIgnoreCase)) { i++; var l = left; var r = And(); left = x => l(x) || r(x); }
            return left;
        }
        Func<JsonObject, bool> And()
        {
            var left = Term();
            while (i < tokens.Count && tokens[i].Equals("and", StringComparison.OrdinalIgnoreCase)) { i++; var l = left; var r = Term(); left = x => l(x) && r(x); }
            return left;
        }
        Func<JsonObject, bool> Term()
        {
            if (tokens[i] == "(") { i++; var inner = Or(); i++; return inner; }
            if (tokens[i].Equals("startswith", StringComparison.OrdinalIgnoreCase))
            {
                string f = tokens[i + 2], v = Literal(tokens[i + 4]); i += 6;
                return x => Value(x, f)?.StartsWith(v, StringComparison.OrdinalIgnoreCase) == true;
            }
            string field = tokens[i], op = tokens[i + 1].ToLowerInvariant(); i += 2;
            if (op == "in")
            {
                var values = new List<string>(); i++;
                while (tokens[i] != ")") { if (tokens[i] != ",") values.Add(Literal(tokens[i])); i++; }
                i++;
                return x => values.Any(v => Compare(Value(x, field), v) == 0);
            }
            var value = Literal(tokens[i++]);
            return op switch
            {
                "eq" => x => Compare(Value(x, field), value) == 0,
                "ne" => x => Compare(Value(x, field), value) != 0,
                "gt" => x => Compare(Value(x, field), value) > 0,
                "ge" => x => Compare(Value(x, field), value) >= 0,
                "lt" => x => Compare(Value(x, field), value) < 0,
                "le" => x => Compare(Value(x, field), value) <= 0,
                _ => throw new Exception("unknown operator " + op),
            };
        }
    }

    static string Literal(string token) => token.StartsWith("'") ? token[1..^1].Replace("''", "'") : token;

    static string? Value(JsonObject item, string field) => StandIn.Text(item.FirstOrDefault(p => string.Equals(p.Key, field, StringComparison.OrdinalIgnoreCase)).Value);

    /// <summary>Dates as dates, numbers as numbers, else text ignoring case; a missing value sorts first.</summary>
    static int Compare(string? a, string b)
    {
        if (a == null) return b == "null" ? 0 : -1;
        var styles = DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal;
        if (Regex.IsMatch(b, @"^\d{4}-\d\d-\d\d") && DateTime.TryParse(a, CultureInfo.InvariantCulture, styles, out var da) && DateTime.TryParse(b, CultureInfo.InvariantCulture, styles, out var db)) return da.CompareTo(db);
        if (decimal.TryParse(a, NumberStyles.Any, CultureInfo.InvariantCulture, out var na) && decimal.TryParse(b, NumberStyles.Any, CultureInfo.InvariantCulture, out var nb)) return na.CompareTo(nb);
        return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
    }
}
