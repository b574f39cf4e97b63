// The frame every outside-service stand-in here shares (see Program.cs): its data folder, the request record, the
// /_stub data calls, and small helpers to answer. A service overrides Handle and returns false for a call it
// doesn't know (404). Nothing here answers on its own: what a service answers comes from its collections.
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

abstract class StandIn
{
    /// <summary>Folder name under DATA and name in logs.</summary>
    public abstract string Name { get; }
    /// <summary>Offset of this service's port from --base.</summary>
    public abstract int Port { get; }
    /// <summary>Hosts fixed in code that this service stands in for (MELRORO_HOSTS).</summary>
    public virtual string[] Hosts => Array.Empty<string>();
    /// <summary>Listens with https (the stand-in certificate, see Program.cs) for a client library that refuses http.</summary>
    public virtual bool Https => false;
    public string Url { get; private set; } = "";
    public string Folder { get; private set; } = "";
    readonly Dictionary<string, JsonArray> _collections = new();
    protected readonly object Lock = new();

    public void Init(string folder, string url) { Folder = folder; Url = url; Directory.CreateDirectory(folder); }

    /// <summary>Answers one call; false when the service has no such call.</summary>
    protected abstract Task<bool> Handle(Call c);

    public async Task Serve(HttpContext ctx)
    {
        var c = await Call.Read(ctx);
        lock (Lock)
            File.AppendAllText(Path.Combine(Folder, "requests.log"), JsonSerializer.Serialize(new
            {
                time = DateTime.Now.ToString("s"), method = c.Method, path = "/" + c.Path, query = ctx.Request.QueryString.Value,
                headers = ctx.Request.Headers.ToDictionary(h => h.Key, h => h.Value.ToString()), body = c.Body
            }) + "\n");
        try
        {
            Match m;
            if ((m = Regex.Match(c.Path, "^_stub/([^/]+)$")).Success)
            {
                if (c.Method == "GET") { await c.Json(Items(m.Groups[1].Value)); return; }
                var node = JsonNode.Parse(c.Body);
                foreach (var item in node is JsonArray a ? a.ToList() : new List<JsonNode?> { node })
                    Add(m.Groups[1].Value, item!.DeepClone().AsObject());
                await c.Json(Items(m.Groups[1].Value));
                return;
            }
            if (!await Handle(c)) { ctx.Response.StatusCode = 404; }
        }
        catch (Exception e)
        {
            ctx.Response.StatusCode = 500;
            await ctx.Response.WriteAsync(e.ToString());
        }
    }

    /// <summary>A collection: DATA/Name/name.json, read on first use.</summary>
    public JsonArray Items(string name)
    {
        lock (Lock)
        {
            if (!_collections.TryGetValue(name, out var list))
            {
                string file = Path.Combine(Folder, name + ".json");
                list = File.Exists(file) ? JsonNode.Parse(File.ReadAllText(file))!.AsArray() : new JsonArray();
                _collections[name] = list;
            }
            return list;
        }
    }

    /// <summary>Adds an item (an int id in idField is given when it has none, in any case) and writes the collection back.</summary>
    public JsonObject Add(string name, JsonObject item, string idField = "Id")
    {
        lock (Lock)
        {
            var list = Items(name);
            if (idField != null && !item.Any(p => p.Key.Equals(idField, StringComparison.OrdinalIgnoreCase)))
                item[idField] = list.Select(i => (int?)(i?[idField] is JsonValue v && v.TryGetValue<int>(out var n) ? n : 0)).DefaultIfEmpty(0).Max() + 1;
            list.Add(item);
            Save(name);
            return item;
        }
    }

    /// <summary>The items whose field equals value (compared as text, case-insensitively).</summary>
    public List<JsonObject> Where(string name, string field, string value)
    {
        lock (Lock) return Items(name).OfType<JsonObject>().Where(i => string.Equals(Text(i[field]), value, StringComparison.OrdinalIgnoreCase)).ToList();
    }

    /// <summary>Writes a collection back after its items were changed in place.</summary>
    public void Save(string name)
    {
        lock (Lock) File.WriteAllText(Path.Combine(Folder, name + ".json"), Items(name).ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
    }

    /// <summary>Issues a bearer token to the client that asks, keeps it in "tokens", and answers the OAuth shape.</summary>
    protected Task Token(Call c, string client)
    {
        string token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd('=');
        Add("tokens", new JsonObject { ["client"] = client, ["access_token"] = token, ["issued"] = DateTime.Now.ToString("s") }, null!);
        return c.Json(new { access_token = token, token_type = "Bearer", expires_in = 3600, refresh_token = token });
    }

    public static string? Text(JsonNode? n) => n == null ? null : n is JsonValue v && v.TryGetValue<string>(out var s) ? s : n.ToJsonString();
}

/// <summary>One request: its method, path (slashes collapsed, no leading or trailing slash), query and body.</summary>
class Call
{
    public HttpContext Ctx = null!;
    public string Method = "", Path = "", Body = "";
    public byte[] Bytes = Array.Empty<byte>();

    public static async Task<Call> Read(HttpContext ctx)
    {
        var ms = new MemoryStream();
        ctx.Request.EnableBuffering(); // kept, so a service may still read Request.Form
        await ctx.Request.Body.CopyToAsync(ms);
        ctx.Request.Body.Position = 0;
        var bytes = ms.ToArray();
        return new Call
        {
            Ctx = ctx, Method = ctx.Request.Method, Bytes = bytes, Body = Encoding.UTF8.GetString(bytes),
            Path = Regex.Replace(ctx.Request.Path.Value ?? "", "/+", "/").Trim('/'),
        };
    }

    public string Q(string key) => Ctx.Request.Query[key].ToString();
    public string Header(string key) => Ctx.Request.Headers[key].ToString();
    public JsonNode? JsonBody => string.IsNullOrWhiteSpace(Body) ? null : JsonNode.Parse(Body);
    public Dictionary<string, string> Form => Body.Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
        .ToDictionary(p => Uri.UnescapeDataString(p[0].Replace('+', ' ')), p => p.Length > 1 ? Uri.UnescapeDataString(p[1].Replace('+', ' ')) : "");

    /// <summary>Matches method and path (a regex over the whole path); the groups are in Last.</summary>
    public bool Is(string method, string pattern)
    {
        if (!string.Equals(method, Method, StringComparison.OrdinalIgnoreCase)) return false;
        Last = Regex.Match(Path, "^" + pattern + "$", RegexOptions.IgnoreCase);
        return Last.Success;
    }
    public Match Last = Match.Empty;
    public string this[int group] => Last.Groups[group].Value;

    public Task Json(object? body, int status = 200)
    {
        Ctx.Response.StatusCode = status;
        Ctx.Response.ContentType = "application/json; charset=utf-8";
        return Ctx.Response.WriteAsync(body is JsonNode n ? n.ToJsonString() : JsonSerializer.Serialize(body));
    }

    public Task Text(string body, string contentType = "text/plain; charset=utf-8", int status = 200)
    {
        Ctx.Response.StatusCode = status;
        Ctx.Response.ContentType = contentType;
        return Ctx.Response.WriteAsync(body);
    }
}
