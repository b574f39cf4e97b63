// Stand-in for 46elks (api.46elks.com), the SMS and voice-call gateway of the SMS worker (ZalsaLioBackgroundWorkersSms) and the phone-call worker
// (ZalsaLioBackgroundWorkersPhoneCa). None of this is part of the product. POST /a1/sms (one-way), /a1/conversations (two-way: token, reply_url) and
// /a1/calls (from, to, voice_start, whenhangup, timeout) are form posts with Basic credentials; each is kept in "sms",
// "conversations" or "calls" with its fields, a new id, its time and direction, and answered with that record, keyed
// as the workers read it (Id, Created, From, To, Direction, ...). A post without
// credentials gets 401, one whose "to" is not a phone number (+ and digits) 400 with the gateway's message.
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

class Elks46 : StandIn
{
    public override string Name => "46elks";
    public override int Port => 20;
    public override string[] Hosts => new[] { "api.46elks.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", "a1/(sms|conversations|calls)")) { await c.Json(new JsonObject { ["data"] = Items(c[1]).DeepClone() }); return true; }
        if (!c.Is("POST", "a1/(sms|conversations|calls)")) return false;
        if (!c.Header("Authorization").StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) { await c.Text("Missing credentials", status: 401); return true; }
        var form = c.Form;
        if (!Regex.IsMatch(form.GetValueOrDefault("to", ""), @"^\+?\d{5,}$")) { await c.Text("Invalid to number", status: 400); return true; }
        var item = new JsonObject();
        foreach (var (key, value) in form)
            item[string.Concat(key.Split('_').Select(w => w.Length == 0 ? w : char.ToUpperInvariant(w[0]) + w[1..]))] = value;
        string collection = c[1], prefix = collection[..1];
        item["Id"] = prefix + Guid.NewGuid().ToString("N");
        item["Created"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffffff");
        item["Direction"] = "outgoing";
        item[collection == "calls" ? "State" : "Status"] = collection == "calls" ? "ongoing" : "created";
        await c.Json(Add(collection, item, null!));
        return true;
    }
}
