// Stand-in for Postmark's e-mail API (ZalsaLioExternalSyncPostmark's mail threads; the seed's system_postmark_api_url points here). Every call
// needs header X-Postmark-Server-Token (else 401, ErrorCode 10).
//   POST email {From, To, Cc, Bcc, Subject, TextBody, HtmlBody, TrackOpens, Attachments}: a message without From or
//     To, or with an address lacking "@" (addresses split on "," and ";"), is refused with 422 (ErrorCode 300);
//     else it is kept in "messages" with a new MessageID and SubmittedAt: {To, SubmittedAt, MessageID, ErrorCode 0}
//   GET messages/outbound/opens/{MessageID}?count&offset  {TotalCount, Opens}: the "opens" items of that MessageID
//   GET bounces?messageID&count&offset                    {TotalCount, Bounces}: the "bounces" items of that MessageID
// A run gives opens and bounces as the recipients would: POST /_stub/opens {"MessageID","Recipient"},
// POST /_stub/bounces {"MessageID","Email","TypeCode","Description"} (MessageID from GET /_stub/messages).
using System.Text.Json.Nodes;

class Postmark : StandIn
{
    public override string Name => "postmark";
    public override int Port => 0;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Header("X-Postmark-Server-Token") == "")
        {
            await c.Json(new { ErrorCode = 10, Message = "No Account or Server API tokens were supplied in the HTTP headers." }, 401);
            return true;
        }
        if (c.Is("POST", "email"))
        {
            var message = c.JsonBody!.AsObject();
            foreach (var field in new[] { "From", "To", "Cc", "Bcc" })
            {
                var addresses = (Text(message[field]) ?? "").Split(',', ';', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
                var bad = addresses.FirstOrDefault(a => !a.Contains('@'));
                if (bad != null || (addresses.Length == 0 && (field == "From" || field == "To")))
                {
                    await c.Json(new { ErrorCode = 300, Message = $"Invalid '{field}' address: '{bad}'." }, 422);
                    return true;
                }
            }
            message["MessageID"] = Guid.NewGuid().ToString();
            message["SubmittedAt"] = DateTime.Now.ToString("o");
            Add("messages", message, null!);
            await c.Json(new { To = Text(message["To"]), SubmittedAt = Text(message["SubmittedAt"]), MessageID = Text(message["MessageID"]), ErrorCode = 0, Message = "OK" });
            return true;
        }
        if (c.Is("GET", "messages/outbound/opens/([^/]+)"))
        {
            await Page(c, "opens", c[1], "Opens");
            return true;
        }
        if (c.Is("GET", "bounces"))
        {
            await Page(c, "bounces", c.Q("messageID"), "Bounces");
            return true;
        }
        return false;
    }

    Task Page(Call c, string collection, string messageId, string key)
    {
        var items = Where(collection, "MessageID", messageId);
        int offset = int.TryParse(c.Q("offset"), out var o) ? o : 0, count = int.TryParse(c.Q("count"), out var n) ? n : 500;
        return c.Json(new JsonObject { ["TotalCount"] = items.Count, [key] = new JsonArray(items.Skip(offset).Take(count).Select(x => (JsonNode)x.DeepClone()).ToArray()) });
    }
}
