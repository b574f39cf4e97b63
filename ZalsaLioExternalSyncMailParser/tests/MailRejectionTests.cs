/*
 * Checks the two rejection mails built from a mail that could not be parsed. The test class
 * implements IMailReader itself, so the factories read the raw bytes back as UTF-8 body text and
 * get a fixed sender and subject.
 */
using System.Collections.Generic;
using System.Text;
using Xunit;
using ZalsaLio.ExternalSync.MailParser.Imports.Workorder.MailRejections;
using ZalsaLio.ExternalSync.MailParser.Interfaces;

namespace ZalsaLio.ExternalSync.MailParser.Tests
{
    // The rejection mails' text, with the test standing in for the mail reader.
    public class MailRejectionTests : IMailReader
    {
        public string GetBodyText(byte[] mailBytes) => Encoding.UTF8.GetString(mailBytes);
        public string GetSender(byte[] mailBytes) => "kund@firma.test";
        public string GetSubject(byte[] mailBytes) => "Order";
        public IEnumerable<IAttachment> GetAttachments(byte[] mailBytes) => null;

        [Fact]
        public void RejectionsQuoteTheUnparsedMailEncodedToTheSenderAndToTheDeveloperWithPatternAndMailId()
        {
            // The angle brackets show the HTML encoding: they must come out as &lt; and &gt; in
            // both mails.
            var mail = Encoding.UTF8.GetBytes("Fixa <taket>");

            var toSender = new ImportWorkorderMailRejectionToSenderFactory(this).Create(mail).CreateMail();
            // The developer factory also takes the pattern, the developer's address and the sync
            // id. Its HTML lists the id, the encoded pattern and the encoded mail text, in that
            // order.
            var toDeveloper = new ImportWorkorderMailRejectionToDeveloperFactory(this, "(?<nr>\\d+)", "dev@firma.test", 42).Create(mail).CreateMail();

            Assert.Equal(new[] { "kund@firma.test" }, toSender.Receivers);
            Assert.Contains("<p>Fixa &lt;taket&gt;</p>", toSender.Html);
            Assert.Equal(new[] { "dev@firma.test" }, toDeveloper.Receivers);
            Assert.Contains("<p>Mail Id: 42 </p><p>Regex pattern: (?&lt;nr&gt;\\d+)</p><p>Mail text: Fixa &lt;taket&gt;</p>", toDeveloper.Html);
        }
    }
}
