// Stand-ins for the outside web services that the external syncs and workers call, for running the program on this
// machine. None of this is part of the product. One process serves every service: each is one file here, a class
// deriving from StandIn (StandIn.cs), found by reflection, and listens on 127.0.0.1:(--base + its Port).
//   Data a run hands a service: JSON arrays in DATA/<service>/<collection>.json (read at start, written back when the
//   program or a POST changes them), or POST /_stub/<collection> on the service's port with a JSON object or array
//   (appended); GET /_stub/<collection> lists a collection, what the program sent included.
//   Every request is appended to DATA/<service>/requests.log as one JSON line (time, method, path, query, headers, body).
//   Hosts fixed in code: each service names the hosts it stands in for; DATA/hosts.env gets
//   MELRORO_HOSTS=host=http://127.0.0.1:port,... (the setting 061's OutsideHost reads), which the start command exports.
//   A service that takes https (Https) listens on https://localhost:port with the certificate DIR/localhost.pem and
//   .key of --cert, made (self-signed, for localhost) when absent; the start command adds it to Mono's trust store.
// Usage: dotnet OutsideApisStandIn.dll [--base 5100] [--data DIR] [--cert DIR]
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

var opt = new Dictionary<string, string> { ["--base"] = "5100", ["--data"] = ".", ["--cert"] = "." };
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
    s.Init(Path.Combine(data, s.Name), s.Https ? $"https://localhost:{basePort + s.Port}" : $"http://127.0.0.1:{basePort + s.Port}");
    byPort[basePort + s.Port] = s;
}

if (byPort.Count == 0) { Console.WriteLine("no services"); return; }
var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.UseUrls(services.Select(s => s.Url).ToArray());
if (services.Any(s => s.Https))
{
    string pem = Path.Combine(opt["--cert"], "localhost.pem"), key = Path.Combine(opt["--cert"], "localhost.key");
    if (!File.Exists(pem))
    {
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=localhost", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var san = new SubjectAlternativeNameBuilder();
        san.AddDnsName("localhost");
        req.CertificateExtensions.Add(san.Build());
        using var made = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(10));
        Directory.CreateDirectory(opt["--cert"]);
        File.WriteAllText(pem, made.ExportCertificatePem());
        File.WriteAllText(key, rsa.ExportPkcs8PrivateKeyPem());
    }
    var cert = X509Certificate2.CreateFromPemFile(pem, key);
    builder.WebHost.UseKestrelHttpsConfiguration();
    builder.WebHost.ConfigureKestrel(k => k.ConfigureHttpsDefaults(h => h.ServerCertificate = X509CertificateLoader.LoadPkcs12(cert.Export(X509ContentType.Pkcs12), null)));
}
File.WriteAllText(Path.Combine(data, "hosts.env"), "MELRORO_HOSTS=" + string.Join(",",
    services.SelectMany(s => s.Hosts.Select(h => $"{h}={s.Url}"))) + "\n");
var app = builder.Build();
app.Run(async ctx => await byPort[ctx.Connection.LocalPort].Serve(ctx));
Console.WriteLine(string.Join("\n", services.Select(s => $"{s.Name} on {s.Url}")));
app.Run();
