// Stand-in for the ERP's (Agresso) SOAP web services that ZalsaLioExternalSyncAgresso's imports call: QueryEngineV201101 (views) and
// DocArchiveV201101 (documents); no part of the product. SOAP 1.1 on any path, the operation from SOAPAction.
// Data: "users" ({Username, Client, Password}, the ERP login each call carries); "views" ({Name, Rows: [{column: value}]},
// a view's TemplateId is its Id); "documents" ({DocId, DocType, FileContent (base64)}). Check-outs are kept in "checkouts".
//   GetTemplateList -> the views' ids and names; GetSearchCriteria(templateId) -> one criterion per column of its rows;
//   GetTemplateResultOptions -> the options; GetTemplateResultAsXML -> the view's rows that match every criterion with a
//   FromValue ("=": equal, "*" matches any text, a date matches the day), as escaped <Agresso><AgressoQE> text;
//   CheckOut -> the document's revision; CancelCheckOut -> ends a check-out. Unknown login or template: a SOAP fault.
using System.Security;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Xml.Linq;

class Agresso : StandIn
{
    public override string Name => "agresso";
    public override int Port => 36;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Method != "POST" || string.IsNullOrEmpty(c.Header("SOAPAction"))) return false;
        var action = c.Header("SOAPAction").Trim('"');
        string ns = action.Substring(0, action.LastIndexOf('/')), op = action.Substring(ns.Length + 1);
        var request = XDocument.Parse(c.Body).Descendants().First(e => e.Name.LocalName == op);
        string V(XElement? e, string name) => e?.Elements().FirstOrDefault(x => x.Name.LocalName == name)?.Value ?? "";
        var credentials = request.Elements().FirstOrDefault(e => e.Name.LocalName == "credentials");
        if (!Items("users").OfType<JsonObject>().Any(u => Text(u["Username"]) == V(credentials, "Username") && Text(u["Client"]) == V(credentials, "Client") && Text(u["Password"]) == V(credentials, "Password")))
            return await Fault(c, "Invalid credentials for user " + V(credentials, "Username"));

        string result;
        switch (op)
        {
            case "GetTemplateList":
                result = "<TemplateHeaderList>" + string.Concat(Items("views").OfType<JsonObject>().Select(v =>
                    $"<TemplateHeader><TemplateId>{Text(v["Id"])}</TemplateId><Name>{SecurityElement.Escape(Text(v["Name"]))}</Name></TemplateHeader>")) + "</TemplateHeaderList>";
                break;
            case "GetSearchCriteria":
                var view = Where("views", "Id", V(request, "templateId")).FirstOrDefault();
                if (view == null) return await Fault(c, "Unknown template " + V(request, "templateId"));
                result = "<SearchCriteriaPropertiesList>" + string.Concat(Columns(view).Select(col =>
                    $"<SearchCriteriaProperties><ColumnName>{col}</ColumnName><RestrictionType></RestrictionType><FromValue></FromValue><ToValue></ToValue></SearchCriteriaProperties>")) + "</SearchCriteriaPropertiesList>";
                break;
            case "GetTemplateResultOptions":
                result = "<RemoveHiddenColumns>false</RemoveHiddenColumns>";
                break;
            case "GetTemplateResultAsXML":
                var input = request.Elements().First(e => e.Name.LocalName == "input");
                view = Where("views", "Id", V(input, "TemplateId")).FirstOrDefault();
                if (view == null) return await Fault(c, "Unknown template " + V(input, "TemplateId"));
                var criteria = input.Descendants().Where(e => e.Name.LocalName == "SearchCriteriaProperties" && V(e, "FromValue") != "").ToList();
                var rows = (view["Rows"] as JsonArray ?? new JsonArray()).OfType<JsonObject>()
                    .Where(r => criteria.All(k => Matches(Text(r.FirstOrDefault(p => string.Equals(p.Key, V(k, "ColumnName"), StringComparison.OrdinalIgnoreCase)).Value), V(k, "FromValue"))));
                var xml = new XElement("Agresso", rows.Select(r => new XElement("AgressoQE", r.Select(p => new XElement(p.Key, Text(p.Value))))));
                result = "<TemplateResult>" + SecurityElement.Escape(xml.ToString(SaveOptions.DisableFormatting)) + "</TemplateResult>";
                break;
            case "CheckOut":
                var doc = Items("documents").OfType<JsonObject>().FirstOrDefault(d => Text(d["DocId"]) == V(V2(request, "request"), "DocId") && Text(d["DocType"]) == V(V2(request, "request"), "DocType"));
                if (doc == null) return await Fault(c, "Document not found");
                Add("checkouts", new JsonObject { ["DocId"] = Text(doc["DocId"]), ["DocType"] = Text(doc["DocType"]), ["time"] = DateTime.Now.ToString("s") });
                result = $"<Revision><FileContent>{Text(doc["FileContent"])}</FileContent></Revision>";
                break;
            case "CancelCheckOut":
                lock (Lock)
                {
                    var open = Items("checkouts").OfType<JsonObject>().Where(d => Text(d["DocId"]) == V(V2(request, "request"), "DocId") && d["cancelled"] == null).ToList();
                    open.ForEach(d => d["cancelled"] = DateTime.Now.ToString("s"));
                    Save("checkouts");
                }
                result = "";
                break;
            default:
                return await Fault(c, "Operation not supported: " + op);
        }
        await c.Text($"<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><{op}Response xmlns=\"{ns}\"><{op}Result>{result}</{op}Result></{op}Response></s:Body></s:Envelope>", "text/xml; charset=utf-8");
        return true;
    }

    static XElement? V2(XElement e, string name) => e.Elements().FirstOrDefault(x => x.Name.LocalName == name);

    static IEnumerable<string> Columns(JsonObject view) =>
        (view["Rows"] as JsonArray ?? new JsonArray()).OfType<JsonObject>().SelectMany(r => r.Select(p => p.Key)).Distinct();

    /// <summary>"=" as the QueryEngine reads a criterion: "*" stands for any text; a day (yyyy-MM-dd) matches a date-time on that day.</summary>
    static bool Matches(string? value, string criterion)
    {
        if (value == null) return false;
        var pattern = "^" + Regex.Escape(criterion).Replace("\\*", ".*") + (Regex.IsMatch(criterion, @"^\d{4}-\d\d-\d\d$") ? "" : "$");
        return Regex.IsMatch(value, pattern, RegexOptions.IgnoreCase);
    }

    static async Task<bool> Fault(Call c, string message)
    {
        await c.Text("<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><s:Fault><faultcode>s:Client</faultcode><faultstring>"
            + SecurityElement.Escape(message) + "</faultstring></s:Fault></s:Body></s:Envelope>", "text/xml; charset=utf-8", 500);
        return true;
    }
}
