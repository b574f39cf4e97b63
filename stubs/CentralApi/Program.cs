// A stand-in for the product's central and admin web APIs, for running the program on this machine. It is no
// part of the product. One process answers on two loopback ports (the api_central / api_admin seed rows):
//   central (--central, 5081): records each request and answers "OK" to the program's `?todo=...` calls
//     (the hourly `todo=insertserviceip&sqlserver=..&database=..&group=..` registration), and serves the central mail
//     box (028 CentralMailRepository) from the mails a run drops in DATA/mails/<id>.eml: api.asp?action=getmails
//     lists the ids not yet marked ("1,2,"), getmailblob&id= gives a mail's bytes, setprocessed/setrejected&id= move
//     it to DATA/mails/processed/ or rejected/ (a mail marked both ends in rejected/); 404 to anything else.
//   admin (--admin, 5082), as TorraNor.vb and 037 call it:
//     GET  api/melroro-service/remote-commands?SystemId=1&Group=1&IsExecuted=false  the queued, unexecuted commands
//     POST api/melroro-service/remote-commands?SystemId=1&Group=1&CommandType=1     queues a command (1 = shut down)
//     POST api/melroro-service/remote-commands/{id}/executed                        marks a command executed
//     GET  api/MelroroSystem/{id}/api-url                                           {"systemBaseApiUrl": this port + "v1/"}
//   Anything else gets 404 (the start command points the Postmark and Fortnox URLs here, so nothing leaves the machine).
// Every request is appended to DATA/requests.log ("central|admin METHOD path?query"). Commands live in memory.
// Usage: dotnet CentralApiStandIn.dll [--central 5081] [--admin 5082] [--data DIR]
using System.Text.RegularExpressions;

var opt = new Dictionary<string, string> { ["--central"] = "5081", ["--admin"] = "5082", ["--data"] = "." };
for (int i = 0; i + 1 < args.Length; i += 2) opt[args[i]] = args[i + 1];
int central = int.Parse(opt["--central"]), admin = int.Parse(opt["--admin"]);
Directory.CreateDirectory(opt["--data"]);
string log = Path.Combine(Path.GetFullPath(opt["--data"]), "requests.log");
var commands = new List<Command>();

var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.UseUrls($"http://127.0.0.1:{central}", $"http://127.0.0.1:{admin}");
var app = builder.Build();
app.Run(async ctx =>
{
    var req = ctx.Request;
    bool isCentral = ctx.Connection.LocalPort == central;
    // 037 joins "api_admin" + "/api/...", giving a double slash: paths are compared with slashes collapsed.
    string path = Regex.Replace(req.Path.Value ?? "", "/+", "/").Trim('/');
    lock (commands) File.AppendAllText(log, $"{DateTime.Now:s} {(isCentral ? "central" : "admin")} {req.Method} /{path}{req.QueryString}\n");
    string Q(string k) => req.Query[k].ToString();
    Match m;
    if (isCentral)
    {
        if (req.Query.ContainsKey("todo")) { await ctx.Response.WriteAsync("OK"); return; }
        string mails = Path.Combine(Path.GetFullPath(opt["--data"]), "mails"), id = Regex.Replace(Q("id"), @"\D", "");
        string Mail(string id) => new[] { "", "processed", "rejected" }.Select(d => Path.Combine(mails, d, id + ".eml")).FirstOrDefault(File.Exists);
        if (path == "api.asp" && Q("action") == "getmails")
        {
            var ids = Directory.Exists(mails) ? Directory.GetFiles(mails, "*.eml").Select(Path.GetFileNameWithoutExtension).Where(n => n.All(char.IsDigit)).OrderBy(int.Parse) : Enumerable.Empty<string>();
            await ctx.Response.WriteAsync(string.Concat(ids.Select(n => n + ",")));
            return;
        }
        if (path == "api.asp" && Q("action") == "getmailblob" && Mail(id) is string blob) { await ctx.Response.Body.WriteAsync(File.ReadAllBytes(blob)); return; }
        if (path == "api.asp" && Q("action") is "setprocessed" or "setrejected" && Mail(id) is string file)
        {
            string to = Path.Combine(mails, Q("action")[3..], id + ".eml");
            Directory.CreateDirectory(Path.GetDirectoryName(to)!);
            if (file != to) File.Move(file, to, true);
            await ctx.Response.WriteAsync("OK");
            return;
        }
    }
    else if (path == "api/melroro-service/remote-commands" && req.Method == "GET")
    {
        List<Command> list;
        lock (commands) list = commands.Where(c => c.Executed == null && c.SystemId == Q("SystemId") && c.Group.ToString() == Q("Group")).ToList();
        await ctx.Response.WriteAsJsonAsync(list);
        return;
    }
    else if (path == "api/melroro-service/remote-commands" && req.Method == "POST")
    {
        Command c;
        lock (commands) commands.Add(c = new Command { Id = commands.Count + 1, SystemId = Q("SystemId"), Group = int.Parse(Q("Group")), CommandType = int.Parse(Q("CommandType")), Created = DateTime.Now });
        await ctx.Response.WriteAsJsonAsync(c);
        return;
    }
    else if ((m = Regex.Match(path, @"^api/melroro-service/remote-commands/(\d+)/executed$")).Success && req.Method == "POST")
    {
        lock (commands) foreach (var c in commands.Where(c => c.Id == int.Parse(m.Groups[1].Value))) c.Executed = DateTime.Now;
        return;
    }
    else if (Regex.IsMatch(path, @"^api/MelroroSystem/[^/]+/api-url$"))
    {
        await ctx.Response.WriteAsJsonAsync(new { systemBaseApiUrl = $"http://127.0.0.1:{admin}/v1/" });
        return;
    }
    ctx.Response.StatusCode = 404;
});
app.Run();

class Command
{
    public int Id { get; set; }
    public string SystemId { get; set; }
    public int Group { get; set; }
    public int CommandType { get; set; }
    public DateTime Created { get; set; }
    public DateTime? Executed { get; set; }
}
