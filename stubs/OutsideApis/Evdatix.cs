// Stand-in for the Norwegian toll-fee service (Evdatix) that ZalsaLio's trip summariser asks, through Evdatix's
// EvdatixApiClient, for the toll stations a trip passes (host fixed in ZalsaLio's _Module.vb). A run hands it
// "tollstations" in Evdatix's AvgiftsPunkt shape (Navn, Ring_id, Latitude and Longitude as text, Punktradius in meters,
// Timesregel, Mndtak, Avgifter [{Pris, Size_type_id, ...}]). POST vCustomer/api/bomstasjoner/GetFeesByWaypointList
// answers {"Tur":[{"AvgiftsPunkter":[...]}]}: the stations within their Punktradius (100 m when none) of a posted
// waypoint, in the order passed, each with the fees of the posted Bilsize (and those without Size_type_id) and
// Passeringstid_Est, the posted date and time plus the nearest waypoint's seconds (yyyyMMdd_HHmm).
using System.Globalization;
using System.Text.Json.Nodes;

class Evdatix : StandIn
{
    public override string Name => "evdatix";
    public override int Port => 68;
    public override string[] Hosts => new[] { "dibkunnskapapi.azure-api.net" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "vCustomer/api/bomstasjoner/GetFeesByWaypointList")) return false;
        var q = c.JsonBody!;
        var origin = DateTime.ParseExact(Text(q["Dato_yyyymmdd"]) + Text(q["Tidspunkt_hhmm"]), "yyyyMMddHHmm", CultureInfo.InvariantCulture);
        var waypoints = q["Waypointlist"]!.AsArray().Select(w => (lat: N(w!["Latitude"]), lon: N(w!["Longitude"]), time: N(w!["Time"]))).ToList();
        var passed = new List<(double time, JsonObject station)>();
        foreach (var s in Items("tollstations").OfType<JsonObject>())
        {
            var nearest = waypoints.Select(w => (w.time, meters: Meters(w.lat, w.lon, N(s["Latitude"]), N(s["Longitude"])))).OrderBy(w => w.meters).FirstOrDefault((0, double.MaxValue));
            if (nearest.meters > (s["Punktradius"] == null ? 100 : N(s["Punktradius"]))) continue;
            var station = s.DeepClone().AsObject();
            station["Passeringstid_Est"] = origin.AddSeconds(nearest.time).ToString("yyyyMMdd_HHmm", CultureInfo.InvariantCulture);
            if (s["Avgifter"] is JsonArray fees)
                station["Avgifter"] = new JsonArray(fees.Where(f => f?["Size_type_id"] == null || Text(f["Size_type_id"]) == Text(q["Bilsize"])).Select(f => f!.DeepClone()).ToArray());
            passed.Add((nearest.time, station));
        }
        await c.Json(new JsonObject { ["Tur"] = new JsonArray(new JsonObject { ["AvgiftsPunkter"] = new JsonArray(passed.OrderBy(p => p.time).Select(p => (JsonNode)p.station).ToArray()) }) });
        return true;
    }

    static double N(JsonNode? n) => double.Parse(Text(n) ?? "0", CultureInfo.InvariantCulture);

    static double Meters(double lat1, double lon1, double lat2, double lon2)
    {
        double r = Math.PI / 180, a = Math.Pow(Math.Sin((lat2 - lat1) * r / 2), 2) + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Pow(Math.Sin((lon2 - lon1) * r / 2), 2);
        return 6371000 * 2 * Math.Asin(Math.Sqrt(a));
    }
}
