// A stand-in for SQL Server for this project's tests and runs. It is no part of the product.
// It listens on a loopback TCP port and speaks TDS 7.x as System.Data.SqlClient (Mono's, net48) and
// Entity Framework 6 speak it: PRELOGIN (no encryption), LOGIN7, SQL batches, RPC sp_executesql,
// transaction requests and attention. Each T-SQL statement is translated with ScriptDom and run on SQLite,
// one database file per database name; a database that does not exist is made from the schema file
// (and the seed file) on first login.
// SQLSTANDIN_TRACE=1 prints every SQLite statement to stderr.
// Usage: dotnet SqlServerStandIn.dll --port 14330 --data DIR [--schema database/schema.sql] [--seed seed.sql] [--db NAME=FILE ...]
// (--db: a database of that name is made from FILE alone, as the ISA database of isa.sql is)
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Program
{
    public static string Dir, Schema, Seed;
    public static readonly Dictionary<string, string> Dbs = new(StringComparer.OrdinalIgnoreCase);
    public static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") == "1";

    static int Main(string[] args)
    {
        int port = 0;
        for (int i = 0; i + 1 < args.Length; i += 2)
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": Dir = Path.GetFullPath(args[i + 1]); break;
                case "--schema": Schema = Path.GetFullPath(args[i + 1]); break;
                case "--seed": Seed = Path.GetFullPath(args[i + 1]); break;
                case "--db": Dbs[args[i + 1].Split('=')[0]] = Path.GetFullPath(args[i + 1].Split('=', 2)[1]); break;
            }
        if (port == 0 || Dir == null) { Console.Error.WriteLine("usage: --port N --data DIR [--schema FILE] [--seed FILE]"); return 2; }
        Directory.CreateDirectory(Dir);
        SQLitePCL.Batteries_V2.Init();
        var l = new TcpListener(IPAddress.Loopback, port);
        l.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, databases in {Dir}");
        while (true)
        {
            var c = l.AcceptTcpClient();
            c.NoDelay = true;
            new Thread(() => new Session(c.GetStream()).Run()) { IsBackground = true }.Start();
        }
    }
}
