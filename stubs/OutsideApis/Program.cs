// Stand-ins for the outside web services that the external syncs and workers call, for running the program on this
// machine. None of this is part of the product. One process serves every service: each is one file here, a class
// deriving from StandIn (StandIn.cs), found by reflection, and listens on 127.0.0.1:(--base + its Port).
//   Data a run hands a service: JSON arrays in DATA/<service>/<collection>.json (read at start, written back when the
//   program or a POST changes them), or POST /_stub/<collection> on the service's port with a JSON object or array
//   (appended); GET /_stub/<collection> lists a collection, what the program sent included.
//   Every request is appended to DATA/<service>/requests.log as one JSON line (time, method, path, query, headers, body).
//   Hosts fixed in code: each service names the hosts it stands in for; DATA/hosts.env gets
//   MELRORO_HOSTS=host=http://127.0.0.1:port,... (the setting 061's OutsideHost reads), which the start command exports.
// Usage: dotnet OutsideApisStandIn.dll [--base 5100] [--data DIR]
using System.Reflection;

var opt = new Dictionary<string, string> { ["--base"] = "5100", ["--data"] = "." };
for (int i = 0; i + 1 < args.Length; i += 2) opt[args[i]] = args[i + 1];
int basePort = int.Parse(opt["--base"]);
string data = Path.GetFullPath(opt["--data"]);
Directory.CreateDirectory(data);

var services = Assembly.GetExecutingAssembly().GetTypes()
    .Where(t => t.IsSubclassOf(typeof(StandIn)) && !t.IsAbstract)
    .Select(t => (StandIn)Activator.CreateInstance(t)!).OrderBy(s => s.Port).ToList();
foreach (var dup in services.GroupBy(s => s.Port).Where(g => g.Count() > 1))
    throw new Exception($"port offset {dup.Key} is taken by {string.Join(", ", dup.Select(s => s.Name))}");
var byPort = new Dictionary<int, StandIn>();
foreach (var s in services)
{
    s.Init(Path.Combine(data, s.Name), $"http://127.0.0.1:{basePort + s.Port}");
    byPort[basePort + s.Port] = s;
}
File.WriteAllText(Path.Combine(data, "hosts.env"), "MELRORO_HOSTS=" + string.Join(",",
    services.SelectMany(s => s.Hosts.Select(h => $"{h}={s.Url}"))) + "\n");

if (byPort.Count == 0) { Console.WriteLine("no services"); return; }
var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.UseUrls(byPort.Keys.Select(p => $"http://127.0.0.1:{p}").ToArray());
var app = builder.Build();
app.Run(async ctx => await byPort[ctx.Connection.LocalPort].Serve(ctx));
Console.WriteLine(string.Join("\n", services.Select(s => $"{s.Name} on {s.Url}")));
app.Run();
