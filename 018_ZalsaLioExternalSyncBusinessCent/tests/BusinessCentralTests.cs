using System;
using Melroro.Tests;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Export;
using ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;
using ZalsaLio.ExternalSync.BusinessCentral.Import.Projects;
using ZalsaLio.Infrastructure.ExternalSync;
using ZalsaLio.Infrastructure.ImportedProject;
using ZalsaLio.Services.ImportedProject;

namespace ZalsaLio.ExternalSync.BusinessCentral.Tests
{
    /// <summary>A loopback server stands in for Business Central at the config's Parameter1; rows go to the test database.</summary>
    public class BusinessCentralTests
    {
        static readonly SystemOptions Options = new SystemOptions { DatabaseConnectionString = Db.Dsn };
        readonly int _company = Db.Random.Next(1000000, int.MaxValue);
        string _request;

        LocalServer Api(string reply) => new LocalServer(c =>
        {
            _request = $"{c.Request.HttpMethod} {Uri.UnescapeDataString(c.Request.RawUrl)} {c.Request.Headers["Authorization"]} {LocalServer.Body(c)}";
            LocalServer.Reply(c, 200, reply);
        });

        ExternalSyncConfig Config(int type, LocalServer api) => new ExternalSyncConfig
            { ResourceType = type, Company = _company, Parameter1 = api.Url + "bc", Parameter2 = "u", Parameter3 = "p", Parameter4 = "BasicAuth" };

        [Fact]
        public void ProjectImportStoresTheProjectsChangedSinceTheLastSync()
        {
            using var api = Api("{\"value\":[{\"str_code_of_project\":\"P1\",\"str_name\":\"Site\",\"int_closed\":true,\"guid_id\":\"902a5742-06b1-ee11-8445-00155dbac435\"}]}");
            var config = Config(337, api);
            config.Sync = new DateTime(2025, 1, 2, 3, 4, 5, DateTimeKind.Utc);
            var factory = new ImportProjectsFactory(new ImportedProjectService(new ImportedProjectRepository(Options)));
            Assert.True(factory.AppliesTo(config));
            Assert.True(factory.Create(config).Run().Changes);
            Assert.Equal("GET /bc/projects?$filter=systemModifiedAt gt 2025-01-02T03:04:05.00Z Basic dTpw ", _request);
            Assert.Equal("Site 1", Db.Scalar("select str_name + ' ' + cast(int_closed as varchar) from imported_project where int_company = @p0 and str_code_of_project = 'P1'", _company));
        }

        [Fact]
        public void ExportPostsAQueuedProjectAndCompletesItsRow()
        {
            var row = Db.Insert("external_sync", "int_company,int_objecttype,str_data,int_attempts,int_noretry,time_created", _company, 1,
                "<str_workingsite>Site</str_workingsite><str_no>C1</str_no><str_project>P1</str_project><time_start>2025-03-10</time_start><int_status>4</int_status>", 0, 0, DateTime.Now);
            using var api = Api("{\"str_code_of_project\":\"P1\"}");
            var config = Config(350, api);
            var service = new ExternalSyncService(new ExternalSyncRepository(Options));
            var factory = new ExportsFactory(service, NullLogger<ExportHandler>.Instance,
                new IExport[] { new CreateProjectExport(), new UpdateProjectExport(new ImportedProjectService(new ImportedProjectRepository(Options))) });
            Assert.True(factory.AppliesTo(config));
            Assert.True(factory.Create(config).Run().Changes);
            // Status 4 (Closed) goes out as int_closed 1.
            Assert.Equal("POST /bc/projectsImport Basic dTpw {\"str_code_of_project\":\"P1\",\"str_name\":\"Site\",\"str_customer_number\":\"C1\",\"str_date_of_beginning\":\"2025-03-10\",\"str_date_of_end\":null,\"int_closed\":1}", _request);
            Assert.NotNull(Db.Scalar("select time_completed from external_sync where id = @p0", row));
        }
    }
}
