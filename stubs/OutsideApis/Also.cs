// Stand-in for the distributor's (Also) billing REST service that ZalsaLioExternalSyncAlso's invoice import (type 223) calls; no part of the
// product. Data: "users" ({username, password}) may sign in; "customers" (the distributor's customers with their
// Charges, as getlatestinvoices returns them). Sessions it hands out are kept in "sessions".
//   POST GetSessionToken {username, password}  -> the session id as a JSON string; 401 for an unknown user
//   POST getlatestinvoices (header Authenticate: CCPSessionId <id>) -> the customers; 401 without a known session
using System.Text.Json;
using System.Text.Json.Nodes;

class Also : StandIn
{
    public override string Name => "also";
    public override int Port => 35;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", "GetSessionToken"))
        {
            var body = c.JsonBody;
            if (!Items("users").OfType<JsonObject>().Any(u => Text(u["username"]) == Text(body?["username"]) && Text(u["password"]) == Text(body?["password"])))
            {
                await c.Text("\"Invalid username or password\"", "application/json", 401);
                return true;
            }
            var session = Guid.NewGuid().ToString("N");
            Add("sessions", new JsonObject { ["session"] = session, ["username"] = Text(body!["username"]), ["issued"] = DateTime.Now.ToString("s") }, null!);
            await c.Text(JsonSerializer.Serialize(session), "application/json");
            return true;
        }
        if (c.Is("POST", "getlatestinvoices"))
        {
            var header = c.Header("Authenticate");
            var session = header.StartsWith("CCPSessionId ") ? header.Substring("CCPSessionId ".Length) : "";
            if (Where("sessions", "session", session).Count == 0)
            {
                await c.Text("\"Session expired or unknown\"", "application/json", 401);
                return true;
            }
            await c.Json(Items("customers"));
            return true;
        }
        return false;
    }
}
