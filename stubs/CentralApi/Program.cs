// A stand-in for the product's own services, for running the program on this machine. It is no part of the product.
// One process answers on two loopback ports (the api_central / api_admin seed rows); each is a StandIn (the frame
// of stubs/OutsideApis, StandIn.cs): it records every request in DATA/<central|admin>/requests.log, keeps its
// collections in DATA/<central|admin>/<collection>.json and takes data from a run by POST /_stub/<collection>.
//   central (--central, 5081): Central.cs: the `?todo=` registration, the central mail calls (api.asp), the metrics
//     post (ZalsaLioBackgroundWorkersActiveU), and the product's web pages (system_base_full_url = <central>/system/).
//   admin (--admin, 5082): Admin.cs: remote commands, the api-url lookup, e-supplier invoices (ZalsaLioExternalSyncESupplierInv), OAuth
//     identities (ZalsaLioBackgroundWorkersOauth); and ProductApi.cs: the product's REST API (`[{systemId}/]v1/...`), whose base the api-url
//     lookup answers. It reads and stamps the stand-in database given by --sql, as the product's API would.
// Hosts fixed in code that it stands in for (Central.Hosts, Admin.Hosts) are written to DATA/hosts as host=url,...,
// which the start command adds to MELRORO_HOSTS.
// Usage: dotnet CentralApiStandIn.dll [--central 5081] [--admin 5082] [--data DIR] [--sql CONNECTION_STRING]
var opt = new Dictionary<string, string> { ["--central"] = "5081", ["--admin"] = "5082", ["--data"] = ".", ["--sql"] = "" };
for (int i = 0; i + 1 < args.Length; i += 2) opt[args[i]] = args[i + 1];
int centralPort = int.Parse(opt["--central"]), adminPort = int.Parse(opt["--admin"]);
string data = Path.GetFullPath(opt["--data"]);
var central = new Central();
var admin = new Admin(opt["--sql"]);
central.Init(Path.Combine(data, central.Name), $"http://127.0.0.1:{centralPort}");
admin.Init(Path.Combine(data, admin.Name), $"http://127.0.0.1:{adminPort}");
File.WriteAllText(Path.Combine(data, "hosts"), string.Join(",", new StandIn[] { central, admin }.SelectMany(s => s.Hosts.Select(h => $"{h}={s.Url}"))));

var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.UseUrls(central.Url, admin.Url);
var app = builder.Build();
app.Run(ctx => (ctx.Connection.LocalPort == centralPort ? (StandIn)central : admin).Serve(ctx));
app.Run();
