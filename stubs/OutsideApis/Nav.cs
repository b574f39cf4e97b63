// Stand-in for a Dynamics NAV server as TorraNor's NavIntegration calls it (Parameter1 = base URL, Parameter2 domain/user,
// Parameter3 password): its OData web services (imports 177-303) and the WS_ImportXMLToNav codeunit (export 189). None
// of this is part of the product. A call without credentials gets the 401 Basic challenge.
//   GET {base}/{Resource}?$top&$skip&$filter: an Atom feed of the records of collection "<Resource>" (e.g.
//   "CustomerList", "ItemList", "SalesInvoiceHeader") that pass $filter (OData.cs), one entry each, its fields as
//   d:<name> under m:properties.
//   POST {base} (SOAP, SOAPAction ...WS_ImportXMLToNav:<Operation>, the document as text in txtXml): kept in the
//   collection "<Operation>" (e.g. "PostCustomerXml") with a new Id, its root element name and the document, and
//   answered with <Operation>_Result/return_value holding <...Response> (PostCustomerXml -> PostCustomerResponse):
//   TransactionStatus TRUE, the message "CREATED <Id>" and Header/DocumentNo <Id>; a document that doesn't parse as
//   XML gets TransactionStatus FALSE and the parser's message.
using System.Text.Json.Nodes;
using System.Xml.Linq;

class Nav : StandIn
{
    public override string Name => "nav";
    public override int Port => 29;
    static readonly XNamespace Ws = "urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav", Soap = "http://schemas.xmlsoap.org/soap/envelope/",
        Atom = "http://www.w3.org/2005/Atom", D = "http://schemas.microsoft.com/ado/2007/08/dataservices", M = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Header("Authorization").StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) && !c.Header("Authorization").StartsWith("NTLM ", StringComparison.OrdinalIgnoreCase) && !c.Header("Authorization").StartsWith("Negotiate ", StringComparison.OrdinalIgnoreCase))
        {
            c.Ctx.Response.Headers["WWW-Authenticate"] = "Basic realm=\"NAV\"";
            await c.Text("", status: 401);
            return true;
        }
        if (c.Method == "GET")
        {
            string resource = c.Path.Split('/').Last();
            var records = OData.Page(OData.Filter(Items(resource).OfType<JsonObject>().ToList(), c.Q("$filter")), c);
            var url = Url + "/" + c.Path;
            var feed = new XElement(Atom + "feed", new XAttribute(XNamespace.Xmlns + "d", D), new XAttribute(XNamespace.Xmlns + "m", M),
                new XElement(Atom + "id", url), new XElement(Atom + "title", resource), new XElement(Atom + "updated", DateTime.UtcNow.ToString("s") + "Z"),
                new XElement(Atom + "link", new XAttribute("rel", "self"), new XAttribute("href", resource)),
                records.Select((r, i) => new XElement(Atom + "entry", new XElement(Atom + "id", $"{url}({i})"), new XElement(Atom + "title"),
                    new XElement(Atom + "updated", DateTime.UtcNow.ToString("s") + "Z"), new XElement(Atom + "link", new XAttribute("href", resource)),
                    new XElement(Atom + "content", new XAttribute("type", "application/xml"),
                        new XElement(M + "properties", r.Select(p => new XElement(D + p.Key, Text(p.Value))))))));
            await c.Text(feed.ToString(), "application/atom+xml;type=feed;charset=utf-8");
            return true;
        }
        if (c.Method != "POST") return false;
        var operation = XDocument.Parse(c.Body).Descendants(Soap + "Body").Elements().First();
        string name = operation.Name.LocalName, responseName = (name.EndsWith("Xml") ? name[..^3] : name) + "Response";
        string text = operation.Element(Ws + "txtXml")?.Value ?? "";
        XElement reply;
        try
        {
            var document = XDocument.Parse(text);
            var record = Add(name, new JsonObject { ["Root"] = document.Root!.Name.LocalName, ["Xml"] = text, ["Received"] = DateTime.Now.ToString("s") });
            reply = new XElement(responseName, new XElement("TransactionStatus", "TRUE"), new XElement("Messages", new XElement("Message", "CREATED " + record["Id"])),
                new XElement("Header", new XElement("DocumentNo", record["Id"]!.ToString())));
        }
        catch (System.Xml.XmlException e)
        {
            reply = new XElement(responseName, new XElement("TransactionStatus", "FALSE"), new XElement("Messages", new XElement("Message", e.Message)));
        }
        await c.Text(new XElement(Soap + "Envelope", new XElement(Soap + "Body",
            new XElement(Ws + (name + "_Result"), new XElement(Ws + "return_value", reply.ToString())))).ToString(), "text/xml; charset=utf-8");
        return true;
    }
}
