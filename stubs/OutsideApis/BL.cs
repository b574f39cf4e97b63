// Stand-in for the BL (Björn Lundén) API gateway, apigateway.blinfo.se, as part ZalsaLioExternalSyncBL and the BlInfoApiWrapper
// stand-in library (BLINFO_API_URL) call it: sign-in and the bla-api. Not part of the product.
//   POST auth/oauth/v2/token (client_credentials): a bearer token; when "clients" holds records, only a
//   client_id/client_secret pair found there gets one (401 otherwise).
//   bla-api/v1/...: a token given here required (401 otherwise); when "common_clients" holds records
//   ({publicKey}), a User-Key among them too (403 otherwise). GET common/clients lists "common_clients".
//   GET sp/{resource}: the collection of that name as a bare array (details: its first record);
//   GET sp/{resource}/batch?page&rows&startdate&enddate: {data, totalPages, totalRows, ...} of the records whose
//   journalEntryDate is in the range, rows per page; GET sp/{resource}/date/{from}/{to}: a bare array of those in the
//   range (no from: to and before); GET sp/journal/verification/{journalId}/{journalEntryId}/{journalEntryDate}: that
//   "journal" record.
//   POST sp/{resource}: keeps the record, gives it the next key when it has none (journal: journalEntryId,
//   supplierinvoice: consecutiveNumber, order: id and entityId, document: id, else id as text; a journal entry also
//   gets the financial year of its date; a supplier invoice gets the fields it is listed with: supplierName from
//   "supplier", no paid amounts, associatedPayments and subLedgerEntries empty) and answers it;
//   PUT sp/{resource}/{id} updates. POST sp/document (multipart) and sp/document/attachto/{type}/{entityId}: a
//   "document" record {id, entityType, entityId, fileName, size}; sp/document/attachTo/{type}/{entityId}/{id} ties a
//   held document to the entity.
using System.Text.Json.Nodes;

class BL : StandIn
{
    public override string Name => "bl";
    public override int Port => 15;
    public override string[] Hosts => new[] { "apigateway.blinfo.se" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", @"(?:.*/)?auth/oauth/v2/token"))
        {
            var f = c.Form;
            f.TryGetValue("client_id", out var id);
            if (Items("clients").Count > 0 && !Items("clients").OfType<JsonObject>().Any(x => Text(x["client_id"]) == id && Text(x["client_secret"]) == f.GetValueOrDefault("client_secret")))
            {
                await c.Json(new { error = "invalid_client" }, 401);
                return true;
            }
            await Token(c, id ?? "");
            return true;
        }
        if (!c.Is(c.Method, @"(?:.*/)?bla-api/v1/(.+)")) return false;
        var seg = c[1].Split('/');
        if (Where("tokens", "access_token", c.Header("Authorization").Replace("Bearer ", "")).Count == 0)
        {
            await c.Json(new { message = "Unauthorized" }, 401);
            return true;
        }
        if (seg[0] == "common")
        {
            await c.Json(Items("common_" + seg[1]));
            return true;
        }
        if (Items("common_clients").Count > 0 && Where("common_clients", "publicKey", c.Header("User-Key")).Count == 0)
        {
            await c.Json(new { message = "Unknown User-Key" }, 403);
            return true;
        }
        if (seg[0] != "sp" || seg.Length < 2) return false;
        string resource = seg[1].ToLowerInvariant();
        var rest = seg[2..];

        if (c.Method == "GET")
        {
            if (resource == "details") { await c.Json(Items("details").FirstOrDefault()); return true; }
            if (resource == "journal" && rest.Length == 4 && rest[0] == "verification")
            {
                var j = Items("journal").OfType<JsonObject>().FirstOrDefault(x => Text(x["journalId"]) == rest[1] && Text(x["journalEntryId"]) == rest[2] && Text(x["journalEntryDate"]) == rest[3]);
                if (j == null) return false;
                await c.Json(j);
                return true;
            }
            if (resource == "journal" && rest.Length > 0 && rest[0] == "entry") rest = rest[1..];
            var list = Items(resource).OfType<JsonObject>();
            if (rest.Length > 0 && rest[0] == "batch")
            {
                var inRange = list.Where(x => InRange(x, c.Q("startdate"), c.Q("enddate"))).ToList();
                if (c.Q("sortorder") == "desc") inRange.Reverse();
                int page = int.TryParse(c.Q("page"), out var p) ? p : 1, rows = int.TryParse(c.Q("rows"), out var r) ? r : 50;
                var data = Query.Page(inRange, page, rows);
                await c.Json(new JsonObject
                {
                    ["pageRequested"] = page, ["rowsRequested"] = rows, ["rowsReturned"] = data.Count, ["totalRows"] = inRange.Count,
                    ["totalPages"] = (inRange.Count + rows - 1) / rows, ["startDate"] = c.Q("startdate"), ["endDate"] = c.Q("enddate"),
                    ["data"] = new JsonArray(Query.Copies(data).ToArray<JsonNode?>()),
                });
                return true;
            }
            if (rest.Length > 0 && rest[0] == "date")
            {
                string from = rest.Length > 2 ? rest[1] : "", to = rest[^1];
                list = list.Where(x => InRange(x, from, to));
            }
            else if (rest.Length > 0)
            {
                var one = Where(resource, "id", rest[0]).FirstOrDefault();
                if (one == null) return false;
                await c.Json(one);
                return true;
            }
            await c.Json(new JsonArray(Query.Copies(list).ToArray<JsonNode?>()));
            return true;
        }
        if (c.Method == "POST" && resource == "document")
        {
            if (rest.Length == 4 && rest[0].Equals("attachTo", StringComparison.OrdinalIgnoreCase))
            {
                var doc = Where("document", "id", rest[3]).FirstOrDefault();
                if (doc == null) return false;
                lock (Lock) { doc["entityType"] = rest[1]; doc["entityId"] = rest[2]; Save("document"); }
                await c.Json(doc);
                return true;
            }
            var file = c.Ctx.Request.HasFormContentType ? c.Ctx.Request.Form.Files.FirstOrDefault() : null;
            await c.Json(Add("document", new JsonObject
            {
                ["entityType"] = rest.Length > 1 ? rest[1] : null, ["entityId"] = rest.Length > 2 ? rest[2] : null,
                ["fileName"] = file?.FileName, ["size"] = file?.Length ?? c.Bytes.Length,
            }, "id"));
            return true;
        }
        if (c.Method == "POST" && rest.Length == 0)
        {
            var item = c.JsonBody!.AsObject();
            lock (Lock)
            {
                string key = resource switch { "journal" => "journalEntryId", "supplierinvoice" => "consecutiveNumber", _ => "id" };
                long next = Items(resource).Select(x => long.TryParse(Text(x?[key]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1;
                if (item[key] == null || Text(item[key]) == "")
                    item[key] = resource is "journal" or "supplierinvoice" or "order" ? JsonValue.Create(next) : JsonValue.Create(next.ToString());
                if (resource == "order") item["entityId"] = item[key]!.DeepClone();
                if (resource == "journal" && item["financialYearId"] == null) item["financialYearId"] = Text(item["journalEntryDate"])?.Split('-')[0];
                if (resource == "supplierinvoice")
                {
                    // kept in the shape the service lists its supplier invoices in: no payments yet
                    item["supplierName"] ??= Where("supplier", "id", Text(item["supplierId"]) ?? "").FirstOrDefault()?["name"]?.DeepClone();
                    item["amountPaidInLocalCurrency"] ??= 0;
                    item["amountPaidInOriginalCurrency"] ??= 0;
                    item["associatedPayments"] ??= new JsonArray();
                    item["subLedgerEntries"] ??= new JsonArray();
                }
                Add(resource, item, null!);
            }
            await c.Json(item);
            return true;
        }
        if (c.Method == "PUT" && rest.Length == 1)
        {
            var item = Where(resource, "id", rest[0]).FirstOrDefault();
            if (item == null) { await c.Json(new { message = $"{resource} {rest[0]} not found" }, 404); return true; }
            lock (Lock) { Query.Merge(item, c.JsonBody!.AsObject()); Save(resource); }
            await c.Json(item);
            return true;
        }
        return false;
    }

    static bool InRange(JsonObject x, string from, string to) =>
        (from == "" || Query.Matches(x["journalEntryDate"], "ge", from)) && (to == "" || Query.Matches(x["journalEntryDate"], "le", to));
}
