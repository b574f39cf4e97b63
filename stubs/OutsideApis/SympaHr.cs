// Stand-in for SympaHR's employee API (ZalsaLioExternalSyncSympaHr employee import, type 251), not part of the product. The config's
// Parameter1 points at it (any path), Parameter2/3 are the user and password. Collections:
//   users:     who may read, {"username","password"} (Basic auth)
//   employees: the employee records as the import reads them ({sympaID, employeeNumber, username, firstName, lastName,
//              emailaddress, mobileNumber, department, jobtitle, ...})
//   GET <any path>   {"value":[employees]}; a wrong user or password gets 401
using System.Text;
using System.Text.Json.Nodes;

class SympaHr : StandIn
{
    public override string Name => "sympahr";
    public override int Port => 57;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("GET", ".*")) return false;
        string auth = c.Header("Authorization");
        string[] pair = auth.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(':', 2) : new[] { "" };
        if (pair.Length != 2 || !Items("users").OfType<JsonObject>().Any(u => Text(u["username"]) == pair[0] && Text(u["password"]) == pair[1]))
        {
            c.Ctx.Response.Headers.WWWAuthenticate = "Basic realm=\"SympaHR\"";
            await c.Json(new { message = "Authorization has been denied for this request." }, 401);
            return true;
        }
        await c.Json(new JsonObject { ["value"] = Items("employees").DeepClone() });
        return true;
    }
}
