using System;
using System.Net.Http;
using System.Text;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.PrilaTra.Api.Authentication;
using ZalsaLio.ExternalSync.PrilaTra.Imports;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.PrilaTra.Tests
{
    /// <summary>The part's API client is a stub that sends no request, so the import reads nothing and reports no changes.</summary>
    public class PrilaTraTests
    {
        [Fact]
        public void CustomerImportRunsThroughTheProgramsStrategyAndImportsNothing()
        {
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 439, Company = 1, Parameter1 = "tenant" };
            var result = ProgramServices.Services.Value.GetRequiredService<IExternalSyncStrategy>().Create(config).Run();
            Assert.Equal((false, null), (result.Changes, result.ReportError));
        }

        [Fact]
        public void Parameter4ChoosesBasicOrEntraAuthenticationAndRefusesAnyOther()
        {
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { Parameter1 = "tenant", Parameter2 = "user", Parameter3 = "pw", Parameter4 = "basicauthentication" };
            var client = new HttpClient();
            new ImportCustomersConfig(config).AuthenticationMethod.Authenticate(client).GetAwaiter().GetResult();
            Assert.Equal("Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("user:pw")), client.DefaultRequestHeaders.Authorization.ToString());
            config.Parameter4 = "OAuth";
            Assert.IsType<MicrosoftEntraId>(new ImportCustomersConfig(config).AuthenticationMethod);
            config.Parameter4 = "ntlm";
            Assert.Throws<ArgumentException>(() => new ImportCustomersConfig(config).AuthenticationMethod);
            config.Parameter4 = "3";
            Assert.Throws<NotImplementedException>(() => new ImportCustomersConfig(config).AuthenticationMethod);
        }
    }
}
