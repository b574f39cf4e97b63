using System.Collections.Generic;
using System.Threading.Tasks;
using Melroro.Tests;
using Xunit;
using ZalsaLio.BackgroundWorkers.Sms.Dtos;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Client;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using ZalsaLio.BackgroundWorkers.Sms.Services;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Infrastructure.SentSms;
using ZalsaLio.Infrastructure.UnsentSms;

namespace ZalsaLio.BackgroundWorkers.Sms.Tests
{
    // 46elks is named in the client with no setting, so its place is taken below the HTTP call.
    public class SmsServiceTests : ISmsClient46elks
    {
        readonly List<ISendSmsOneWayDto> _oneWay = new List<ISendSmsOneWayDto>();
        readonly List<ISendSmsTwoWayDto> _twoWay = new List<ISendSmsTwoWayDto>();
        string _u;

        public Task<ISendSmsDtoResult> SendSmsOneWay(ISendSmsOneWayDto sms)
        {
            _oneWay.Add(sms);
            return Task.FromResult<ISendSmsDtoResult>(sms.Message == "fail" + _u ? null : new SendSmsDtoResult { Id = "s1", Status = "created" });
        }

        public Task<ISendSmsDtoResult> SendSmsTwoWay(ISendSmsTwoWayDto sms)
        {
            _twoWay.Add(sms);
            return Task.FromResult<ISendSmsDtoResult>(new SendSmsDtoResult { Id = "s2", Token = sms.Token });
        }

        [Fact]
        public async Task QueuedTextsGoOneOrTwoWayByReplyUrlAndAreMarkedSentUnlessTheSendFailed()
        {
            _u = Db.Random.Next().ToString();
            int Add(string message, int type, string replyUrl) => Db.Insert("sms", "str_sms_from, str_sms_number, str_sms_message, int_sms_type, str_callbackurl", "Me", "0701", message, type, replyUrl);
            var oneWay = Add("one" + _u, 0, null);
            var twoWay = Add("two" + _u, 0, "http://reply/");
            var failed = Add("fail" + _u, 0, "");
            var binary = Add("bin" + _u, 1, null);
            var options = new SystemOptions { DatabaseConnectionString = Db.Dsn };

            await new SmsService(new SentSmsRepository(options), new UnsentSmsRepository(options), this).SendSmsAsync();

            var sent = _oneWay.Find(x => x.Message == "one" + _u);
            Assert.Equal(("Me", "0701", "no"), (sent.From, sent.To, sent.DryRun));
            Assert.Equal(("0701", twoWay.ToString(), "http://reply/"), _twoWay.ConvertAll(x => (x.To, x.Token, x.ReplyUrl)).Find(x => x.Item2 == twoWay.ToString()));
            Assert.DoesNotContain(_oneWay, x => x.Message == "bin" + _u);
            Assert.Contains("\"Status\":\"created\"", (string)Db.Scalar("select str_sms_status from sms where int_sms_id = @p0 and tim_sms_executed is not null", oneWay));
            Assert.Contains("\"Token\":\"" + twoWay + "\"", (string)Db.Scalar("select str_sms_status from sms where int_sms_id = @p0 and tim_sms_executed is not null", twoWay));
            Assert.Equal(0, Db.Scalar("select count(*) from sms where int_sms_id in (@p0, @p1) and tim_sms_executed is not null", failed, binary));
        }
    }
}
