// Stand-ins for the outside web services that the external syncs and workers call, for running the program on this
// machine. None of this is part of the product. One process serves every service: each is one file here, a class
// deriving from StandIn (StandIn.cs), found by reflection, and listens on 127.0.0.1:(--base + its Port).
//   Data a run hands a service: JSON arrays in DATA/<service>/<collection>.json (read at start, written back when the
//   program or a POST changes them), or POST /_stub/<collection> on the service's port with a JSON object or array
//   (appended); GET /_stub/<collection> lists a collection, what the program sent included.
//   Every request is appended to DATA/<service>/requests.log as one JSON line (time, method, path, query, headers, body).
//   Hosts fixed in code: each service names the hosts it stands in for; DATA/hosts.env gets
//   MELRORO_HOSTS=host=http://127.0.0.1:port,... (the setting ZalsaLioCoreTypes's OutsideHost reads), which the start command exports.
//   A service marked Https listens with a self-signed certificate for 127.0.0.1, made once beside this program
//   (standin-https.pfx); DATA/https.crt is its public part, which the start command adds to Mono's trust store.
// Usage: dotnet OutsideApisStandIn.dll [--base 5100] [--data DIR]
using System.Net;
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
    s.Init(Path.Combine(data, s.Name), $"{(s.Https ? "https" : "http")}://127.0.0.1:{basePort + s.Port}");
    byPort[basePort + s.Port] = s;
}
var certificate = services.Any(s => s.Https) ? HttpsCertificate() : null;
File.WriteAllText(Path.Combine(data, "hosts.env"), "MELRORO_HOSTS=" + string.Join(",",
    services.SelectMany(s => s.Hosts.Select(h => $"{h}={s.Url}"))) + "\n");

if (byPort.Count == 0) { Console.WriteLine("no services"); return; }
var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.ConfigureKestrel(k =>
{
    foreach (var (port, s) in byPort)
        k.Listen(IPAddress.Loopback, port, l => { if (s.Https) l.UseHttps(certificate!); });
});
var app = builder.Build();
app.Run(async ctx => await byPort[ctx.Connection.LocalPort].Serve(ctx));
Console.WriteLine(string.Join("\n", services.Select(s => $"{s.Name} on {s.Url}")));
app.Run();

X509Certificate2 HttpsCertificate()
{
    string pfx = Path.Combine(AppContext.BaseDirectory, "standin-https.pfx");
    if (!File.Exists(pfx))
    {
        using var key = RSA.Create(2048);
        // a name of its own, so that checkouts side by side keep apart in the trust store (named by the subject's hash)
        var request = new CertificateRequest($"CN=OutsideApis stand-in {Guid.NewGuid():N}", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var names = new SubjectAlternativeNameBuilder();
        names.AddIpAddress(IPAddress.Loopback);
        names.AddDnsName("127.0.0.1");
        names.AddDnsName("localhost");
        request.CertificateExtensions.Add(names.Build());
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        using var made = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(10));
        File.WriteAllBytes(pfx, made.Export(X509ContentType.Pfx));
    }
    var cert = X509CertificateLoader.LoadPkcs12FromFile(pfx, null);
    File.WriteAllText(Path.Combine(data, "https.crt"), cert.ExportCertificatePem());
    return cert;
}
