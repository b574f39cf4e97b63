// The product's central web API and its web pages, as the program calls them (a stand-in, no part of the product).
//   GET ?todo=...                      the hourly service-IP registration: recorded, "OK"
//   GET api.asp?action=getmails&system_id&emails&hash   ids of the mails of collection "mails" neither processed nor
//       rejected, for that system sent to one of the comma-separated addresses (field To), comma-separated
//   GET api.asp?action=getmailblob&id  the mail's bytes: field Blob (base64) or Raw (text)
//   GET api.asp?action=setprocessed|setrejected&id      stamps Processed / Rejected
//     A run hands mails as {"Id":1,"SystemId":"1","To":"invoices","Raw":"From: ...\r\n\r\n..."} (Id given when absent).
//   POST api/metrics/users-logged-in   ZalsaLioBackgroundWorkersActiveU's count, kept in "metrics" (host metrics.example)
//   GET system/<page>.asp?...          the product's web pages (report_mail.asp, edinote_priceupdate.asp, ...): recorded;
//       the answer is the "pages" item whose Page is that page and whose Query, when it has one ("id=7"), is among the
//       request's parameters (the one handed last): its Reply (text), or its Blob (base64, e.g. a supplier invoice's PDF
//       that ZalsaLioExternalSyncBL downloads) as ContentType (default application/pdf); 404 for a page it doesn't hold. The start command
//       hands it the pages every system has (stubs/CentralApi/pages.json).
using System.Text;
using System.Text.Json.Nodes;

class Central : StandIn
{
    public override string Name => "central";
    public override int Port => 0;
    public override string[] Hosts => new[] { "metrics.example" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Path == "" && c.Q("todo") != "") { await c.Text("OK"); return true; }
        if (c.Is("GET", "api.asp")) { await Mail(c); return true; }
        if (c.Is("POST", "api/metrics/users-logged-in"))
        {
            Add("metrics", c.JsonBody!.AsObject(), null!);
            await c.Text("");
            return true;
        }
        if (c.Is("GET", @"system/([^/]+)"))
        {
            var query = (c.Ctx.Request.QueryString.Value ?? "").TrimStart('?').Split('&');
            var page = Where("pages", "Page", c[1]).AsEnumerable().Reverse().OrderBy(p => p["Query"] == null).FirstOrDefault(p => p["Query"] == null || query.Contains(Text(p["Query"])));
            if (page == null) await c.Text("no page " + c[1], status: 404);
            else if (page["Blob"] == null) await c.Text(Text(page["Reply"]) ?? "", "text/html; charset=utf-8");
            else
            {
                c.Ctx.Response.ContentType = Text(page["ContentType"]) ?? "application/pdf";
                await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(page["Blob"])!));
            }
            return true;
        }
        return false;
    }

    async Task Mail(Call c)
    {
        if (c.Q("action") == "getmails")
        {
            var to = c.Q("emails").Split(',', ';').Select(x => x.Trim()).ToList();
            var ids = Items("mails").OfType<JsonObject>()
                .Where(m => Text(m["SystemId"]) == c.Q("system_id") && m["Processed"] == null && m["Rejected"] == null && to.Contains(Text(m["To"]) ?? "", StringComparer.OrdinalIgnoreCase))
                .Select(m => Text(m["Id"]));
            await c.Text(string.Join(",", ids));
            return;
        }
        var mail = Where("mails", "Id", c.Q("id")).FirstOrDefault();
        if (mail == null) { await c.Text("no mail " + c.Q("id"), status: 404); return; }
        switch (c.Q("action"))
        {
            case "getmailblob":
                var bytes = mail["Blob"] != null ? Convert.FromBase64String(Text(mail["Blob"])!) : Encoding.UTF8.GetBytes(Text(mail["Raw"]) ?? "");
                c.Ctx.Response.ContentType = "application/octet-stream";
                await c.Ctx.Response.Body.WriteAsync(bytes);
                return;
            case "setprocessed":
            case "setrejected":
                lock (Lock) { mail[c.Q("action") == "setprocessed" ? "Processed" : "Rejected"] = DateTime.Now.ToString("s"); Save("mails"); }
                await c.Text("OK");
                return;
        }
        await c.Text("unknown action " + c.Q("action"), status: 400);
    }
}
