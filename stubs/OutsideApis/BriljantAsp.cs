// Stand-in for the Briljant ASP web service (SOAP 1.1, Basic credentials), called by ZalsaLioExternalSyncBriljantAsp's invoice and supplier-invoice
// imports (226, 229) and TorraNor's MelroroBriljantASP module (224-241). None of this is part of the product. Its one
// operation, GetData(strDb, iID, strSQL), runs the SQL on the client's database and answers the rows as a DataTable.
// A run hands it the tables as collections named "<iID>.<strDb>.<table>" (e.g. "7.dr.rkf": client 7, database dr,
// table rkf) and the "users" (username, password) who may sign in; a call without credentials gets the 401 Basic
// challenge, one with credentials it doesn't hold 401. GetData loads that client's tables of strDb into an in-memory
// SQLite database and runs strSQL there, text in double quotes taken as in single and "top n" as "limit n" (an SQL
// error becomes a SOAP fault); integral columns come back as Int32 (or Int64), other numbers as Decimal, the rest as String.
using System.Data;
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Xml.Serialization;
using Microsoft.Data.Sqlite;

class BriljantAsp : StandIn
{
    public override string Name => "briljantasp";
    public override int Port => 28;
    static readonly XNamespace B = "Briljant", Soap = "http://schemas.xmlsoap.org/soap/envelope/";

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Method != "POST") return false;
        var auth = c.Header("Authorization");
        var basic = auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) ? Encoding.UTF8.GetString(Convert.FromBase64String(auth[6..])).Split(':', 2) : null;
        if (basic is not { Length: 2 } || !Where("users", "username", basic[0]).Any(u => Text(u["password"]) == basic[1]))
        {
            c.Ctx.Response.Headers["WWW-Authenticate"] = "Basic realm=\"Briljant\"";
            await c.Text("", status: 401);
            return true;
        }
        var call = XDocument.Parse(c.Body).Descendants(B + "GetData").Single();
        string db = call.Element(B + "strDb")!.Value, id = call.Element(B + "iID")!.Value, sql = call.Element(B + "strSQL")!.Value;
        DataTable table;
        try { table = Run($"{id}.{db}.", sql); }
        catch (Exception e)
        {
            await c.Text(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body", new XElement(Soap + "Fault",
                new XElement("faultcode", "s:Server"), new XElement("faultstring", e.Message)))).ToString(), "text/xml; charset=utf-8", 500);
            return true;
        }
        var result = new StringWriter();
        new XmlSerializer(typeof(DataTable), new XmlRootAttribute("GetDataResult") { Namespace = "Briljant" }).Serialize(result, table);
        await c.Text(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body",
            new XElement(B + "GetDataResponse", XElement.Parse(result.ToString())))).ToString(), "text/xml; charset=utf-8");
        return true;
    }

    /// <summary>Loads the collections named prefix + table into SQLite and runs sql there.</summary>
    DataTable Run(string prefix, string sql)
    {
        using var db = new SqliteConnection("Data Source=:memory:");
        db.Open();
        foreach (var file in Directory.GetFiles(Folder, prefix + "*.json"))
        {
            var name = Path.GetFileNameWithoutExtension(file);
            var rows = Items(name).OfType<JsonObject>().ToList();
            var columns = rows.SelectMany(r => r.Select(p => p.Key)).Distinct().ToList();
            if (columns.Count == 0) continue;
            Exec(db, $"create table [{name[prefix.Length..]}] ({string.Join(", ", columns.Select(x => $"[{x}]"))})");
            foreach (var row in rows)
            {
                using var insert = db.CreateCommand();
                insert.CommandText = $"insert into [{name[prefix.Length..]}] values ({string.Join(", ", columns.Select((_, i) => "$p" + i))})";
                for (int i = 0; i < columns.Count; i++)
                    insert.Parameters.AddWithValue("$p" + i, row[columns[i]] is JsonValue v
                        ? v.TryGetValue<long>(out var l) ? l : v.TryGetValue<double>(out var d) ? d : v.TryGetValue<bool>(out var b) ? (b ? 1 : 0) : (object?)Text(v) ?? DBNull.Value
                        : DBNull.Value);
                insert.ExecuteNonQuery();
            }
        }
        using var cmd = db.CreateCommand();
        // The service takes text in double quotes as well, SQLite only in single quotes; its "select top n" is SQLite's
        // "limit n" on the outer select and left out in a subquery (an exists test or a first value reads one row anyway).
        sql = Regex.Replace(sql, "\"([^\"]*)\"", m => "'" + m.Groups[1].Value.Replace("'", "''") + "'");
        var top = Regex.Match(sql, @"^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase);
        cmd.CommandText = Regex.Replace(sql, @"\btop\s+\d+\s", "", RegexOptions.IgnoreCase) + (top.Success ? " limit " + top.Groups[1].Value : "");
        using var reader = cmd.ExecuteReader();
        var values = new List<object?[]>();
        while (reader.Read())
        {
            var row = new object?[reader.FieldCount];
            for (int i = 0; i < row.Length; i++) row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
            values.Add(row);
        }
        var table = new DataTable("Table");
        for (int i = 0; i < reader.FieldCount; i++)
        {
            var present = values.Select(r => r[i]).Where(v => v != null).ToList();
            var type = present.Count == 0 || present.Any(v => v is string || v is byte[]) ? typeof(string)
                : present.All(v => v is long) ? (present.All(v => (long)v! is >= int.MinValue and <= int.MaxValue) ? typeof(int) : typeof(long))
                : typeof(decimal);
            var name = reader.GetName(i);
            while (table.Columns.Contains(name)) name += "1";
            table.Columns.Add(name, type);
        }
        foreach (var row in values)
            table.Rows.Add(row.Select((v, i) => v == null ? DBNull.Value : Convert.ChangeType(v, table.Columns[i].DataType, System.Globalization.CultureInfo.InvariantCulture)).ToArray());
        return table;
    }

    static void Exec(SqliteConnection db, string sql) { using var cmd = db.CreateCommand(); cmd.CommandText = sql; cmd.ExecuteNonQuery(); }
}
