using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Melroro.Tests;
using Xunit;
using ZalsaLio.BackgroundWorkers.PhoneCall.Dtos;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Clients;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;
using ZalsaLio.BackgroundWorkers.PhoneCall.Services;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SentPhoneCall;
using ZalsaLio.Infrastructure.UnsentPhoneCall;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Tests
{
    // 46elks is named in the client with no setting, so its place is taken below the HTTP call.
    public class PhoneCallServiceTests : IPhoneCallClient46elks
    {
        readonly List<ISendPhoneCallDto> _calls = new List<ISendPhoneCallDto>();
        string _answered;

        public Task<ISendPhoneCallDtoResult> SendPhoneCallAsync(ISendPhoneCallDto call)
        {
            _calls.Add(call);
            return Task.FromResult<ISendPhoneCallDtoResult>(call.To == _answered ? new SendPhoneCallDtoResult { Id = "c1", State = "ongoing" } : null);
        }

        [Fact]
        public async Task DueCallsArePlacedAndMarkedExecutedFailedAndLaterOnesStayQueued()
        {
            var u = Db.Random.Next(1000000, 9999999);
            _answered = "0046" + u;
            int Add(string number, DateTime? after) => Db.Insert("phonecall", "str_number, str_callbackurl, time_executeafter", number, "http://cb/" + u, after);
            var ok = Add(_answered, DateTime.Now.AddMinutes(-1));
            var failed = Add("0047" + u, null);
            var later = Add("0048" + u, DateTime.Now.AddHours(1));
            var options = new SystemOptions { DatabaseConnectionString = Db.Dsn };

            await new PhoneCallService(new SentPhoneCallRepository(options), new UnsentPhoneCallRepository(options), this).SendPhoneCallAsync();

            var placed = _calls.Find(c => c.To == _answered);
            Assert.Equal(("+46700000000", "http://cb/" + u, "http://cb/" + u, "60"), (placed.From, placed.VoiceStart, placed.WhenHangup, placed.TimeOut));
            Assert.Contains(_calls, c => c.To == "0047" + u);
            Assert.DoesNotContain(_calls, c => c.To == "0048" + u);
            Assert.Contains("\"State\":\"ongoing\"", (string)Db.Scalar("select str_responsedata from phonecall where id = @p0 and time_executed is not null", ok));
            Assert.Equal(0, Db.Scalar("select count(*) from phonecall where id in (@p0, @p1) and time_executed is not null", failed, later));
        }
    }
}
