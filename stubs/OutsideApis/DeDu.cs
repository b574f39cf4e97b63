// Stand-in for the DeDu task API (Parameter3 = base URL, Basic credentials Parameter1/Parameter2), called by TorraNor's
// DeDuIntegration (170). None of this is part of the product. It holds "users" (username, password: who may sign in)
// and "tasks".
//   POST {base}/CreateTask (a DeDuTask XML document): a new task (its fields, a new ID), answered 200 with the header
//   ID: <ID>.
//   POST {base}/UpdateTask (a DeDuTask with OrderNumber = ID): the task's comments get the Comment (with CommentType and
//   SendTaskMail) and its other given fields are updated; an OrderNumber it doesn't hold gets 404.
// Credentials it doesn't hold get 401; a body that isn't a DeDuTask document gets 400.
using System.Text;
using System.Text.Json.Nodes;
using System.Xml.Linq;

class DeDu : StandIn
{
    public override string Name => "dedu";
    public override int Port => 30;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "(.*/)?(CreateTask|UpdateTask)")) return false;
        var auth = c.Header("Authorization");
        var basic = auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) ? Encoding.UTF8.GetString(Convert.FromBase64String(auth[6..])).Split(':', 2) : null;
        if (basic is not { Length: 2 } || !Where("users", "username", basic[0]).Any(u => Text(u["password"]) == basic[1])) { await c.Text("Unauthorized", status: 401); return true; }
        XElement task;
        try { task = XDocument.Parse(c.Body).Root!; if (task.Name.LocalName != "DeDuTask") throw new Exception("not a DeDuTask"); }
        catch (Exception e) { await c.Text(e.Message, status: 400); return true; }
        var fields = new JsonObject();
        foreach (var e in task.Elements())
            fields[e.Name.LocalName] = e.HasElements ? new JsonObject(e.Elements().Select(x => KeyValuePair.Create(x.Name.LocalName, (JsonNode?)x.Value))) : e.Value;
        if (c[2] == "CreateTask")
        {
            fields["Created"] = DateTime.Now.ToString("s");
            var created = Add("tasks", fields, "ID");
            c.Ctx.Response.Headers["ID"] = created["ID"]!.ToString();
            await c.Text("");
            return true;
        }
        var existing = Where("tasks", "ID", Text(fields["OrderNumber"]) ?? "").FirstOrDefault();
        if (existing == null) { await c.Text("No task " + Text(fields["OrderNumber"]), status: 404); return true; }
        lock (Lock)
        {
            if (existing["Comments"] is not JsonArray comments) existing["Comments"] = comments = new JsonArray();
            comments.Add(new JsonObject { ["Comment"] = fields["Comment"]?.DeepClone(), ["CommentType"] = fields["CommentType"]?.DeepClone(), ["SendTaskMail"] = fields["SendTaskMail"]?.DeepClone(), ["Time"] = DateTime.Now.ToString("s") });
            foreach (var (key, value) in fields)
                if (key is not ("OrderNumber" or "Comment" or "CommentType" or "SendTaskMail")) existing[key] = value?.DeepClone();
            existing["Updated"] = DateTime.Now.ToString("s");
            Save("tasks");
        }
        await c.Text("");
        return true;
    }
}
