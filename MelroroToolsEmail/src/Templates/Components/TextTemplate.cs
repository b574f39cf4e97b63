using System.Net;
using System.Text.RegularExpressions;

namespace Melroro.Tools.Email.Templates.Components
{
    /// <summary>A block of HTML text (a paragraph or a header); the plain text drops the tags.</summary>
    internal class TextTemplate : ITemplate
    {
        private readonly string _tag;
        private readonly string _html;

        public TextTemplate(string tag, string html)
        {
            _tag = tag;
            _html = html ?? "";
        }

        public string Html() => $"<{_tag}>{_html}</{_tag}>";

        public string Text() =>
            WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(_html, @"\s*<br\s*/?>\s*", "\n", RegexOptions.IgnoreCase), "<[^>]+>", ""));
    }
}
