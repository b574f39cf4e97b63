// Stand-in for Svensk Handel's warning list (ZalsaLioExternalSyncSupplierFrau supplier-fraud import, type 60), not part of the product. The
// reader's URL is fixed in code (www.svenskhandel.se), pointed here by MELRORO_HOSTS. Collection:
//   warnings: one object per listed company; its values in order are the row's columns (the import reads nine:
//             name, company, organisation number, bankgiro, plusgiro, street address, postal address, phone, fax);
//             the Id the frame gives an item is not a column
//   GET sakerhetscenter/varningslistan/getcsv/?sortOrder=latest   semicolon CSV, "\n" between lines: a header of the
//       first item's keys, then each item's values, the latest added first
using System.Text.Json.Nodes;

class SvenskHandel : StandIn
{
    public override string Name => "svenskhandel";
    public override int Port => 50;
    public override string[] Hosts => new[] { "www.svenskhandel.se" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("GET", "sakerhetscenter/varningslistan/getcsv")) return false;
        var items = Items("warnings").OfType<JsonObject>().ToList();
        if (c.Q("sortOrder") == "latest") items.Reverse();
        var lines = items.Select(i => string.Join(";", i.Where(p => p.Key != "Id").Select(p => Text(p.Value)))).ToList();
        if (items.Count > 0) lines.Insert(0, string.Join(";", Items("warnings").OfType<JsonObject>().First().Select(p => p.Key).Where(k => k != "Id")));
        await c.Text(string.Join("\n", lines) + "\n", "text/csv; charset=utf-8");
        return true;
    }
}
