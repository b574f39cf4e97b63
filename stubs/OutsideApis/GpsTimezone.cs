// Stand-in for the GPS time-zone service that ZalsaLio's trip summariser asks for a position's UTC offset
// (getTimeZoneOffset, host fixed in rekylgpsserver.Listener.vb). A run hands it "zones":
// {"minLatitude","maxLatitude","minLongitude","maxLongitude","offset"} (offset in seconds); a position in no zone
// gets 404, and the summariser then takes offset 0.
using System.Globalization;
using System.Text.Json.Nodes;

class GpsTimezone : StandIn
{
    public override string Name => "gpstimezone";
    public override int Port => 67;
    public override string[] Hosts => new[] { "admin.gps-timezone.example" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("GET", "api/gps/utc-offset")) return false;
        double lat = double.Parse(c.Q("latitude"), CultureInfo.InvariantCulture), lon = double.Parse(c.Q("longitude"), CultureInfo.InvariantCulture);
        double N(JsonObject z, string f) => double.Parse(Text(z[f]) ?? "0", CultureInfo.InvariantCulture);
        var zone = Items("zones").OfType<JsonObject>().FirstOrDefault(z =>
            N(z, "minLatitude") <= lat && lat <= N(z, "maxLatitude") && N(z, "minLongitude") <= lon && lon <= N(z, "maxLongitude"));
        if (zone == null) await c.Json(new { error = "no zone holds the position" }, 404);
        else await c.Json(new JsonObject { ["offset"] = zone["offset"]!.DeepClone() });
        return true;
    }
}
