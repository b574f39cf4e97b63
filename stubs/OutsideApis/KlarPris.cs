// Stand-in for the KlarPris price-database API that ZalsaLioExternalSyncKlarPris's wholesaler import (type 384) and ZalsaLioExternalSyncZenvatra's EDI import with article
// lookup (type 387) call; no part of the product. Data: "accounts" ({apikey, token}, the keys it takes); "wholesalers"
// (the customer's wholesalers: Id, Name, TrialAvailable, ImageUrl, HasLogin); "products" (Number, Description, Ean,
// ManufacturerLogo, ImageUrl, Prices: [{WholesalerId, Group, ListPrice, Price, Unit}]).
//   GET {any path}GetCustomerWholesalers?apikey&token&searchText -> the wholesalers
//   GET {any path}SearchProducts?apikey&token&searchText -> the products whose Number, Ean or Description holds the text
//   An unknown apikey/token pair: 401.
using System.Text.Json.Nodes;

class KlarPris : StandIn
{
    public override string Name => "klarpris";
    public override int Port => 42;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("GET", "(.*/)?(GetCustomerWholesalers|SearchProducts)")) return false;
        if (!Items("accounts").OfType<JsonObject>().Any(a => Text(a["apikey"]) == c.Q("apikey") && Text(a["token"]) == c.Q("token")))
        {
            await c.Json(new { Message = "Authorization has been denied for this request." }, 401);
            return true;
        }
        if (c[2] == "GetCustomerWholesalers")
        {
            await c.Json(Items("wholesalers"));
            return true;
        }
        var text = c.Q("searchText");
        await c.Json(new JsonArray(Items("products").OfType<JsonObject>()
            .Where(p => new[] { "Number", "Ean", "Description" }.Any(f => Text(p[f])?.Contains(text, StringComparison.OrdinalIgnoreCase) == true))
            .Select(p => (JsonNode)p.DeepClone()).ToArray()));
        return true;
    }
}
