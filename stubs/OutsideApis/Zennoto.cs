// Stand-in for Zennoto's datayard API, where ZalsaLioExternalSyncZennoto's Sender posts vehicles' positions that ZalsaLio's GPS server queues
// (host fixed in Sender.cs). Every position it is sent is kept in "positions" with the producer and channel of its
// path; the reply is the API's success code.
using System.Text.Json.Nodes;

class Zennoto : StandIn
{
    public override string Name => "zennoto";
    public override int Port => 65;
    public override string[] Hosts => new[] { "datayard.zennoto.se" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "datayard/api/data/save/([^/]+)/([^/]+)")) return false;
        foreach (var position in c.JsonBody?["positions"]?.AsArray() ?? new JsonArray())
        {
            var item = position!.DeepClone().AsObject();
            item["producer"] = c[1];
            item["channel"] = c[2];
            Add("positions", item, null!);
        }
        await c.Json(new { code = "SUCCESS" });
        return true;
    }
}
