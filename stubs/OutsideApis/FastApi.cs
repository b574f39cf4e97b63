// Stand-in for FastAPI (ZalsaLioExternalSyncFastAPI FastAPI case 347, order 348, errand 349, Syrerio order 361 and order export 356), the
// Fi2 XML facility API, not part of the product. The config's Parameter1 points at it. Collections:
//   users:  who may sign in, {"user","password"}; tokens: the access tokens it issued
//   fi2case, fi2order, fi2errand, fi2property, fi2structure, fi2spatisystem, fi2space: {"Id","xml"}, each the entity's
//           Fi2 XML (an xml without the namespace http://www.fi2.se/schemas/1.31 is read in it)
//   GET v1/api/login?user&password      <FastAPI-AccessToken>; a wrong user or password gets 401 <errormessage>
//   every other call needs a held Access-Token header (401 <errormessage> otherwise)
//   GET v1/api/{entity}/?filter=...&offset=n   <fi2simplemessage> with up to 50 entities from offset; the filter
//       {entity}_value.fi2value_code[Code]>:'date' keeps those with a *_value of that code at or after date
//   GET v1/api/{entity}/{id}            the entity (404 <errormessage> when not held)
//   PUT v1/api/{entity}/{id}            each element sent replaces the held one of the same name and usage, item,
//                                       value code or class scheme (or is added); the rest of the entity stays
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Xml.Linq;

class FastApi : StandIn
{
    static readonly XNamespace Fi2 = "http://www.fi2.se/schemas/1.31";
    const int PageSize = 50;

    public override string Name => "fastapi";
    public override int Port => 53;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", "v1/api/login"))
        {
            if (!Items("users").OfType<JsonObject>().Any(u => Text(u["user"]) == c.Q("user") && Text(u["password"]) == c.Q("password")))
                return await Error(c, 401, "Fel användarnamn eller lösenord.");
            string token = Guid.NewGuid().ToString("N");
            Add("tokens", new JsonObject { ["user"] = c.Q("user"), ["token"] = token, ["issued"] = DateTime.Now.ToString("s") }, null!);
            await c.Text(new XElement("FastAPI-AccessToken", token).ToString(), "application/xml; charset=utf-8");
            return true;
        }
        if (!c.Is(c.Method, "v1/api/(fi2[a-z]+)(?:/([^/]+))?")) return false;
        string entity = c[1], id = c[2];
        if (Where("tokens", "token", c.Header("Access-Token")).Count == 0)
            return await Error(c, 401, "Ogiltig eller saknad Access-Token.");
        if (c.Method == "GET" && id == "")
        {
            var filter = Regex.Match(c.Q("filter"), @"^\w+_value\.fi2value_code\[(\w+)\]>:'([^']*)'$");
            var items = Items(entity).OfType<JsonObject>().Select(Entity)
                .Where(x => !filter.Success || string.CompareOrdinal(Value(x, filter.Groups[1].Value), filter.Groups[2].Value) >= 0)
                .Skip(int.TryParse(c.Q("offset"), out var offset) ? offset : 0).Take(PageSize);
            await Xml(c, new XElement(Fi2 + "fi2simplemessage", items));
            return true;
        }
        var held = Where(entity, "Id", id).FirstOrDefault();
        if (held == null) return await Error(c, 404, $"{entity} {id} finns inte.");
        if (c.Method == "GET")
        {
            await Xml(c, Entity(held));
            return true;
        }
        if (c.Method != "PUT") return false;
        var stored = Entity(held);
        foreach (var sent in InFi2(XElement.Parse(c.Body)).Elements())
        {
            var same = stored.Elements().FirstOrDefault(e => Key(e) == Key(sent));
            if (same != null) same.ReplaceWith(sent); else stored.Add(sent);
        }
        lock (Lock) { held["xml"] = stored.ToString(); Save(entity); }
        await Xml(c, stored);
        return true;
    }

    static XElement Entity(JsonObject item) => InFi2(XElement.Parse(Text(item["xml"])!));

    /// <summary>The element with every name that has no namespace put in Fi2's.</summary>
    static XElement InFi2(XElement x)
    {
        foreach (var e in x.DescendantsAndSelf().Where(e => e.Name.Namespace == XNamespace.None))
            e.Name = Fi2 + e.Name.LocalName;
        return x;
    }

    /// <summary>The text of the entity's *_value (an errand's are fi2case_value) whose fi2value_code is code.</summary>
    static string? Value(XElement x, string code) => x.Elements().Where(v => v.Name.LocalName.EndsWith("_value"))
        .FirstOrDefault(v => (string?)v.Element(Fi2 + "fi2value_code") == code)?.Element(Fi2 + "fi2value_value")?.Value;

    static string Key(XElement e) => string.Join("|", e.Name.LocalName, (string?)e.Attribute("usage"), (string?)e.Attribute("fi2item"),
        (string?)e.Element(Fi2 + "fi2value_code"), e.Descendants(Fi2 + "fi2scheme_id").FirstOrDefault()?.Value);

    static Task Xml(Call c, XElement x) => c.Text(x.ToString(), "application/xml; charset=utf-8");

    static async Task<bool> Error(Call c, int status, string message)
    {
        await c.Text(new XElement("errormessage", new XElement("errorcode", status), new XElement("friendlymessage", message)).ToString(),
            "application/xml; charset=utf-8", status);
        return true;
    }
}
