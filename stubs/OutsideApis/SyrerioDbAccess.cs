// Stand-in for Syrerio's database access service (read by ZalsaLioExternalSyncFastAPI's Syrerio order import, type 361, for a case's fault
// report), not part of the product. The config's Parameter12 points at it. Collections:
//   users:  who may sign in, {"user","password","systemname"}; tokens: the tokens it issued
//   one collection per data view, named as the view (API_VIEW_F_FELANMALAN: the fault-report rows)
//   GET Login?user&password&systemname   the token as plain text (401 for an unknown user or wrong password)
//   GET Get?dataview&systemname&where[i].Field&where[i].Operator=Equals&where[i].Value&top with header Access-Token
//       {"message":{friendlymessage,moreinfo,count},"data":[rows]}: the view's rows matching every condition, at most top
using System.Text.Json.Nodes;

class SyrerioDbAccess : StandIn
{
    public override string Name => "syrerio";
    public override int Port => 54;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", "Login"))
        {
            if (!Items("users").OfType<JsonObject>().Any(u => Text(u["user"]) == c.Q("user") && Text(u["password"]) == c.Q("password")
                    && (u["systemname"] == null || Text(u["systemname"]) == c.Q("systemname"))))
            {
                await c.Text("Invalid user or password", status: 401);
                return true;
            }
            string token = Guid.NewGuid().ToString("N");
            Add("tokens", new JsonObject { ["user"] = c.Q("user"), ["token"] = token, ["issued"] = DateTime.Now.ToString("s") }, null!);
            await c.Text(token);
            return true;
        }
        if (!c.Is("GET", "Get")) return false;
        if (Where("tokens", "token", c.Header("Access-Token")).Count == 0)
        {
            await c.Json(new { message = new { friendlymessage = "Invalid or missing Access-Token", moreinfo = "", count = 0 } }, 401);
            return true;
        }
        IEnumerable<JsonObject> rows = Items(c.Q("dataview")).OfType<JsonObject>();
        for (int i = 0; c.Q($"where[{i}].Field") != ""; i++)
        {
            string field = c.Q($"where[{i}].Field"), value = c.Q($"where[{i}].Value");
            if (c.Q($"where[{i}].Operator") != "Equals")
            {
                await c.Json(new { message = new { friendlymessage = $"Operator {c.Q($"where[{i}].Operator")} is not supported", moreinfo = "", count = 0 } }, 400);
                return true;
            }
            rows = rows.Where(r => Text(r[field]) == value);
        }
        var data = rows.Take(int.TryParse(c.Q("top"), out var top) ? top : int.MaxValue).ToList();
        await c.Json(new { message = new { friendlymessage = "", moreinfo = "", count = data.Count }, data });
        return true;
    }
}
