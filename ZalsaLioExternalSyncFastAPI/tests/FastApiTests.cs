/*
 * Runs the FastAPI import and export jobs end to end against one local HTTP server that answers
 * every call, and checks the exact requests each job makes. Run builds the config, takes the job
 * from the container's strategy and logs every request except the login. Fi2 shapes list pages and
 * single entities from XML snippets, which Parent links into parent chains. The asserts read the
 * log by position, so an added or dropped request shifts them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tests;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.FastAPI.Api;
using Config = ZalsaLio.Core.Types.__ExternalSync.ExternalSyncConfig;

namespace ZalsaLio.ExternalSync.FastAPI.Tests
{
    /// <summary>Each job comes from the container's strategy and runs against one LocalServer that stands in for FastAPI
    /// (Parameter1), the product's own API (Parameter4) and Syrerio's database access (Parameter12). Requests other than the
    /// FastAPI login are logged as "METHOD path token/API-KEY body".</summary>
    public class FastApiTests
    {
        /// <summary>
        /// Default namespace for the entities answered; items inside a list page carry none and
        /// inherit it from the fi2simplemessage wrapper.
        /// </summary>
        const string Ns = " xmlns=\"http://www.fi2.se/schemas/1.31\"";

        /// <summary>
        /// Parent link naming the parent's entity type and id; Parent("fi2case_parentobject",
        /// "fi2space", "S1") makes the import fetch /v1/api/fi2space/S1 next.
        /// </summary>
        static string Parent(string tag, string item, string id) => $"<{tag} fi2item=\"{item}\"><fi2parent_ids><fi2_id>{id}</fi2_id></fi2parent_ids></{tag}>";

        /// <summary>FastAPI answers: the login, list pages (the first page holds items, later ones none) and single entities.</summary>
        static Func<string, string> Fi2(string list, Func<string, string> other) => r =>
            r.Contains("/v1/api/login?user=u&1&password=p") ? "<FastAPI-AccessToken>T</FastAPI-AccessToken>"
            : r.Contains("offset=") ? $"<fi2simplemessage{Ns}>{(r.EndsWith("offset=0") ? list : "")}</fi2simplemessage>" : other(r);

        static IExternalSyncResult Run(int type, List<string> log, Func<string, string> reply, Action<Config> set = null)
        {
            using (var api = new LocalServer(c =>
            {
                var r = c.Request;
                // Unescaped, so the expected strings can hold the CreatedDate filter in readable
                // form.
                var req = r.HttpMethod + " " + Uri.UnescapeDataString(r.Url.PathAndQuery);
                // The login is left out so that log positions count only data calls, and the lock
                // guards calls that arrive on other threads; the Access-Token or API-KEY header
                // value follows the request, then the body, as in "GET /v1/api/fi2space/S1 T".
                if (!req.Contains("/v1/api/login?")) lock (log) log.Add($"{req} {r.Headers["Access-Token"]}{r.Headers["API-KEY"]} {LocalServer.Body(c)}".TrimEnd());
                // The request is logged before the answer is chosen, so a reply can read
                // log.Last() to see which request it answers.
                var body = reply(req);
                // A null answer becomes a 500 with an empty body, an errormessage body becomes a
                // 401, and anything else a 200.
                LocalServer.Reply(c, body == null ? 500 : body.StartsWith("<errormessage") ? 401 : 200, body ?? "");
            }))
            {
                // FastAPI and the product API share this server, so both kinds of call land in one
                // log; the login answer needs user u&1 and password p, Created bounds the
                // CreatedDate filter, key shows up as API-KEY and PR as DefaultProject.
                var config = new Config { ResourceType = type, Company = 1, Status = 1, Parameter1 = api.Url, Parameter2 = "u&1", Parameter3 = "p", Parameter4 = api.Url,
                    Parameter5 = "key", Parameter6 = "PR", Created = new DateTime(2026, 1, 2) };
                // Applied after the defaults, so a test can override any of them.
                set?.Invoke(config);
                return ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            }
        }

        [Fact]
        public void CaseImportFindsTheCasesPropertyUpTheParentsAndImportsBoth()
        {
            var log = new List<string>();
            // Case C1's parent is space S1, whose parent is property P1; any other request gets
            // "{}".
            var result = Run(347, log, Fi2($"<fi2case id=\"C1\">{Parent("fi2case_parentobject", "fi2space", "S1")}</fi2case>",
                r => r.EndsWith("fi2space/S1") ? $"<fi2space id=\"S1\"{Ns}>{Parent("fi2space_parentobject", "fi2property", "P1")}</fi2space>"
                    : r.EndsWith("fi2property/P1") ? $"<fi2property id=\"P1\"{Ns}/>" : "{}"));
            Assert.True(result.Changes);
            // Two list pages: offset 0 returns C1, and offset 1, one item further on, is empty and
            // ends the paging; then the parents are fetched upward.
            Assert.Equal(new[] { "GET /v1/api/fi2case/?filter=fi2case_value.fi2value_code[CreatedDate]>:'2026-01-02'&offset=0 T",
                "GET /v1/api/fi2case/?filter=fi2case_value.fi2value_code[CreatedDate]>:'2026-01-02'&offset=1 T", "GET /v1/api/fi2space/S1 T", "GET /v1/api/fi2property/P1 T" }, log.Take(4));
            Assert.StartsWith("POST /v1/workorder/commands/import key {\"CompanyId\":1,\"DefaultProject\":\"PR\",\"UpdateIfExists\":false,\"ExternalSystem\":\"fastapi_case\",\"Data\":{\"Fi2Case\":{", log[4]);
            // The posted data carries property P1 and ends with DefaultValues null and
            // ExistingProjectRequired true.
            Assert.Matches("\"Fi2Property\":\\{.*\"Id\":\"P1\".*\\}\\},\"DefaultValues\":null,\"ExistingProjectRequired\":true}$", log[4]);
            Assert.Equal(5, log.Count);
        }

        [Fact]
        public void CaseImportReadsANotifierWhosePostalCodesAreSpacedOrEmpty()
        {
            var log = new List<string>();
            // The partner address has an empty zipcode, and the contact address has one with a
            // space.
            var notifier = "<fi2case_notifier><fi2actor_partner><fi2part_address><fi2addr_zipcode></fi2addr_zipcode></fi2part_address>"
                + "<fi2part_contact><fi2cont_address><fi2addr_zipcode>123 45</fi2addr_zipcode></fi2cont_address></fi2part_contact></fi2actor_partner></fi2case_notifier>";
            var result = Run(347, log, Fi2($"<fi2case id=\"C1\">{Parent("fi2case_parentobject", "fi2space", "S1")}{notifier}</fi2case>",
                r => r.EndsWith("fi2space/S1") ? $"<fi2space id=\"S1\"{Ns}>{Parent("fi2space_parentobject", "fi2property", "P1")}</fi2space>"
                    : r.EndsWith("fi2property/P1") ? $"<fi2property id=\"P1\"{Ns}/>" : "{}"));
            Assert.True(result.Changes);
            // Through the int view, the empty code reads 0 and "123 45" loses its space and reads
            // 12345, in document order.
            Assert.Matches("^POST /v1/workorder/commands/import key .*\"Fi2CaseNotifier\":\\[.*\"Fi2AddrZipcode\":0,.*\"Fi2AddrZipcode\":12345,", log[4]);
        }

        [Fact]
        public void ErrandImportSendsEachErrand()
        {
            var log = new List<string>();
            var result = Run(349, log, Fi2("<fi2errand id=\"7\"/>", r => "{}"));
            Assert.True(result.Changes);
            Assert.Equal("GET /v1/api/fi2errand/?filter=fi2errand_value.fi2value_code[CreatedDate]>:'2026-01-02'&offset=0 T", log[0]);
            // The errand has no parent, so log[2] is already the POST; the id goes out as a number
            // and Fi2Property stays null.
            Assert.Matches("^POST /v1/workorder/commands/import key .*\"ExternalSystem\":\"fastapi_errand\",\"Data\":\\{\"Fi2Errand\":\\{.*\"Id\":7,.*\"Fi2Property\":null}", log[2]);
            Assert.Equal(3, log.Count);
        }

        /// <summary>O1's contractor differs from the filter and is skipped; O2 is created and its workorder id written back;
        /// O3 comes back unmodified and is not written back.</summary>
        [Fact]
        public void OrderImportSkipsOtherContractorsAndWritesBackTheIdOfCreatedWorkorders()
        {
            string Contractor(string name) => $"<fi2order_contractor><fi2actor_partner><fi2part_fullname>{name}</fi2part_fullname></fi2actor_partner></fi2order_contractor>";
            var log = new List<string>();
            // O1's contractor is Other, O2's is Us with the chain S1, Y1, P1, and O3 is bare. An
            // import is answered with ImportResult 3 and workorder id 77 when log.Last() is O2's
            // POST, otherwise with ImportResult 1. The last settings name Us as the contractor and
            // switch on write-back and updating, as the asserts show.
            var result = Run(348, log, Fi2($"<fi2order id=\"O1\">{Contractor("Other")}</fi2order><fi2order id=\"O2\">{Contractor("Us")}{Parent("fi2order_parentobject", "fi2space", "S1")}</fi2order><fi2order id=\"O3\"/>",
                r => r.EndsWith("fi2space/S1") ? $"<fi2space id=\"S1\"{Ns}>{Parent("fi2space_parentobject", "fi2spatisystem", "Y1")}</fi2space>"
                    : r.EndsWith("fi2spatisystem/Y1") ? $"<fi2spatisystem id=\"Y1\"{Ns}>{Parent("fi2spsys_parentobject", "fi2property", "P1")}</fi2spatisystem>"
                    : r.EndsWith("fi2property/P1") ? $"<fi2property id=\"P1\"{Ns}/>"
                    : r.StartsWith("PUT") ? "" : r.Contains("import") ? "{\"ImportResult\":" + (log.Last().Contains("\"Id\":\"O2\"") ? "3,\"Data\":{\"Id\":77}}" : "1}") : null),
                c => { c.Parameter10 = "1"; c.Parameter11 = "1"; c.Parameter12 = "Us"; });
            Assert.True(result.Changes);
            // After the two list pages, O1 makes no request, O2's chain is walked as S1 and Y1
            // twice each and then P1, and O3 has no parent to fetch.
            Assert.Equal(new[] { "GET /v1/api/fi2space/S1 T", "GET /v1/api/fi2spatisystem/Y1 T", "GET /v1/api/fi2space/S1 T", "GET /v1/api/fi2spatisystem/Y1 T", "GET /v1/api/fi2property/P1 T" },
                log.Skip(2).Take(5));
            // UpdateIfExists is true here, and the property nests its Fi2Space and Fi2SpatiSystem.
            Assert.Matches("^POST /v1/workorder/commands/import key .*\"UpdateIfExists\":true,\"ExternalSystem\":\"fastapi_order\",\"Data\":\\{\"Fi2Order\":\\{.*\"Id\":\"O2\".*\"Fi2Property\":\\{.*\"Fi2Space\":\\{.*\"Fi2SpatiSystem\":\\{", log[7]);
            // The whole O2 order is sent back, still linked to S1, with 77 in a Comment
            // description.
            Assert.Matches("(?s)^PUT /v1/api/fi2order/O2 T <fi2order id=\"O2\".*<fi2order_descr lang=\"sv\" usage=\"Comment\">77</fi2order_descr>.*<fi2_id>S1</fi2_id>", log[8]);
            // O3's import was answered with ImportResult 1, so no PUT follows it.
            Assert.Matches("^POST /v1/workorder/commands/import key .*\"Id\":\"O3\"", log[9]);
            Assert.Equal(10, log.Count);
        }

        /// <summary>A contractor's address phone number with a plus sign and spaces is read and sent on as written.</summary>
        [Fact]
        public void OrderImportKeepsAnAddressPhoneNumberAsWritten()
        {
            var log = new List<string>();
            var result = Run(348, log, Fi2("<fi2order id=\"O1\"><fi2order_contractor><fi2actor_partner><fi2part_address><fi2addr_tel usage=\"Phone\">+46 8-123 45 67</fi2addr_tel></fi2part_address></fi2actor_partner></fi2order_contractor></fi2order>",
                r => "{\"ImportResult\":1}"));
            // With every import answered ImportResult 1, the run reports no changes.
            Assert.False(result.Changes);
            Assert.Contains("{\"Usage\":\"Phone\",\"Text\":\"+46 8-123 45 67\"}", log.Last());
        }

        /// <summary>A contact address without a postal code is sent on without one, not with the code "0".</summary>
        [Fact]
        public void OrderImportSendsAContactAddressWithoutPostalCodeWithoutOne()
        {
            var log = new List<string>();
            var result = Run(348, log, Fi2("<fi2order id=\"O1\"><fi2order_contractor><fi2actor_partner><fi2part_contact><fi2cont_address><fi2addr_city>Solna</fi2addr_city></fi2cont_address></fi2part_contact></fi2actor_partner></fi2order_contractor></fi2order>",
                r => "{\"ImportResult\":1}"));
            Assert.False(result.Changes);
            // The missing zipcode element leaves the text member null.
            Assert.Contains("\"Fi2AddrZipcodeText\":null,\"Fi2AddrCity\":\"Solna\"", log.Last());
        }

        /// <summary>The property finder's lists, read as FastAPI sends them, lead from a space up to its property without
        /// fetching any entity on its own.</summary>
        [Fact]
        public void PropertyFinderFindsASpacesPropertyInTheListsItLoaded()
        {
            var log = new List<string>();
            // S1 leads to Y1, Y1 to structure T1 and T1 to P2, while P1 and S0 have no parents.
            var lists = new Dictionary<string, string>
            {
                ["fi2property"] = "<fi2property id=\"P1\"/><fi2property id=\"P2\"/>",
                ["fi2structure"] = $"<fi2structure id=\"T1\">{Parent("fi2struct_parentobject", "fi2property", "P2")}</fi2structure>",
                ["fi2spatisystem"] = $"<fi2spatisystem id=\"Y1\">{Parent("fi2spsys_parentobject", "fi2structure", "T1")}</fi2spatisystem>",
                ["fi2space"] = $"<fi2space id=\"S0\"/><fi2space id=\"S1\">{Parent("fi2space_parentobject", "fi2spatisystem", "Y1")}</fi2space>"
            };
            using (var api = new LocalServer(c =>
            {
                var r = Uri.UnescapeDataString(c.Request.Url.PathAndQuery);
                lock (log) log.Add(r);
                // Answers the list whose /type/? the path names; any other path, the login's
                // included, finds none and gets Fi2's login answer, an empty page or an empty
                // body.
                LocalServer.Reply(c, 200, Fi2(lists.FirstOrDefault(x => r.Contains($"/{x.Key}/?")).Value, x => "")(r));
            }))
            {
                // The user must be u&1 to get the Fi2 login answer.
                var finder = PropertyFinder.Create(new FastApiClient(new System.Net.Http.HttpClient { BaseAddress = new Uri(api.Url) }, "u&1", "p"));
                finder.LoadFi2Properties().GetAwaiter().GetResult();
                finder.LoadFi2Structures().GetAwaiter().GetResult();
                finder.LoadFi2SpatiSystems().GetAwaiter().GetResult();
                finder.LoadFi2Spaces().GetAwaiter().GetResult();
                var count = log.Count;
                // Resolves S1 to Y1 to T1 to P2, all from the loaded lists.
                Assert.Equal("P2", finder.Find("fi2space", "S1").GetAwaiter().GetResult()?.Id);
                // No request was added, so Find fetched nothing.
                Assert.Equal(count, log.Count);
            }
        }

        /// <summary>A case read from FastAPI and updated is sent back with its own values and registration date.</summary>
        [Fact]
        public void CaseUpdateSendsTheCasesOwnValuesAndRegistrationDate()
        {
            string Value(string code, string value) => $"<fi2case_value><fi2value_code>{code}</fi2value_code><fi2value_value>{value}</fi2value_value></fi2case_value>";
            var log = new List<string>();
            // Logs each request body, the login's included, and answers every non-login path with
            // case C1.
            using (var api = new LocalServer(c =>
            {
                lock (log) log.Add(LocalServer.Body(c));
                LocalServer.Reply(c, 200, c.Request.Url.AbsolutePath.EndsWith("login") ? "<FastAPI-AccessToken>T</FastAPI-AccessToken>"
                    : $"<fi2case id=\"C1\"{Ns}><fi2case_ids><fi2_id>9</fi2_id></fi2case_ids>{Value("ChangedBy", "Eva")}{Value("ChangedDate", "2026-03-04T10:00:00")}"
                    + $"{Value("CreatedBy", "Bo")}{Value("CreatedDate", "2026-03-01T08:00:00")}{Value("ETag", "E7")}<fi2case_registrationdate>2026-03-01</fi2case_registrationdate>"
                    + "<fi2case_category/><fi2case_status/></fi2case>");
            }))
            {
                var client = new FastApiClient(new System.Net.Http.HttpClient { BaseAddress = new Uri(api.Url) }, "u", "p");
                // Fetches C1 and sends it straight back, so the last logged body is the update's.
                client.Update(client.GetFi2CaseAsync("C1").GetAwaiter().GetResult()).GetAwaiter().GetResult();
                // The change and creation values, the ETag and the registration date come back in
                // the order the case held them.
                Assert.Matches("(?s)>Eva<.*>2026-03-04T10:00:00<.*>Bo<.*>2026-03-01T08:00:00<.*>E7<.*<fi2case_registrationdate>2026-03-01<", log.Last());
            }
        }

        [Fact]
        public void SyrerioOrderImportAddsTheCasesErrorReport()
        {
            // Parameter12 points database access at the same server; Parameters 13 to 15 appear in
            // its login query as user, password and system name.
            var log = new List<string>();
            var result = Run(361, log, Fi2($"<fi2order id=\"O1\">{Parent("fi2order_parentobject", "fi2case", "5")}</fi2order>",
                r => r.EndsWith("fi2case/5") ? $"<fi2case id=\"5\"{Ns}/>" : r.StartsWith("GET /Login?") ? "ST"
                    : r.StartsWith("GET /Get?") ? "{\"data\":[{\"FE_SQ\":5,\"FE_ANTECKNING\":\"Leak\"}]}" : "{\"ImportResult\":3,\"Data\":{\"Id\":8}}"),
                c => { c.Parameter12 = c.Parameter1; c.Parameter13 = "su"; c.Parameter14 = "sp"; c.Parameter15 = "sys"; });
            Assert.True(result.Changes);
            // Case 5 is fetched twice, then the login goes out with no token, and then one row is
            // requested whose FE_SQ equals the case id, carrying ST.
            Assert.Equal(new[] { "GET /v1/api/fi2case/5 T", "GET /v1/api/fi2case/5 T", "GET /Login?user=su&password=sp&systemname=sys",
                "GET /Get?dataview=API_VIEW_F_FELANMALAN&systemname=sys&where[0].Field=FE_SQ&where[0].Operator=Equals&where[0].Value=5&top=1 ST" }, log.Skip(2).Take(4));
            Assert.Matches("^POST /v1/workorder/commands/import key .*\"Fi2Case\":\\{.*\"DbAccessView\":\\{\"FE_SQ\":5,.*\"FE_ANTECKNING\":\"Leak\"", log[6]);
            Assert.Equal(7, log.Count);
        }

        [Fact]
        public void OrderExportSetsEachChangedWorkordersStatusOnItsOrder()
        {
            // A fresh ExternalSystem, so only this test's workorders are picked up.
            var system = "fa" + Guid.NewGuid().ToString("N");
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                // One workorder per status, referenced X0 to X3 in this order.
                var wos = new[] { WorkorderStatus.Ongoing, WorkorderStatus.Completed, WorkorderStatus.Canceled, WorkorderStatus.New }.Select((s, i) =>
                {
                    var wo = Workorder.Create(1, x => { x.ExternalSystem = system; x.ExternalReference = "X" + i; });
                    wo.SetStatus(s);
                    return db.Workorder.Add(wo);
                }).ToList();
                // Saved before the time report so that it can reference wos[1].Id.
                db.SaveChanges();
                db.TimeReport.Add(new TimeReport { WorkorderId = wos[1].Id, Status = 1, Date = DateTime.Today, Description = "Fixed" });
                db.SaveChanges();
            }
            var log = new List<string>();
            // Parameter9 picks the workorders by ExternalSystem; a GET is answered with the order
            // whose id is the path's last two characters, such as X0, and other calls get an empty
            // body.
            var result = Run(356, log, Fi2("", r => r.StartsWith("GET") ? $"<fi2order id=\"{r.Substring(r.Length - 2)}\"{Ns}/>" : ""), c => c.Parameter9 = system);
            Assert.True(result.Changes);
            string Put(string id, string status) => $"(?s)PUT /v1/api/fi2order/{id} T <fi2order id=\"{id}\"{Ns}>.*<fi2class_code>{status}</fi2class_code>.*";
            // Six logged calls, three of them the PUTs checked below.
            Assert.Equal(6, log.Count);
            Assert.Matches(Put("X0", "Påbörjad"), log.Single(x => x.StartsWith("PUT /v1/api/fi2order/X0")));
            // The completed order also carries the time report's text under usage Description.
            Assert.Matches(Put("X1", "Avslutad") + "usage=\"Description\">Fixed<", log.Single(x => x.StartsWith("PUT /v1/api/fi2order/X1")));
            Assert.Matches(Put("X2", "Annullerad"), log.Single(x => x.StartsWith("PUT /v1/api/fi2order/X2")));
        }

        [Fact]
        public void AFastApiErrorStopsTheRunWithItsFriendlyMessage()
        {
            // Every answer, the login's included, is this error body, sent as a 401, and the
            // exception message is its friendlymessage text.
            var e = Assert.Throws<FastApiException>(() => Run(347, new List<string>(), r => "<errormessage><errorcode>1</errorcode><friendlymessage>Wrong password</friendlymessage></errormessage>"));
            Assert.Equal("Wrong password", e.Message);
        }
    }
}
