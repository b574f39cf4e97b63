/*
 * Collects body blocks and attachments through chained Add calls, then Build joins the blocks'
 * HTML in the order added and wraps it in the layout's frame. The same blocks, in the same order,
 * give the plain-text copy. Build reads the lists without clearing them, so it can be called
 * again, and it hands out a new list holding the same attachment objects.
 */
using System.Collections.Generic;
using System.Linq;
using Melroro.Tools.Email.Enums;
using Melroro.Tools.Email.Models;
using Melroro.Tools.Email.Templates;
using Melroro.Tools.Email.Templates.Components;

namespace Melroro.Tools.Email
{
    /// <summary>
    /// Builds an e-mail body block by block. Paragraph and header text is HTML (callers encode
    /// what must not be markup); Build frames the blocks in the chosen layout and gives the HTML,
    /// a plain-text copy and the attachments.
    /// </summary>
    public class EmailBuilder
    {
        private readonly Layouts _layout;
        /// <summary>
        /// Order of addition is the order the blocks appear in both the HTML and the text.
        /// </summary>
        private readonly List<ITemplate> _templates = new List<ITemplate>();
        private readonly List<Attachment> _attachments = new List<Attachment>();

        public EmailBuilder(Layouts layout = Layouts.EmailClean)
        {
            _layout = layout;
        }

        public EmailBuilder AddParagraph(string html) => AddTemplate(new TextTemplate("p", html));

        public EmailBuilder AddHeader1(string html) => AddTemplate(new TextTemplate("h1", html));

        /// <summary>
        /// Returns the builder itself so calls can be chained.
        /// </summary>
        public EmailBuilder AddTemplate(ITemplate template)
        {
            _templates.Add(template);
            return this;
        }

        public EmailBuilder AddAttachment(Attachment attachment)
        {
            _attachments.Add(attachment);
            return this;
        }

        public EmailContent Build()
        {
            // With no blocks the body is empty and the frame is written around nothing.
            var body = string.Concat(_templates.Select(t => t.Html()));
            string html;
            // Any layout other than Plain and Logo, EmailClean included, gets the default frame
            // with a column at most 600px wide.
            switch (_layout)
            {
                case Layouts.Plain:
                    html = $"<html><body>{body}</body></html>";
                    break;
                case Layouts.Logo:
                    html = "<html><body style=\"font-family:Arial,sans-serif;font-size:14px;color:#333\">"
                           + "<div style=\"font-size:22px;font-weight:bold;color:#1f4e79;padding:12px 0;border-bottom:2px solid #1f4e79\">Melroro</div>"
                           + $"<div style=\"padding:12px 0\">{body}</div></body></html>";
                    break;
                default:
                    html = "<html><body style=\"font-family:Arial,sans-serif;font-size:14px;color:#333\">"
                           + $"<div style=\"max-width:600px;padding:12px\">{body}</div></body></html>";
                    break;
            }

            // CleanText puts a blank line between blocks, e.g. paragraphs "a" and "b" give
            // "a\n\nb".
            return new EmailContent
            {
                Html = html,
                CleanText = string.Join("\n\n", _templates.Select(t => t.Text())),
                Attachments = _attachments.ToList(),
            };
        }
    }
}
