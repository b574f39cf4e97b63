/*
 * Checks three things: EmailBuilder keeps paragraph HTML as given but strips it for the text copy,
 * it passes attachments through, and TableTemplate encodes cells in the HTML but not in the text.
 */
using System.Linq;
using Melroro.Tools.Email;
using Melroro.Tools.Email.Enums;
using Melroro.Tools.Email.Models;
using Melroro.Tools.Email.Templates.Components;
using Xunit;

namespace Melroro.Tools.Email.Tests
{
    public class EmailBuilderTests
    {
        [Fact]
        public void Build_KeepsParagraphHtml_GivesPlainText_AndPassesAttachments()
        {
            var file = new Attachment { FileName = "a.pdf", ContentType = "application/pdf", Data = new byte[] { 1, 2 } };
            var email = new EmailBuilder(Layouts.Logo)
                .AddParagraph("Hej Anna")
                .AddParagraph("EDI 42 har inte kunnat kopplas. <br> Arbetsordern &amp; projektet")
                .AddAttachment(file)
                .Build();

            // The paragraph's <br> and &amp; reach the HTML unchanged.
            Assert.Contains("<p>Hej Anna</p><p>EDI 42 har inte kunnat kopplas. <br> Arbetsordern &amp; projektet</p>", email.Html);
            // In the text, the <br> with its surrounding spaces becomes one newline and &amp; is
            // decoded to &.
            Assert.Equal("Hej Anna\n\nEDI 42 har inte kunnat kopplas.\nArbetsordern & projektet", email.CleanText);
            // Same asserts that the very object added comes back, not a copy.
            Assert.Same(file, email.Attachments.Single());
        }

        [Fact]
        public void TableTemplate_EncodesCells_AndWritesTabSeparatedText()
        {
            var email = new EmailBuilder()
                .AddHeader1("Fel")
                .AddTemplate(new TableTemplate(new Table { Header = new[] { "Kund", "Produkt" }, Rows = new[] { new[] { "A<B", "X" } } }))
                .Build();

            Assert.Contains("<h1>Fel</h1>", email.Html);
            Assert.Contains(">A&lt;B</td>", email.Html);
            // The header block and the table are parted by a blank line, and the table's own rows
            // by single newlines.
            Assert.Equal("Fel\n\nKund\tProdukt\nA<B\tX", email.CleanText);
        }
    }
}
