// Stand-in for the Fortnox REST API that stubs/FortnoxApi sends to (TorraNor Fortnox3, ZalsaLioExternalSyncFortnoxSyncE; the start command points
// FORTNOX_API_URL here). Each resource is a collection named as in the URL ("customers", "invoiceaccruals", ...)
// holding the entities as the program sent them or the run handed them (POST /_stub/customers {"CustomerNumber":..}).
// Every call needs header Access-Token or a Bearer Authorization (else 401). Under 3/:
//   GET {resource}?page&limit               {"<Plural>": [...], "MetaInformation": {@TotalResources, @TotalPages, @CurrentPage}}
//   GET {resource}/{id} (vouchers/{series}/{number}, prices/{list}/{article}/{from})   {"<Entity>": {...}}, 404 when absent
//   POST {resource} {"<Entity>": {...}}     kept; an empty id is given the next number; an id held already is 400;
//                                           an accrual's invoice must be held (invoices / supplierinvoices), else 400;
//                                           a customer is kept Active unless the request sends Active false
//   GET invoices/{n}/preview                the invoice's PDF from "invoicepreviews" {DocumentNumber, Pdf (base64)},
//                                           404 when none is held
//   PUT {resource}/{id} {"<Entity>": {...}} fields merged into the held one
//   PUT {resource}/{id}/{action}            bookkeep / cancel set Booked / Cancelled
//   DELETE {resource}/{id}; GET settings/lockedperiod (the first "lockedperiod" item);
//   GET archive?path (the "archive" files of that folder); POST archive?folderid (multipart "file")
// Errors are {"ErrorInformation": {error, message, code}}, as the library reads them.
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Net.Http.Headers;

class Fortnox : StandIn
{
    public override string Name => "fortnox";
    public override int Port => 1;

    static readonly Dictionary<string, (string One, string Many, string[] Keys)> Resources = new()
    {
        ["accounts"] = ("Account", "Accounts", new[] { "Number" }),
        ["articles"] = ("Article", "Articles", new[] { "ArticleNumber" }),
        ["costcenters"] = ("CostCenter", "CostCenters", new[] { "Code" }),
        ["currencies"] = ("Currency", "Currencies", new[] { "Code" }),
        ["customers"] = ("Customer", "Customers", new[] { "CustomerNumber" }),
        ["financialyears"] = ("FinancialYear", "FinancialYears", new[] { "Id" }),
        ["invoices"] = ("Invoice", "Invoices", new[] { "DocumentNumber" }),
        ["invoiceaccruals"] = ("InvoiceAccrual", "InvoiceAccruals", new[] { "InvoiceNumber" }),
        ["invoicepayments"] = ("InvoicePayment", "InvoicePayments", new[] { "Number" }),
        ["prices"] = ("Price", "Prices", new[] { "PriceList", "ArticleNumber", "FromQuantity" }),
        ["pricelists"] = ("PriceList", "PriceLists", new[] { "Code" }),
        ["projects"] = ("Project", "Projects", new[] { "ProjectNumber" }),
        ["suppliers"] = ("Supplier", "Suppliers", new[] { "SupplierNumber" }),
        ["supplierinvoices"] = ("SupplierInvoice", "SupplierInvoices", new[] { "GivenNumber" }),
        ["supplierinvoiceaccruals"] = ("SupplierInvoiceAccrual", "SupplierInvoiceAccruals", new[] { "SupplierInvoiceNumber" }),
        ["supplierinvoicepayments"] = ("SupplierInvoicePayment", "SupplierInvoicePayments", new[] { "Number" }),
        ["vouchers"] = ("Voucher", "Vouchers", new[] { "VoucherSeries", "VoucherNumber" }),
        ["invoicefileconnections"] = ("InvoiceFileConnection", "InvoiceFileConnections", new[] { "FileId" }),
        ["supplierinvoicefileconnections"] = ("SupplierInvoiceFileConnection", "SupplierInvoiceFileConnections", new[] { "FileId" }),
    };

    static Task Error(Call c, int status, string message) =>
        c.Json(new { ErrorInformation = new { error = 1, message, code = status * 10000 } }, status);

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Header("Access-Token") == "" && !c.Header("Authorization").StartsWith("Bearer "))
        {
            await Error(c, 401, "Invalid access token");
            return true;
        }
        if (!c.Is(c.Method, @"3/(.+)")) return false;
        var parts = c[1].Split('/');
        if (c.Is("GET", "3/settings/lockedperiod"))
        {
            await c.Json(new JsonObject { ["LockedPeriod"] = Items("lockedperiod").FirstOrDefault()?.DeepClone() ?? new JsonObject() });
            return true;
        }
        if (parts[0] == "archive") return await Archive(c);
        if (!Resources.TryGetValue(parts[0], out var r)) return false;
        var ids = parts.Skip(1).Select(Uri.UnescapeDataString).ToArray();
        JsonObject? Held(string[] key) => Items(parts[0]).OfType<JsonObject>().FirstOrDefault(x => r.Keys.Take(key.Length).Select(k => Text(x[k])).SequenceEqual(key));

        if (c.Method == "GET" && ids.Length == 0)
        {
            var all = Items(parts[0]);
            int limit = int.TryParse(c.Q("limit"), out var l) && l > 0 ? l : 100, page = int.TryParse(c.Q("page"), out var p) && p > 0 ? p : 1;
            await c.Json(new JsonObject
            {
                [r.Many] = new JsonArray(all.Skip((page - 1) * limit).Take(limit).Select(x => x!.DeepClone()).ToArray()),
                ["MetaInformation"] = new JsonObject { ["@TotalResources"] = all.Count, ["@TotalPages"] = Math.Max(1, (all.Count + limit - 1) / limit), ["@CurrentPage"] = page },
            });
            return true;
        }
        if (c.Method == "POST" && ids.Length == 0)
        {
            var entity = (c.JsonBody?[r.One] as JsonObject)?.DeepClone().AsObject();
            if (entity == null) { await Error(c, 400, $"No {r.One} in the request"); return true; }
            var invoice = r.One == "InvoiceAccrual" ? ("invoices", "DocumentNumber") : r.One == "SupplierInvoiceAccrual" ? ("supplierinvoices", "GivenNumber") : default;
            string? refused = null;
            lock (Lock)
            {
                var id = Text(entity[r.Keys[0]]);
                if (string.IsNullOrEmpty(id) && r.Keys.Length == 1)
                    entity[r.Keys[0]] = id = (Items(parts[0]).Select(x => long.TryParse(Text(x?[r.Keys[0]]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
                if (invoice != default && Where(invoice.Item1, invoice.Item2, id ?? "").Count == 0) refused = $"Invoice {id} not found";
                else if (r.Keys.Length == 1 && Held(new[] { id! }) != null) refused = $"{r.One} {id} is already used";
                else
                {
                    if (r.One == "Customer") entity["Active"] ??= true; // created active unless the request says otherwise
                    Add(parts[0], entity, null!);
                }
            }
            if (refused != null) { await Error(c, 400, refused); return true; }
            await c.Json(new JsonObject { [r.One] = entity.DeepClone() }, 201);
            return true;
        }
        if (c.Method == "GET" && parts[0] == "invoices" && ids.Length == 2 && ids[1] == "preview")
        {
            var pdf = Where("invoicepreviews", "DocumentNumber", ids[0]).FirstOrDefault();
            if (pdf == null) { await Error(c, 404, $"No PDF of invoice {ids[0]}"); return true; }
            c.Ctx.Response.ContentType = "application/pdf";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(pdf["Pdf"]) ?? ""));
            return true;
        }
        var held = Held(ids.Length > r.Keys.Length ? ids.Take(r.Keys.Length).ToArray() : ids);
        if (held == null) { await Error(c, 404, $"{r.One} {string.Join("/", ids)} not found"); return true; }
        if (c.Method == "PUT")
        {
            lock (Lock)
            {
                if (ids.Length > r.Keys.Length) held[ids[^1] == "bookkeep" ? "Booked" : ids[^1] == "cancel" ? "Cancelled" : ids[^1]] = true;
                else foreach (var field in (c.JsonBody?[r.One] as JsonObject ?? new JsonObject()).ToList()) held[field.Key] = field.Value?.DeepClone();
                Save(parts[0]);
            }
        }
        else if (c.Method == "DELETE")
        {
            lock (Lock) { Items(parts[0]).Remove(held); Save(parts[0]); }
            c.Ctx.Response.StatusCode = 204;
            return true;
        }
        else if (c.Method != "GET") return false;
        await c.Json(new JsonObject { [r.One] = held.DeepClone() });
        return true;
    }

    async Task<bool> Archive(Call c)
    {
        if (c.Method == "GET")
        {
            var path = c.Q("path");
            await c.Json(new JsonObject { ["Folder"] = new JsonObject { ["Id"] = path, ["Name"] = path, ["Files"] = new JsonArray(Where("archive", "FolderId", path).Select(x => (JsonNode)x.DeepClone()).ToArray()) } });
            return true;
        }
        var reader = new MultipartReader(HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(c.Ctx.Request.ContentType).Boundary).Value!, new MemoryStream(c.Bytes));
        var section = await reader.ReadNextSectionAsync();
        if (section == null) { await Error(c, 400, "No file in the request"); return true; }
        var bytes = new MemoryStream();
        await section.Body.CopyToAsync(bytes);
        var id = Guid.NewGuid().ToString();
        var file = Add("archive", new JsonObject { ["Id"] = id, ["ArchiveFileId"] = id, ["Name"] = section.GetContentDispositionHeader()?.FileName.Value?.Trim('"'), ["FolderId"] = c.Q("folderid"), ["Size"] = bytes.Length }, null!);
        await c.Json(new JsonObject { ["File"] = file.DeepClone() }, 201);
        return true;
    }
}
